// Stand-in for the OPC DA server's native core (see NativeCore.cs): the host's side of the
// plug-in's callbacks. It keeps the server's items by app handle, prints each item added and each
// value change, and answers the plug-in's queries from what it keeps.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

partial class AppCallback
{
	/// <summary>An item of the server, as the plug-in added it and last set it.</summary>
	internal class Item
	{
		internal string ID;
		internal int AccessRights;
		internal object Value;
		internal short Quality;
		internal DateTime Time;
		internal int ScanRate;
	}

	/// <summary>The server's items by app handle.</summary>
	internal static readonly Dictionary<int, Item> Items = new Dictionary<int, Item>();

	/// <summary>How many values the plug-in has set.</summary>
	internal static int ValuesSet;

	private const int OPC_E_INVALIDHANDLE = unchecked((int)0xC0040001);
	private const int OPC_E_UNKNOWNITEMID = unchecked((int)0xC0040007);

	public int mAddItem(int AppItemHandle, string ItemId, int AccessRights, object InitValue, short quality, DateTime timestamp, int scanRate)
	{
		lock (Items)
			Items[AppItemHandle] = new Item { ID = ItemId, AccessRights = AccessRights, Value = InitValue, Quality = quality, Time = timestamp, ScanRate = scanRate };
		Print("AddItem", AppItemHandle, ItemId, InitValue, quality, timestamp);
		return 0;
	}

	public int mSetItemValue(int AppItemHandle, object newValue, short quality, DateTime timestamp)
	{
		Item item;
		bool changed;
		lock (Items)
		{
			if (!Items.TryGetValue(AppItemHandle, out item)) return OPC_E_INVALIDHANDLE;
			changed = !Equals(item.Value, newValue) || item.Quality != quality;
			item.Value = newValue;
			item.Quality = quality;
			item.Time = timestamp;
			ValuesSet++;
		}
		if (changed) Print("SetItemValue", AppItemHandle, item.ID, newValue, quality, timestamp);
		return 0;
	}

	/// <summary>The items whose value is older than maxAge milliseconds, in memory the caller frees with Marshal.FreeCoTaskMem.</summary>
	public int mGetRefreshNeed(int mode, int maxAge, out int numHandles, out IntPtr AppItemHandles)
	{
		int[] handles;
		lock (Items) handles = Items.Where(p => (DateTime.Now - p.Value.Time).TotalMilliseconds > maxAge).Select(p => p.Key).ToArray();
		numHandles = handles.Length;
		AppItemHandles = Marshal.AllocCoTaskMem(Math.Max(1, handles.Length) * sizeof(int));
		Marshal.Copy(handles, 0, AppItemHandles, handles.Length);
		return 0;
	}

	/// <summary>The state last set, one server instance, and no client groups in this stand-in.</summary>
	public int mGetServerInfo(out int state, out int instanceCount, out IntPtr groupCount)
	{
		state = DANSrv.Module1.ServerState;
		instanceCount = 1;
		groupCount = IntPtr.Zero;
		return 0;
	}

	public int mGetItemInfo(string itemID, out int GroupLinkCounter, out int GroupActiveLinkCounter, out int AppHandle, out int ScanRate, out int SamplingRate, out Type DataType)
	{
		GroupLinkCounter = 0;
		GroupActiveLinkCounter = 0;
		AppHandle = -1;
		ScanRate = 0;
		SamplingRate = 0;
		DataType = null;
		lock (Items)
			foreach (var p in Items)
				if (p.Value.ID == itemID)
				{
					AppHandle = p.Key;
					ScanRate = SamplingRate = p.Value.ScanRate;
					DataType = p.Value.Value?.GetType();
					return 0;
				}
		return OPC_E_UNKNOWNITEMID;
	}

	private static void Print(string what, int handle, string id, object value, short quality, DateTime time)
	{
		Console.WriteLine(string.Format(CultureInfo.InvariantCulture, "{0} {1} {2} = {3} quality 0x{4:X} at {5:HH:mm:ss}", what, handle, id, value, quality, time));
	}
}
