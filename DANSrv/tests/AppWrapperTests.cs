using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using DANSrv;
using Microsoft.VisualBasic;
using QuaveTo;
using Xunit;

/// <summary>The plug-in driven through AppWrapper as the OPC DA server calls it.</summary>
public class AppWrapperTests
{
	const short Good = (short)OPCQuality.GOOD;

	[Fact]
	public void LoadsThePluginWhoseItemsAreAddedAndWhoseValuesFollow()
	{
		using (new ServerRun())
		{
			Assert.True(AppWrapper.DelegatesAreCreated);
			lock (AppCallback.Items)
				Assert.Equal(new[] { "0 Oven.PV 1", "1 Oven.SP 3", "2 Oven.Units 1", "3 Tank.PV 1", "4 Tank.SP 3", "5 Tank.Units 1" },
					AppCallback.Items.OrderBy(p => p.Key).Select(p => p.Key + " " + p.Value.ID + " " + p.Value.AccessRights));
			ServerRun.WaitFor(1, i => Equals(i.Value, 25f) && i.Quality == Good);
			ServerRun.WaitFor(4, i => Equals(i.Value, 250f) && i.Quality == Good);
			DateTime seen = ServerRun.WaitFor(0, i => (float)i.Value >= 20f).Time;
			Thread.Sleep(1500);
			Assert.True(AppCallback.Items[0].Time > seen);
		}
	}

	[Fact]
	public unsafe void GetPropertyValueWritesTheUnitsIntoTheCallersVariantAndNothingElse()
	{
		using (new ServerRun())
		{
			var value = new tagVARIANT();
			Assert.Equal(0, AppWrapper.mciGetPropertyValue(3, (uint)OPCPROPERTIES.OPC_PROP_EU, &value));
			Assert.Equal("l/min", Marshal.GetObjectForNativeVariant((IntPtr)(&value)));

			var untouched = new tagVARIANT { vt = 3, data1 = (IntPtr)1234 };
			Assert.Equal(OPCResults.OPC_E_INVALIDPID, AppWrapper.mciGetPropertyValue(3, 5555, &untouched));
			Assert.Equal(OPCResults.S_FALSE, AppWrapper.mciGetPropertyValue(5, (uint)OPCPROPERTIES.OPC_PROP_EU, &untouched));
			Assert.Equal(3, untouched.vt);
			Assert.Equal((IntPtr)1234, untouched.data1);
		}
	}

	[Fact]
	public unsafe void BrowseGetFullItemIDPutsTheBranchBeforeTheName()
	{
		using (new ServerRun())
		{
			Assert.Equal("Oven.PV", FullItemID("PV", "Oven"));
			Assert.Equal("PV", FullItemID("PV", null));
			Assert.Equal("PV", FullItemID("PV", ""));
		}
	}

	static unsafe string FullItemID(string item, string branch)
	{
		char* result = null;
		fixed (char* itemChars = item)
		fixed (char* branchChars = branch)
		{
			var currentBranch = new COpcString { chars = branchChars };
			Assert.Equal(0, AppWrapper.mciBrowseGetFullItemID(itemChars, &currentBranch, &result));
		}
		string fullItemID = new string(result);
		Marshal.FreeHGlobal((IntPtr)result);
		return fullItemID;
	}

	[Fact]
	public unsafe void RefreshItemsAnswersForTheHandlesGiven()
	{
		using (new ServerRun())
		{
			int* handles = stackalloc[] { 0, 3, 4 };
			Assert.Equal(OPCResults.S_OK, AppWrapper.mciRefreshItems(3, handles));
		}
	}

	[Fact]
	public void AWrittenSetpointReachesTheInstrumentAndComesBack()
	{
		using (new ServerRun())
		{
			ServerRun.WaitFor(4, i => Equals(i.Value, 250f));
			int[] errors = null;
			Assert.Equal(0, AppWrapper.m_drv.WriteItems(new[] { new DeviceItemValue { Handle = 4, Value = 42.5f } }, ref errors));
			ServerRun.WaitFor(4, i => Equals(i.Value, 42.5f) && i.Quality == Good);
			ServerRun.WaitFor(3, i => (float)i.Value < 150f);
		}
	}

	[Fact]
	public void ShutdownSignalClosesTheDevices()
	{
		using (var run = new ServerRun())
		{
			ServerRun.WaitFor(0, i => (float)i.Value >= 20f);
			run.ShutDown();
			const BindingFlags hidden = BindingFlags.NonPublic | BindingFlags.Instance;
			object adapter = typeof(AppPlugin).GetField("Adapter", hidden).GetValue(AppWrapper.m_drv);
			object portManager = adapter.GetType().GetField("PortMgr", hidden).GetValue(adapter);
			Assert.Equal(0, ((Collection)portManager.GetType().GetField("colPorts", hidden).GetValue(portManager)).Count);
			DateTime last = AppCallback.Items[0].Time;
			Thread.Sleep(2500);
			Assert.Equal(last, AppCallback.Items[0].Time);
		}
	}
}
