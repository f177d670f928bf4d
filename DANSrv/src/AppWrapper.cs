using System;
using QuaveTo;
using System.Runtime.InteropServices;

public class AppWrapper
{
	public static AddItem dlgCreateOneItem;
	public static bool ServerItemsAreCreated = false;
	public static bool DelegatesAreCreated = false;
	
	public static AppPlugin m_drv = null;
	
	//post creation code to initiate plugin
	public static unsafe void mciInit()
	{
		if(m_drv == null) m_drv = new AppPlugin();
    }
	
	
	//we should create all the delegates first thing in DLLMain.
	//the only problem is that we will set this true before knowing about the server, and our callback behind that delegate might go off. 
    public static void mciCreateDelegates()
    {
    	// The flag is set before the callbacks are registered. A second call does nothing, even
    	// when the first one failed in DefineCallbacks.
    	if (!DelegatesAreCreated) {
    		DelegatesAreCreated = true;
    		AppCallback theCallback = new AppCallback();
    		AddItem myAddItem = new AddItem(theCallback.mAddItem);
    		DeleteItem myDeleteItem = new DeleteItem(theCallback.mDeleteItem);
    		ShutDownRequest myShutDownRequest = new ShutDownRequest(theCallback.mShutDownRequest);
    		SetItemValue mySetItemValue = new SetItemValue(theCallback.mSetItemValue);
    		GetRefreshNeed myGetRefreshNeed = new GetRefreshNeed(theCallback.mGetRefreshNeed);
    		SetServerState mySetServerState = new SetServerState(theCallback.mSetServerState);
    		GetServerInfo myGetServerInfo = new GetServerInfo(theCallback.mGetServerInfo);
    		GetItemInfo myGetItemInfo = new GetItemInfo(theCallback.mGetItemInfo);
    		// m_drv must already exist, so mciInit has to run first, or this throws.
    		m_drv.DefineCallbacks(myAddItem, myDeleteItem, myShutDownRequest, mySetItemValue, myGetRefreshNeed, mySetServerState, myGetServerInfo, myGetItemInfo);
    	}
    }
    
    public static void mciShutdownSignal()
    {
    	m_drv.ShutdownSignal();
    }

    public static unsafe int mciRefreshItems(int numItems, int* appHandles)
    {
		int i;
		// numItems must not be negative, and appHandles must point to at least numItems ints.
		int[] RefreshThese = new int[numItems];
    	
    	for (i = 0; i < numItems; i++)
    	{
    		RefreshThese[i] = *(appHandles + i);
    	}
    	
    	return  m_drv.RefreshItems(RefreshThese);
    }
    
    /// <summary>
    /// Writes the property value into the caller's VARIANT. A negative return code or a null value
    /// leaves it untouched and passes the plugin's code through.
    /// </summary>
    public static unsafe int mciGetPropertyValue(uint ItemHandle, uint PropID, tagVARIANT* Value)
	{
		int retVal = 0;
		
		//value is an output parameter.
		object outValue = null;
    	retVal = m_drv.GetPropertyValue((int)ItemHandle, (int)PropID, ref outValue);
		
		if (retVal >= 0 && outValue != null) {
			Marshal.GetNativeVariantForObject(outValue, (IntPtr)Value);
			switch(PropID)
			{	
				case 1:
					return 0;
				// Overwrites only the leading 16-bit type tag with 0x0040 and leaves the payload
				// written above in place.
				case 4:
					*((short*)Value) = 0x0040;
					return 0;
				default:
					break;
			}
		}
		
		return retVal;
	}

	public static unsafe int mciBrowseGetFullItemID(char* szItemDataID, COpcString * currentBranch, char** szItemID) {
		//not handling the case where the current branch is null. This should not happen at this point.
		//Turns out it happens at exit, so taking care of it.
	    int retVal;
	    string returnString = null;
	    
	    
	    // The current branch is null at exit, so an empty branch string is passed to the plugin
	    // instead.
	    if(Module1.IsNullOrEmpty(currentBranch))
	    {
			retVal = m_drv.BrowseGetFullItemID(new string(szItemDataID), new string((char*)null), ref returnString);    	
	    }
	    else
	    {
			retVal = m_drv.BrowseGetFullItemID(new string(szItemDataID), new string(Module1.GetChars(currentBranch)), ref returnString);
	    }
	    // Allocated with StringToHGlobalUni, wide characters as char* reads them, and handed out
	    // through szItemID. Nothing here frees it, so the native caller owns the block.
	    *szItemID = (char*)Marshal.StringToHGlobalUni(returnString).ToPointer();
	    return retVal;
	}
}



partial class AppCallback
{
	public int mDeleteItem(int AppItemHandle)
	{
		// Always returns this fixed code, so no item is ever deleted through this callback.
		return -1073478650;
	}

	public unsafe void mSetServerState(int newState)
	{
		Module1.SetServerState(Module1.GetCache(), newState);
	}

	public unsafe void mShutDownRequest(string reason)
	{
		//cannot pass in a managed string to unmanaged code
		Module1.ShutdownServer((char*)Marshal.StringToHGlobalUni(reason).ToPointer(), true);
	}

	
	
	
}
