// Stand-in for the OPC DA server's native core, which is not part of this kit and is not rebuilt
// here: the native types and the parts of Module1 that lived in it (AppCallback.cs holds
// AppCallback's), declared so that AppWrapper and Module1 build, with bodies only for what a run of
// the plug-in reaches, and a Main that starts the plug-in as the server does.
using System;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows.Forms;
using QuaveTo;

namespace DANSrv;

/// <summary>A VARIANT, as large as one on this machine: type tag, three reserved words, two pointers.</summary>
public struct tagVARIANT
{
	public ushort vt;
	public ushort wReserved1, wReserved2, wReserved3;
	public IntPtr data1, data2;
}

/// <summary>The native string: a pointer to its zero-terminated wide characters.</summary>
public unsafe struct COpcString
{
	public char* chars;
}

internal struct COpcBrowseElement { }
internal struct COpcCPContainer { }
internal struct COpcComModule { }
internal struct COpcComObject { }
internal struct COpcCommon { }
internal struct COpcCriticalSection { }
internal struct COpcDaBuffer { }
internal struct COpcDaCache { }
internal struct COpcDaCacheItem { }
internal struct COpcDaEnumItem { }
internal struct COpcDaGroup { }
internal struct COpcDaGroupItem { }
internal struct COpcDaProperty { }
internal struct COpcDaServer { }
internal struct COpcDaTransaction { }
internal struct COpcDaWriteThread { }
internal struct COpcEnumString { }
internal struct COpcEnumUnknown { }
internal struct COpcFieldType { }
internal struct COpcLock { }
internal struct COpcMessage { }
internal struct COpcSafeArray { }
internal struct COpcSynchObject { }
internal struct COpcThreadPool { }
internal struct COpcTypeDescription { }
internal struct COpcTypeDictionary { }
internal struct COpcVariant { }
internal struct COpcXmlAttribute { }
internal struct COpcXmlDocument { }
internal struct COpcXmlElement { }
internal struct CTSNDaServer { }
internal struct HINSTANCE__ { }
internal struct HWND__ { }
internal struct IEnumString { }
internal struct IOpcMessageCallback { }
internal struct IXMLDOMAttribute { }
internal struct IXMLDOMDocument { }
internal struct IXMLDOMElement { }
internal struct OpcDaVersionInfo { }
internal struct TClassCategories { }
internal struct TOpcClassTableEntry { }
internal struct _LARGE_INTEGER { }
internal struct _RTL_CRITICAL_SECTION { }
internal struct _SECURITY_ATTRIBUTES { }
internal struct _TIME_ZONE_INFORMATION { }
internal struct _s__ThrowInfo { }
internal struct tagMSG { }
internal struct tagOPCITEMRESULT { }
internal struct tagOPCITEMSTATE { }
internal struct tagOPCITEMVQT { }
internal struct _GUID { }
internal struct _FILETIME { }
internal struct COpcDaUpdateThread { }
internal struct _EXCEPTION_POINTERS { }
internal struct IUnknown { }
internal struct aa { }
internal struct CacheItemArray { }
internal struct XmlElementArray { }
internal struct ck { }
internal struct cl { }
internal struct ct { }
internal struct cu { }
internal struct cv { }
internal struct cw { }
internal struct cy { }
internal struct StringHandle { }
internal struct StringArray { }
internal struct PropertyArray { }
internal struct z { }
internal struct bt { }
internal struct ab { internal struct COpcBlock { } internal struct COpcEntry { } }
internal struct ac { internal struct COpcBlock { } internal struct COpcEntry { } }
internal struct GroupItemMap { internal struct COpcBlock { } internal struct COpcEntry { } }
internal struct ag { internal struct COpcBlock { } internal struct COpcEntry { } }
internal struct cc { internal struct COpcBlock { } internal struct COpcEntry { } }
internal struct af { internal struct COpcEntry { } }
internal struct bm { internal struct COpcEntry { } }
internal struct CacheItemMap { internal struct COpcEntry { } }
internal struct cj { internal struct COpcEntry { } }
internal struct cm { internal struct CVsBlock { } }
internal struct cq { internal struct CVsBlock { } }
internal struct cr { internal struct CVsBlock { } }
internal struct StringList { internal struct CVsBlock { } internal struct CVsNode { } }
internal struct cs { internal struct CVsBlock { } }
internal struct OpcXml { internal struct QName { } }
internal struct CrtImplementationDetails { internal struct LanguageSupport { } internal struct ObjectHandle { } internal struct ThisModule { } internal struct Progress { internal enum State { NotStarted } } }
internal enum __enative_startup_state { __uninitialized }

internal partial class Module1
{
	internal static unsafe COpcDaCache* g_pCache;
	internal static unsafe char* g_CmdLine;
	internal static int g_BrowseMode;
	internal static int g_ValidateMode;
	internal static uint __native_dllmain_reason;
	internal static uint __native_vcclrit_reason;
	internal static __enative_startup_state __native_startup_state;
	internal static bool we;
	internal static bool wg;
	internal static int moduleReferenceCount;
	internal static bool cexitPending;
	internal static uint __exit_list_size_m;
	internal static unsafe delegate*<void>* __onexitend_m;
	internal static unsafe delegate*<void>* __onexitbegin_m;

	/// <summary>The server state last set through AppCallback.mSetServerState.</summary>
	internal static int ServerState;

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ___CxxCallUnwindDelDtor(delegate*<void*, void> p0, void* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _app_exit_callback();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _exit_callback();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int _atexit_m_appdomain(delegate*<void> p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* DeleteBlock(StringList.CVsBlock* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(bm* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(CacheItemMap* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(cj* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(cc* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe CacheItemMap.COpcEntry* FindEntry(CacheItemMap* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SetSize(ck* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SetSize(cl* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ReadCacheItemValue(int p0, uint p1, ushort p2, uint p3, uint p4, tagVARIANT* p5, _FILETIME* p6, ushort* p7);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void GetCacheItemValue(COpcDaCacheItem* p0, tagVARIANT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearBuffer(COpcDaBuffer* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ResizeBuffer(COpcDaBuffer* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyGroupItem(COpcDaGroupItem* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcDaGroup* ConstructGroup(COpcDaGroup* p0, COpcDaServer* p1, COpcString* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ReadGroupItems(COpcDaGroup* p0, uint p1, uint* p2, uint* p3, int p4, tagVARIANT** p5, ushort** p6, _FILETIME** p7, int** p8);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int WriteGroupItems(COpcDaGroup* p0, uint p1, uint* p2, tagOPCITEMVQT* p3, int p4, int** p5);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(ab* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void CopyCacheItems(CacheItemArray* p0, COpcDaCacheItem** p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(ac* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(GroupItemMap* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe GroupItemMap.COpcEntry* FindEntry(GroupItemMap* p0, uint* p1, COpcDaCacheItem** p2, int p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe GroupItemMap.COpcEntry* GetOrAddEntry(GroupItemMap* p0, COpcDaCacheItem** p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SetSize(ct* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SetSize(cu* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void TakeSample(COpcDaGroupItem* p0, uint p1, float p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(af* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SetSize(cy* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void RunUpdateThread(COpcDaUpdateThread* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void RunWriteThread(COpcDaWriteThread* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern bool aqi();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern bool aqj();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void InitializeDefaultDomainCore();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void InitializeCore(CrtImplementationDetails.LanguageSupport* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void OnLastReferenceReleased();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void InitializeDomain();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern bool IsDomainInitialized();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void DomainExitCallback();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern bool StartServer([MarshalAs(UnmanagedType.U1)] bool p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint ReleaseComObject(COpcComObject* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SetSize(StringArray* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearTable(bt* p0);

	/// <summary>Whether the string is missing or empty.</summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNullOrEmpty(COpcString* p)
	{
		return p == null || p->chars == null || *p->chars == '\0';
	}

	/// <summary>The string's characters.</summary>
	internal static unsafe char* GetChars(COpcString* p)
	{
		return p->chars;
	}

	/// <summary>Sets the cache's server state.</summary>
	internal static unsafe void SetServerState(COpcDaCache* p, int state)
	{
		ServerState = state;
	}

	/// <summary>Shuts the server down at the plug-in's request: prints the reason and ends the run.</summary>
	internal static unsafe void ShutdownServer(char* reason, [MarshalAs(UnmanagedType.U1)] bool b)
	{
		Console.WriteLine("ShutdownServer: " + new string(reason));
		Environment.Exit(0);
	}

	/// <summary>
	/// In place of the native _wWinMainCRTStartup and OpcWinMain: does for the plug-in what the
	/// server does. DANSrv.exe [seconds [setpoint]] runs for that many seconds (default 30); once
	/// values arrive it plays an OPC client's requests once, writing the setpoint, if given, to
	/// every SP item.
	/// </summary>
	[STAThread]
	internal static int Main(string[] args)
	{
		int seconds = args.Length > 0 ? int.Parse(args[0], CultureInfo.InvariantCulture) : 30;
		AppWrapper.mciInit();
		AppWrapper.mciCreateDelegates();
		Console.WriteLine("CreateServerItems: " + AppWrapper.m_drv.CreateServerItems(string.Join(" ", args)));
		AppWrapper.ServerItemsAreCreated = true;

		var status = new frmStatus();
		var timer = new Timer { Interval = 500 };
		DateTime end = DateTime.Now.AddSeconds(seconds);
		bool played = false;
		timer.Tick += (sender, e) =>
		{
			AppCallback.Item first;
			lock (AppCallback.Items) first = AppCallback.Items.OrderBy(p => p.Key).Select(p => p.Value).FirstOrDefault();
			if (first != null && first.Value != null)
			{
				status.PV = Convert.ToString(first.Value, CultureInfo.InvariantCulture);
				status.Quality = "0x" + first.Quality.ToString("X");
				status.TimeStamp = first.Time.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
				status.SerDevStatus = first.Quality == (short)OPCQuality.GOOD ? "Active" : "InActive";
				if (!played && AppCallback.ValuesSet > 0 && first.Quality == (short)OPCQuality.GOOD)
				{
					played = true;
					PlayClient(args.Length > 1 ? float.Parse(args[1], CultureInfo.InvariantCulture) : (float?)null);
				}
			}
			if (DateTime.Now > end) status.Close();
		};
		timer.Start();
		Application.Run(status);
		AppWrapper.mciShutdownSignal();
		Console.WriteLine("mciShutdownSignal: done");
		return 0;
	}

	/// <summary>An OPC client's requests, each answer printed.</summary>
	private static unsafe void PlayClient(float? setpoint)
	{
		int[] handles;
		lock (AppCallback.Items) handles = AppCallback.Items.Keys.OrderBy(h => h).ToArray();
		fixed (int* p = handles)
			Console.WriteLine("mciRefreshItems(" + handles.Length + " handles): " + AppWrapper.mciRefreshItems(handles.Length, p));
		foreach (int handle in handles)
			Console.WriteLine("mciGetPropertyValue(" + handle + ", 100): " + PropertyValue(handle, 100));
		Console.WriteLine("mciGetPropertyValue(" + handles[0] + ", 101): " + PropertyValue(handles[0], 101));

		int count = 0;
		int[] ids = null;
		string[] names = null, descriptions = null;
		object[] values = null;
		int hr = AppWrapper.m_drv.QueryProperties(handles[0], ref count, ref ids, ref names, ref descriptions, ref values);
		Console.WriteLine("QueryProperties(" + handles[0] + "): " + hr + ", " + count + (count > 0 ? " " + ids[0] + " " + names[0] + " " + descriptions[0] + " = " + values[0] : ""));

		string itemID = AppCallback.Items[handles[0]].ID;
		int dot = itemID.LastIndexOf('.');
		Console.WriteLine("mciBrowseGetFullItemID(" + itemID.Substring(dot + 1) + ", " + itemID.Substring(0, dot) + "): " + FullItemID(itemID.Substring(dot + 1), itemID.Substring(0, dot)));
		Console.WriteLine("mciBrowseGetFullItemID(" + itemID + ", no branch): " + FullItemID(itemID, null));

		if (setpoint == null) return;
		DeviceItemValue[] writes;
		lock (AppCallback.Items)
			writes = AppCallback.Items.Where(p => p.Value.ID.EndsWith(".SP")).Select(p => new DeviceItemValue { Handle = p.Key, Value = setpoint.Value }).ToArray();
		int[] errors = null;
		Console.WriteLine("WriteItems(" + writes.Length + " SP items, " + setpoint.Value.ToString(CultureInfo.InvariantCulture) + "): " + AppWrapper.m_drv.WriteItems(writes, ref errors));
	}

	private static unsafe string PropertyValue(int handle, uint propertyID)
	{
		tagVARIANT value = default;
		int hr = AppWrapper.mciGetPropertyValue((uint)handle, propertyID, &value);
		return "0x" + hr.ToString("X8") + (value.vt != 0 ? " " + Marshal.GetObjectForNativeVariant((IntPtr)(&value)) : "");
	}

	private static unsafe string FullItemID(string item, string branch)
	{
		char* result = null;
		int hr;
		fixed (char* itemChars = item)
		fixed (char* branchChars = branch)
		{
			COpcString currentBranch = new COpcString { chars = branchChars };
			hr = AppWrapper.mciBrowseGetFullItemID(itemChars, branch == null ? null : &currentBranch, &result);
		}
		string fullItemID = new string(result);
		Marshal.FreeHGlobal((IntPtr)result);
		return "0x" + hr.ToString("X8") + " " + fullItemID;
	}
}
