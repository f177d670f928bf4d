/*
 * Declares the native routines that a mixed native and managed OPC Data Access style server calls:
 * Win32, OLE Automation, C runtime and native OPC helpers. It also holds small static helpers that
 * read and write native objects through fixed byte offsets. Most helpers take a raw pointer p and
 * treat it as a run of 4-byte fields with pointers stored as ints, so every offset must match the
 * native layout exactly. The container helpers (arrays, block lists, hash tables, circular
 * buffers) share one pattern: a data pointer at offset 0 with a count or capacity beside it, freed
 * through DeleteArray or OpcFree and then zeroed. The group, group item and cache item accessors
 * feed the read, sampling and update-rate logic. The final part runs module start-up and shutdown
 * through a reference count, exit-callback lists and a GCHandle that holds the current
 * load-failure message.
 */
using Microsoft.VisualC;
using QuaveTo;
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

namespace DANSrv;

internal partial class Module1
{
	/// <summary>
	/// Set to 1 by the first DomainUnload call through Interlocked.Exchange, so later calls skip
	/// the shutdown work; ResetUninitialized puts it back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int uninitialized;

	/// <summary>
	/// Returned to NotStarted by ResetFirstStageState; the second, third and fourth stage fields
	/// below each have their own reset method that does the same.
	/// </summary>
	[FixedAddressValueType]
	internal static CrtImplementationDetails.Progress.State firstStageState;

	/// <summary>
	/// Cleared to false by ResetDefaultDomainFlag.
	/// </summary>
	[FixedAddressValueType]
	internal static bool defaultDomainFlag;

	[FixedAddressValueType]
	internal static CrtImplementationDetails.Progress.State secondStageState;

	/// <summary>
	/// DomainUnload does nothing while this is 0; ResetInitialized sets it to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int initialized;

	[FixedAddressValueType]
	internal static CrtImplementationDetails.Progress.State thirdStageState;

	[FixedAddressValueType]
	internal static CrtImplementationDetails.Progress.State fourthStageState;

	/// <summary>
	/// Capacity, in entries, of the app-domain exit list; _initatexit_app_domain sets it to 32 when
	/// it allocates the list.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;

	[FixedAddressValueType]
	internal static CrtImplementationDetails.ObjectHandle exitHandle;

	/// <summary>
	/// Start of the app-domain exit list; _initatexit_app_domain points this and the end pointer at
	/// the same fresh block, and begin equal to end means the list is empty.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitbegin_app_domain;

	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Has no DllImport attribute and names no library, unlike the DLL imports that follow; it is
	/// called as native code directly.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern uint _wWinMainCRTStartup();

	/// <summary>
	/// The kernel32 imports use StdCall with SetLastError, so after a failing call the Win32 error
	/// code can be read through Marshal.GetLastWin32Error.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern uint GetCurrentThreadId();

	/// <summary>
	/// Paired with EnterCriticalSection; ConstructLock, Unlock and GetCacheItems wrap their work in
	/// the two, and each enter must be matched by a leave on the same thread.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);

	/// <summary>
	/// The msvcr90.dll imports use Cdecl, the convention the C runtime exports with; a mismatched
	/// convention would unbalance the stack on each call.
	/// </summary>
	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int __CxxQueryExceptionSize();

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __CxxDetectRethrow(void* p0);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ExitWithCode(uint p0);

	/// <summary>
	/// EntryPoint binds to the exact exported symbol, so the managed name can differ from the
	/// export. GetCacheItems allocates with NewArray, so its arrays pair with DeleteArray.
	/// </summary>
	[DllImport("msvcr90.dll", EntryPoint = "??_U@YAPAXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* NewArray(uint p0);

	/// <summary>
	/// The second argument is the destination size in characters, not bytes; SaveCmdLine passes
	/// length + 1 for a buffer of length * 2 + 2 bytes.
	/// </summary>
	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int wcscpy_s(char* p0, uint p1, char* p2);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe long _time64(long* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* ConstructString(COpcString* p0);

	[DllImport("msvcr90.dll", EntryPoint = "??_V@YAXPAX@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DeleteArray(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyString(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* AssignString(COpcString* p0, COpcString* p1);

	/// <summary>
	/// OpcFree pairs with OpcAlloc below; every FreeMemory helper and the hand-written ClearBlocks
	/// overloads release through it.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcFree(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* OpcAlloc(uint p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyComModule(COpcComModule* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint OpcWinMain(COpcComModule* p0, HINSTANCE__* p1, char* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcComModule* ConstructComModule(COpcComModule* p0, COpcString* p1, COpcString* p2, COpcString* p3, _GUID* p4, TOpcClassTableEntry* p5, TClassCategories* p6, [MarshalAs(UnmanagedType.U1)] bool p7);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool ParseGuid(COpcString* p0, _GUID* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* ConstructString(COpcString* p0, char* p1);

	/// <summary>
	/// The AddRef helpers apply this to the 4-byte reference count just before an interface
	/// pointer; the value returned is the count after the change.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int InterlockedDecrement(int* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int InterlockedIncrement(int* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* ConstructString(COpcString* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe char* GetBuffer(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CompareStrings(COpcString* p0, COpcString* p1);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int VariantCopy(tagVARIANT* p0, tagVARIANT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool IsEmptyString(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe char* CopyBuffer(COpcString* p0);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int VariantClear(tagVARIANT* p0);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void VariantInit(tagVARIANT* p0);

	[DllImport("msvcr90.dll", EntryPoint = "??3@YAXPAX@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void delete(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcVariantClear(tagVARIANT* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcVariantInit(tagVARIANT* p0);

	/// <summary>
	/// The @ prefix lets a C# keyword serve as the method name; binding is still by the exported
	/// symbol in EntryPoint.
	/// </summary>
	[DllImport("msvcr90.dll", EntryPoint = "??2@YAPAXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* @new(uint p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool ParseUInt32(COpcString* p0, uint* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool ParseBoolean(COpcString* p0, bool* p1);

	/// <summary>
	/// Frees strings made by SysAllocString, such as the one GetEnumValue returns.
	/// </summary>
	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SysFreeString(char* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool StringsEqual(COpcString* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void NormalizeString(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlElement* ConstructXmlElement(COpcXmlElement* p0, IUnknown* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlElement* AssignXmlElement(COpcXmlElement* p0, COpcXmlElement* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyXmlElement(COpcXmlElement* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void TrimString(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool MatchesName(COpcXmlElement* p0, OpcXml.QName* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetChildElements(COpcXmlElement* p0, XmlElementArray* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyXmlAttribute(COpcXmlAttribute* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlAttribute* GetAttribute(COpcXmlElement* p0, COpcXmlAttribute* p1, COpcString* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool ParseInt64(COpcString* p0, long* p1);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int wcsncpy_s(char* p0, uint p1, char* p2, uint p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe char* ToWideString(sbyte* p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* ConstructString(COpcString* p0, sbyte* p1);

	/// <summary>
	/// Returns a new length-prefixed copy that the receiver must release with SysFreeString;
	/// GetEnumValue hands such a copy to its caller.
	/// </summary>
	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe char* SysAllocString(char* p0);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern ushort towupper(ushort p0);

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int iswlower(ushort p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* GetBrowseName(COpcBrowseElement* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* ConcatStrings(COpcString* p0, COpcString* p1, COpcString* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcBrowseElement* ConstructBrowseElement(COpcBrowseElement* p0, COpcBrowseElement* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyBrowseElement(COpcBrowseElement* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern _FILETIME OpcUtcNow();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* SubString(COpcString* p0, COpcString* p1, uint p2, uint p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetLength(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool QueueMessage(COpcThreadPool* p0, COpcMessage* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void StopThreadPool(COpcThreadPool* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool StartThreadPool(COpcThreadPool* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool LoadXml(COpcXmlDocument* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int OpcInsertSelfRegInfo(IXMLDOMElement* p0, IXMLDOMElement* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool InitializeDocument(COpcXmlDocument* p0, COpcString* p1, COpcString* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int OpcExtractSelfRegInfo(IXMLDOMElement* p0, IXMLDOMElement** p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlElement* GetRootElement(COpcXmlDocument* p0, COpcXmlElement* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool SaveXml(COpcXmlDocument* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyXmlDocument(COpcXmlDocument* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlDocument* ConstructXmlDocument(COpcXmlDocument* p0, IXMLDOMDocument* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe char* OpcStrDup(char* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool OpcMatchPattern(char* p0, char* p1, [MarshalAs(UnmanagedType.U1)] bool p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcBrowseElement* GetChild(COpcBrowseElement* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* GetItemId(COpcBrowseElement* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearString(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearBrowseElement(COpcBrowseElement* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* GetBrowsePath(COpcBrowseElement* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcBrowseElement* FindChild(COpcBrowseElement* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcBrowseElement* CreateChild(COpcBrowseElement* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyThreadPool(COpcThreadPool* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcThreadPool* ConstructThreadPool(COpcThreadPool* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ClearOpcVariant(COpcVariant* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetSafeArrayLength(COpcSafeArray* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcVariantCopy(tagVARIANT* p0, tagVARIANT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ChangeVariantType(tagVARIANT* p0, tagVARIANT* p1, uint p2, ushort p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, ushort p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, float p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, _FILETIME* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, short p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void LockSafeArray(COpcSafeArray* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* GetSafeArrayData(COpcSafeArray* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void UnlockSafeArray(COpcSafeArray* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void AllocateSafeArray(COpcSafeArray* p0, ushort p1, uint p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroySafeArray(COpcSafeArray* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcSafeArray* ConstructSafeArray(COpcSafeArray* p0, tagVARIANT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern _FILETIME OpcMinDate();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcVariant* AssignVariant(COpcVariant* p0, tagVARIANT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool IsInterfaceConnected(COpcCPContainer* p0, _GUID* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetConnectionCallback(COpcCPContainer* p0, _GUID* p1, IUnknown** p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void RegisterConnectionPoint(COpcCPContainer* p0, _GUID* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void UnregisterConnectionPoint(COpcCPContainer* p0, _GUID* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcCPContainer* ConstructContainer(COpcCPContainer* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyContainer(COpcCPContainer* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe double ToDouble(COpcVariant* p0);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int VariantChangeType(tagVARIANT* p0, tagVARIANT* p1, ushort p2, ushort p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool VariantsEqual(tagVARIANT* p0, tagVARIANT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* ConcatStrings(COpcString* p0, COpcString* p1, char* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool FormatUInt32(uint* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool ParseHexUInt32(COpcString* p0, uint* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int FindString(COpcString* p0, char* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void FreeStringData(COpcString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcEnumUnknown* ConstructEnumUnknown(COpcEnumUnknown* p0, uint p1, IUnknown*** p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcEnumString* ConstructEnumString(COpcEnumString* p0, uint p1, char*** p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcEnumUnknown* ConstructEnumUnknown(COpcEnumUnknown* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcEnumString* ConstructEnumString(COpcEnumString* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int FormatText(char* p0, int p1, uint p2, char** p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetTimeZoneInformation(_TIME_ZONE_INFORMATION* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyCommon(COpcCommon* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcCommon* ConstructCommon(COpcCommon* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcMessage* ConstructMessage(COpcMessage* p0, uint p1, IOpcMessageCallback* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyMessage(COpcMessage* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlElement* ConstructXmlElement(COpcXmlElement* p0, COpcXmlElement* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlAttribute* AddAttribute(COpcXmlElement* p0, COpcXmlAttribute* p1, COpcString* p2, COpcString* p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool CreateDocument(COpcXmlDocument* p0, COpcString* p1, COpcString* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* GetAttributeValue(COpcXmlAttribute* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool InitializeDocument(COpcXmlDocument* p0, IXMLDOMElement* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcXmlElement* FindElement(COpcXmlDocument* p0, COpcXmlElement* p1, COpcString* p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	public static extern unsafe bool LoadFromFile(COpcXmlDocument* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void OpcWriteVariant(tagVARIANT* p0, COpcString* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ReverseFind(COpcString* p0, char* p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe COpcString* CopyString(COpcString* p0, COpcString* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetEvent(void* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void Sleep(uint p0);

	/// <summary>
	/// QueryPerformanceCounter returns a tick count and QueryPerformanceFrequency the ticks per
	/// second, so elapsed seconds are a tick difference divided by the frequency.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int QueryPerformanceCounter(_LARGE_INTEGER* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int QueryPerformanceFrequency(_LARGE_INTEGER* p0);

	/// <summary>
	/// The second argument is a timeout in milliseconds.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint WaitForSingleObject(void* p0, uint p1);

	/// <summary>
	/// A nonzero second argument selects a manual-reset event and the third sets the initial
	/// signalled state; SetEvent and ResetEvent change it, and CloseHandle releases it.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* CreateEventW(_SECURITY_ATTRIBUTES* p0, int p1, int p2, char* p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CloseHandle(void* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetThreadPriority(void* p0, int p1);

	/// <summary>
	/// GetMessageW blocks until a message is posted to the thread, while PeekMessageW returns
	/// immediately; PostThreadMessageW posts to a thread by its id.
	/// </summary>
	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetMessageW(tagMSG* p0, HWND__* p1, uint p2, uint p3);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int PeekMessageW(tagMSG* p0, HWND__* p1, uint p2, uint p3, uint p4);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int PostThreadMessageW(uint p0, uint p1, uint p2, int p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ResetEvent(void* p0);

	[DllImport("version.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int VerQueryValueW(void* p0, char* p1, void** p2, uint* p3);

	/// <summary>
	/// In the Win32 API these three work as a sequence: GetFileVersionInfoSizeW gives the buffer
	/// size, GetFileVersionInfoW fills a buffer of that size, and VerQueryValueW reads named values
	/// out of the filled block.
	/// </summary>
	[DllImport("version.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetFileVersionInfoW(char* p0, uint p1, uint p2, void* p3);

	[DllImport("version.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetFileVersionInfoSizeW(char* p0, uint* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetModuleFileNameW(HINSTANCE__* p0, char* p1, uint p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* _getFiberPtrId();

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _amsg_exit(int p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void __security_init_cookie();

	/// <summary>
	/// The msvcm90 imports raise module load errors, wrap nested failures and register the unload
	/// handler; Initialize, Cleanup and RegisterUnloadEvents call them.
	/// </summary>
	[DllImport("msvcm90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ThrowModuleLoadException(string p0, Exception p1);

	[DllImport("msvcm90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ThrowModuleLoadException(string p0);

	[DllImport("msvcm90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ReportModuleError();

	[DllImport("msvcm90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ThrowNestedException(Exception p0, Exception p1);

	[DllImport("msvcm90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void RegisterModuleUninitializer(EventHandler p0);

	/// <summary>
	/// _cexit runs C runtime termination without ending the process; UninitializeCallback calls it
	/// only when cexitPending is set.
	/// </summary>
	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _cexit();

	[DllImport("msvcr90.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	[DllImport("msvcr90.dll", EntryPoint = "?terminate@@YAXXZ", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void terminate();

	/// <summary>
	/// Releases through OpcFree. The numbered FreeMemory and AllocateMemory helpers are thin
	/// wrappers with identical bodies, and several are passed by address to ___CxxCallUnwindDelDtor
	/// as the release routine for a failed construction.
	/// </summary>
	internal static unsafe void FreeMemory1(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Returns the shared cache pointer as stored, with no locking and no added reference.
	/// </summary>
	internal static unsafe COpcDaCache* GetCache()
	{
		return g_pCache;
	}

	/// <summary>
	/// Copies a null-terminated wide command line into a fresh OpcAlloc buffer held in g_CmdLine.
	/// The length is found by scanning to the terminator, then length * 2 + 2 bytes are requested:
	/// two bytes per character plus the terminator. For "ab" that is 6 bytes, and wcscpy_s is given
	/// a capacity of 3 characters.
	/// </summary>
	internal static unsafe void SaveCmdLine(char* cmdLine)
	{
		char* end = cmdLine;
		while (*end != '\0')
		{
			end++;
		}
		// Subtracting char pointers counts characters, not bytes.
		int length = (int)(end - cmdLine);
		g_CmdLine = (char*)OpcAlloc((uint)(length * 2 + 2));
		wcscpy_s(g_CmdLine, (uint)(length + 1), cmdLine);
	}

	internal static int GetBrowseMode()
	{
		return g_BrowseMode;
	}

	internal static int GetValidateMode()
	{
		return g_ValidateMode;
	}

	/// <summary>
	/// Ignores its server argument and starts the server with true; g_StartServer below passes
	/// false and drops the result.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool OnStartServer(CTSNDaServer* p)
	{
		return StartServer(true);
	}

	internal static void g_StartServer()
	{
		StartServer(false);
	}

	/// <summary>
	/// Frees the element block at offset 0 with DeleteArray when it is nonzero, then zeroes the
	/// count at offset 4 and the pointer, so a second call finds 0 and frees nothing. The other
	/// ClearArray overloads share this body.
	/// </summary>
	internal static unsafe void ClearArray(PropertyArray* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	/// <summary>
	/// Returns the address of slot uIndex in the pointer block at offset 0, with a 4-byte stride:
	/// index 3 is the base plus 12. The count at offset 4 is not read, so the caller must keep
	/// uIndex below it.
	/// </summary>
	internal static unsafe COpcDaProperty** GetPropertyAt(PropertyArray* p, uint uIndex)
	{
		return (COpcDaProperty**)(*(int*)p + (int)(uIndex * 4u));
	}

	internal static unsafe void FreeMemory2(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Builds an empty block header with both fields zeroed, then an array of uBlockSize 16-byte
	/// entries, each with its first and last 4-byte fields zeroed. The entry pointer is stored at
	/// offset 4 and stays 0 when OpcAlloc returns null. The ConstructBlock overloads further down
	/// repeat this body with a different release routine.
	/// </summary>
	internal static unsafe ag.COpcBlock* ConstructBlock(ag.COpcBlock* p, uint uBlockSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		// Guards the multiply: 268435455 * 16 still fits in a uint, so larger counts request
		// uint.MaxValue bytes instead of a wrapped small size. For 4 entries the request is 64
		// bytes.
		uint byteCount = uBlockSize <= 268435455u ? uBlockSize * 16u : uint.MaxValue;
		ag.COpcEntry* entries = (ag.COpcEntry*)OpcAlloc(byteCount);
		bool constructed = false;
		ag.COpcEntry* result = null;
		try
		{
			if (entries != null)
			{
				byte* entry = (byte*)entries;
				// Counts down from uBlockSize - 1 to 0, so exactly uBlockSize entries are touched;
				// a size of 0 skips the loop.
				for (int remaining = (int)uBlockSize - 1; remaining >= 0; remaining--)
				{
					*(int*)entry = 0;
					*(int*)(entry + 12) = 0;
					entry += 16;
				}
				result = entries;
			}
			constructed = true;
		}
		finally
		{
			// constructed stays false only when an exception leaves the try block; the entry
			// memory is then handed to the unwind helper with FreeMemory3 as its release routine
			// while the exception continues.
			if (!constructed)
			{
				___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeMemory3), (void*)entries);
			}
		}
		*(int*)((byte*)p + 4) = (int)result;
		return p;
	}

	internal static unsafe void FreeMemory3(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Drops one level from the lock count at offset 0 and releases the critical section stored at
	/// offset 4 only when that count reaches zero. Before leaving, it decrements the counter at
	/// offset 28 of the section object and, when that hits zero, writes -1 to the owner field at
	/// offset 24, undoing what ConstructLock recorded.
	/// </summary>
	internal static unsafe void Unlock(COpcLock* p)
	{
		*(int*)p = *(int*)p - 1;
		if (*(int*)p == 0)
		{
			COpcCriticalSection* section = (COpcCriticalSection*)*(int*)((byte*)p + 4);
			GetCurrentThreadId();
			*(int*)((byte*)section + 28) = *(int*)((byte*)section + 28) - 1;
			if (*(int*)((byte*)section + 28) == 0)
			{
				*(int*)((byte*)section + 24) = -1;
			}
			LeaveCriticalSection((_RTL_CRITICAL_SECTION*)section);
		}
	}

	/// <summary>
	/// Loops until the count at offset 0 is zero. The section is left only on the pass where the
	/// count reaches zero, so a lock held at any depth produces one LeaveCriticalSection, matching
	/// the single EnterCriticalSection in ConstructLock. A count already at zero does nothing.
	/// </summary>
	internal static unsafe void UnlockAll(COpcLock* p)
	{
		while (*(uint*)p > 0u)
		{
			*(int*)p = *(int*)p - 1;
			if (*(int*)p == 0)
			{
				COpcCriticalSection* section = (COpcCriticalSection*)*(int*)((byte*)p + 4);
				GetCurrentThreadId();
				*(int*)((byte*)section + 28) = *(int*)((byte*)section + 28) - 1;
				if (*(int*)((byte*)section + 28) == 0)
				{
					*(int*)((byte*)section + 24) = -1;
				}
				LeaveCriticalSection((_RTL_CRITICAL_SECTION*)section);
			}
		}
	}

	/// <summary>
	/// Enters the critical section and returns p with its count set to 1. The owner field at offset
	/// 24 gets the current thread id only when it holds -1, so a re-entrant acquire by the same
	/// thread keeps the first id. The counter at offset 28 grows by one for each ConstructLock on
	/// that section.
	/// </summary>
	internal static unsafe COpcLock* ConstructLock(COpcLock* p, COpcCriticalSection* cLock)
	{
		*(int*)((byte*)p + 4) = (int)cLock;
		// The section is entered before its bookkeeping fields are touched, so only the holder
		// writes them.
		EnterCriticalSection((_RTL_CRITICAL_SECTION*)cLock);
		if (*(int*)((byte*)cLock + 24) == -1)
		{
			*(int*)((byte*)cLock + 24) = (int)GetCurrentThreadId();
		}
		*(int*)((byte*)cLock + 28) = *(int*)((byte*)cLock + 28) + 1;
		*(int*)p = 1;
		return p;
	}

	internal static unsafe void FreeMemory4(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory5(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory6(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe COpcDaGroup* CreateGroup(COpcDaServer* p, COpcDaServer* cServer, COpcString* cName)
	{
		// If OpcAlloc returns null, no constructor runs and null is returned. If ConstructGroup
		// throws, the memory is released through the unwind helper.
		COpcDaGroup* memory = (COpcDaGroup*)OpcAlloc(280u);
		bool constructed = false;
		COpcDaGroup* group = null;
		try
		{
			if (memory != null)
			{
				group = ConstructGroup(memory, cServer, cName);
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeMemory6), (void*)memory);
			}
		}
		return group;
	}

	internal static unsafe void FreeMemory7(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// The reference count is the 4-byte field just before p, and the object handed to
	/// ReleaseComObject starts 8 bytes before p, so p sits at offset 8 of that object. The other
	/// AddRef and Release pairs use the same two offsets, and both must change together if the
	/// layout does.
	/// </summary>
	internal static unsafe uint AddRef(CTSNDaServer* p)
	{
		return (uint)InterlockedIncrement((int*)((byte*)p - 4));
	}

	internal static unsafe uint Release(CTSNDaServer* p)
	{
		return ReleaseComObject((COpcComObject*)((byte*)p - 8));
	}

	internal static unsafe uint* GetLocaleIds(COpcCommon* p)
	{
		return null;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool FinalRelease(COpcComObject* p)
	{
		return true;
	}

	internal static unsafe int FinalConstruct(COpcComObject* p)
	{
		return 0;
	}

	internal static unsafe void FreeMemory8(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Compares the two 16-byte identifiers byte by byte and returns 1 only when all bytes match, 0
	/// at the first difference. Reading the bytes as signed does not matter because only equality
	/// is tested.
	/// </summary>
	internal static unsafe int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
	{
		sbyte* left = (sbyte*)rguid1;
		sbyte* right = (sbyte*)rguid2;
		for (int i = 0; i < 16; i++)
		{
			if (left[i] != right[i])
			{
				return 0;
			}
		}
		return 1;
	}

	/// <summary>
	/// Multiplicative string hash with factor 33, starting from 0 and wrapping in unsigned
	/// arithmetic. For "ab": 97, then 97 * 33 + 98 = 3299. An empty string hashes to 0, while a key
	/// with no buffer hashes to uint.MaxValue, so the two cases get different values.
	/// </summary>
	internal static unsafe uint HashKey(COpcString* cKey)
	{
		char* text = GetBuffer(cKey);
		if (text == null)
		{
			return uint.MaxValue;
		}
		uint hash = 0u;
		for (; *text != '\0'; text++)
		{
			hash = hash * 33u + *text;
		}
		return hash;
	}

	internal static unsafe StringArray* AssignStringArray(StringArray* p, StringArray* cArray)
	{
		SetSize(p, *(uint*)((byte*)cArray + 4));
		// Both arrays are indexed with a 4-byte stride up to the source count, so p must hold at
		// least that many strings once SetSize has been called.
		for (uint i = 0u; i < *(uint*)((byte*)cArray + 4); i++)
		{
			int offset = (int)i * 4;
			// Each element address is that array's data pointer at offset 0 plus i * 4, computed
			// separately for destination and source.
			AssignString((COpcString*)(*(int*)p + offset), (COpcString*)(*(int*)cArray + offset));
		}
		return p;
	}

	internal static unsafe void DestroyList(StringList* p)
	{
		ClearBlocks(p);
	}

	/// <summary>
	/// Walks the singly linked block chain that starts at offset 16; the first 4 bytes of each
	/// block point to the next, and that link is read before DeleteBlock frees the current block.
	/// All five header fields are then zeroed, leaving the list empty and reusable.
	/// </summary>
	internal static unsafe void ClearBlocks(StringList* p)
	{
		StringList.CVsBlock* block = (StringList.CVsBlock*)*(int*)((byte*)p + 16);
		while (block != null)
		{
			StringList.CVsBlock* next = (StringList.CVsBlock*)*(int*)block;
			DeleteBlock(block, 1u);
			block = next;
		}
		*(int*)((byte*)p + 8) = 0;
		*(int*)((byte*)p + 12) = 0;
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
		*(int*)((byte*)p + 16) = 0;
	}

	internal static unsafe void FreeMemory9(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory10(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// ClearTable runs before the bucket array at offset 0 is freed, so entries are released while
	/// the array that reaches them still exists. The other DestroyTable overloads keep the same
	/// order.
	/// </summary>
	internal static unsafe void DestroyTable(bt* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	/// <summary>
	/// The node's string lives at offset 8 and is constructed in place; DestroyNode tears down the
	/// same field.
	/// </summary>
	internal static unsafe StringList.CVsNode* ConstructNode(StringList.CVsNode* p)
	{
		ConstructString((COpcString*)((byte*)p + 8));
		return p;
	}

	internal static unsafe void DestroyNode(StringList.CVsNode* p)
	{
		DestroyString((COpcString*)((byte*)p + 8));
	}

	internal static unsafe void FreeMemory11(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Same construction as the first ConstructBlock overload, with FreeMemory12 as the release
	/// routine if an exception escapes.
	/// </summary>
	internal static unsafe cc.COpcBlock* ConstructBlock(cc.COpcBlock* p, uint uBlockSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		uint byteCount = uBlockSize <= 268435455u ? uBlockSize * 16u : uint.MaxValue;
		cc.COpcEntry* entries = (cc.COpcEntry*)OpcAlloc(byteCount);
		bool constructed = false;
		cc.COpcEntry* result = null;
		try
		{
			if (entries != null)
			{
				byte* entry = (byte*)entries;
				for (int remaining = (int)uBlockSize - 1; remaining >= 0; remaining--)
				{
					*(int*)entry = 0;
					*(int*)(entry + 12) = 0;
					entry += 16;
				}
				result = entries;
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeMemory12), (void*)entries);
			}
		}
		*(int*)((byte*)p + 4) = (int)result;
		return p;
	}

	internal static unsafe void FreeMemory12(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory13(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory14(void* p)
	{
		OpcFree(p);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool ReadTypeDictionary(COpcTypeDictionary* p, COpcXmlElement* cElement)
	{
		return false;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool ReadFieldType(COpcFieldType* p, COpcXmlElement* cElement)
	{
		return false;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool ReadTypeDescription(COpcTypeDescription* p, COpcXmlElement* cElement)
	{
		return false;
	}

	internal static unsafe void ClearArray(z* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	/// <summary>
	/// Returns the interface pointer held in the attribute's first field without adding a
	/// reference, so the result is valid only while the attribute holds it.
	/// </summary>
	internal static unsafe IXMLDOMAttribute* GetXmlAttributeInterface(COpcXmlAttribute* p)
	{
		return (IXMLDOMAttribute*)*(int*)p;
	}

	internal static unsafe void FreeMemory15(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void DestroyTable(bm* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	/// <summary>
	/// Only the string key at offset 4 is destroyed; the other entry fields are left as they are.
	/// </summary>
	internal static unsafe void DestroyEntry(bm.COpcEntry* p)
	{
		DestroyString((COpcString*)((byte*)p + 4));
	}

	internal static unsafe void FreeMemory16(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// The critical section sits at the start of the object, so p is passed unchanged. The section
	/// must not be held or used again after deletion.
	/// </summary>
	internal static unsafe void DestroyLock(COpcSynchObject* p)
	{
		DeleteCriticalSection((_RTL_CRITICAL_SECTION*)p);
	}

	/// <summary>
	/// The version info begins with a string, and that string is all that is destroyed here.
	/// </summary>
	internal static unsafe void DestroyVersionInfo(OpcDaVersionInfo* p)
	{
		DestroyString((COpcString*)p);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool LoadCacheElement(COpcDaCache* p, COpcXmlElement* cRoot)
	{
		return true;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool SaveCacheElement(COpcDaCache* p, COpcXmlElement* cRoot)
	{
		return true;
	}

	internal static unsafe void DestroyTable(cc* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	internal static unsafe void DestroyTable(CacheItemMap* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	/// <summary>
	/// On a hit, copies the cache item pointer at offset 8 of the entry into cValue and returns
	/// true; on a miss, cValue is left untouched and false is returned.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool LookupCacheItem(CacheItemMap* p, COpcString* cKey, COpcDaCacheItem** cValue)
	{
		CacheItemMap.COpcEntry* entry = FindEntry(p, cKey);
		if (entry == null)
		{
			return false;
		}
		*(int*)cValue = *(int*)((byte*)entry + 8);
		return true;
	}

	internal static unsafe void DestroyTable(cj* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	/// <summary>
	/// Zeroes the data pointer and count before SetSize, so SetSize starts from an empty array
	/// rather than whatever bytes p held. The other ConstructArray overloads do the same.
	/// </summary>
	internal static unsafe ck* ConstructArray(ck* p, uint uSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		SetSize(p, uSize);
		return p;
	}

	internal static unsafe void ClearArray(ck* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe uint GetCount(ck* p)
	{
		return *(uint*)((byte*)p + 4);
	}

	internal static unsafe cl* ConstructArray(cl* p, uint uSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		SetSize(p, uSize);
		return p;
	}

	internal static unsafe void ClearArray(cl* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe void FreeMemory17(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory18(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void DestroyEntry(CacheItemMap.COpcEntry* p)
	{
		DestroyString((COpcString*)((byte*)p + 4));
	}

	internal static unsafe void DestroyEntry(cj.COpcEntry* p)
	{
		DestroyString((COpcString*)((byte*)p + 4));
	}

	internal static unsafe void FreeMemory19(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory20(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// The critical section is at offset 0 of the synch object, so the same address serves as both.
	/// </summary>
	internal static unsafe COpcCriticalSection* GetCriticalSection(COpcSynchObject* p)
	{
		return (COpcCriticalSection*)p;
	}

	internal static unsafe void DestroyVariant(COpcVariant* p)
	{
		ClearOpcVariant(p);
	}

	/// <summary>
	/// Property layout used by these setters: description string at offset 8, value at offset 16,
	/// error code at offset 32.
	/// </summary>
	internal static unsafe void SetDescription(COpcDaProperty* p, COpcString* cDescription)
	{
		AssignString((COpcString*)((byte*)p + 8), cDescription);
	}

	internal static unsafe void SetValue(COpcDaProperty* p, tagVARIANT* cValue)
	{
		AssignVariant((COpcVariant*)((byte*)p + 16), cValue);
	}

	internal static unsafe void SetError(COpcDaProperty* p, int HRESULT)
	{
		*(int*)((byte*)p + 32) = HRESULT;
	}

	/// <summary>
	/// Cache item fields read here and below: data type as 16 bits at offset 28, access rights at
	/// offset 32; GetItemResult and GetPropertyValue use the same offsets.
	/// </summary>
	internal static unsafe ushort GetDataType(COpcDaCacheItem* p)
	{
		return *(ushort*)((byte*)p + 28);
	}

	internal static unsafe uint GetAccessRights(COpcDaCacheItem* p)
	{
		return *(uint*)((byte*)p + 32);
	}

	/// <summary>
	/// Fills the result's type at offset 4 and access rights at offset 8 from the cache item, and
	/// zeroes the fields at offsets 12 and 16. Any other fields of cResult are left for the caller.
	/// </summary>
	internal static unsafe void GetItemResult(COpcDaCacheItem* p, tagOPCITEMRESULT* cResult)
	{
		*(ushort*)((byte*)cResult + 4) = *(ushort*)((byte*)p + 28);
		*(int*)((byte*)cResult + 8) = *(int*)((byte*)p + 32);
		*(int*)((byte*)cResult + 12) = 0;
		*(int*)((byte*)cResult + 16) = 0;
	}

	/// <summary>
	/// Initializes cValue first, so every path leaves a valid variant, then picks a source by
	/// property id. Ids 1 to 6 come from cache item fields; any other id goes to
	/// AppWrapper.mciGetPropertyValue with the handle at offset 16, and its status is returned
	/// unchanged.
	/// </summary>
	internal static unsafe int GetPropertyValue(COpcDaCacheItem* p, uint dwPropertyID, tagVARIANT* cValue)
	{
		OpcVariantInit(cValue);
		switch (dwPropertyID)
		{
			case 1u:
				OpcWriteVariant(cValue, (short)*(ushort*)((byte*)p + 28));
				break;
			case 2u:
				// Bit 0 of the access rights must be set for the value to be read; otherwise the
				// negative status is returned and cValue stays empty.
				if ((*(int*)((byte*)p + 32) & 1) == 0)
				{
					return -1073479674;
				}
				GetCacheItemValue(p, cValue);
				break;
			case 3u:
				OpcWriteVariant(cValue, *(ushort*)((byte*)p + 96));
				break;
			case 4u:
				OpcWriteVariant(cValue, (_FILETIME*)((byte*)p + 100));
				*(short*)cValue = 7;
				break;
			case 5u:
				OpcWriteVariant(cValue, *(uint*)((byte*)p + 32));
				break;
			case 6u:
			{
				// A per-item rate at offset 20 replaces the rate at offset 24 unless it holds
				// uint.MaxValue, which marks it unset. With 500 stored there the result is 500.0;
				// with uint.MaxValue the offset 24 value is used.
				float scanRate = *(uint*)((byte*)p + 24);
				uint itemRate = *(uint*)((byte*)p + 20);
				if (itemRate != uint.MaxValue)
				{
					scanRate = itemRate;
				}
				OpcWriteVariant(cValue, scanRate);
				break;
			}
			default:
				return AppWrapper.mciGetPropertyValue(*(uint*)((byte*)p + 16), dwPropertyID, cValue);
		}
		return 0;
	}

	/// <summary>
	/// Linear search of the enum strings for an exact, case-sensitive match, comparing 16-bit units
	/// up to the terminator. Returns the index of the first match, or -1 for a null value or no
	/// match. For "On" among "Off" and "On", "Off" fails at its second unit and index 1 is
	/// returned.
	/// </summary>
	internal static unsafe int GetEnumIndex(COpcDaCacheItem* p, StringArray* cEnumValues, char* szEnumValue)
	{
		if (szEnumValue == null)
		{
			return -1;
		}
		for (uint i = 0u; i < *(uint*)((byte*)cEnumValues + 4); i++)
		{
			short* candidate = (short*)GetBuffer((COpcString*)(*(int*)cEnumValues + (int)(i * 4u)));
			short* value = (short*)szEnumValue;
			// The loop continues only while units are equal, so reaching a zero unit means both
			// strings ended at the same place.
			while (*value == *candidate)
			{
				if (*value == 0)
				{
					return (int)i;
				}
				value++;
				candidate++;
			}
		}
		return -1;
	}

	/// <summary>
	/// Returns a new BSTR copy of the entry at iEnumIndex, or null when the index is negative or
	/// not below the count at offset 4. The caller owns the copy and frees it with SysFreeString.
	/// </summary>
	internal static unsafe char* GetEnumValue(COpcDaCacheItem* p, StringArray* cEnumValues, int iEnumIndex)
	{
		if (iEnumIndex >= 0 && iEnumIndex < *(int*)((byte*)cEnumValues + 4))
		{
			return SysAllocString(GetBuffer((COpcString*)(iEnumIndex * 4 + *(int*)cEnumValues)));
		}
		return null;
	}

	internal static unsafe void DestroyList(cm* p)
	{
		ClearBlocks(p);
	}

	/// <summary>
	/// Unlike the StringList overload, each block is freed by hand here: its data at offset 4
	/// first, then the block itself. The link to the next block is read before either free.
	/// </summary>
	internal static unsafe void ClearBlocks(cm* p)
	{
		cm.CVsBlock* block = (cm.CVsBlock*)*(int*)((byte*)p + 16);
		while (block != null)
		{
			cm.CVsBlock* next = (cm.CVsBlock*)*(int*)block;
			OpcFree((void*)*(int*)((byte*)block + 4));
			OpcFree((void*)block);
			block = next;
		}
		*(int*)((byte*)p + 8) = 0;
		*(int*)((byte*)p + 12) = 0;
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
		*(int*)((byte*)p + 16) = 0;
	}

	internal static unsafe void FreeMemory21(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe uint AddRef(COpcDaEnumItem* p)
	{
		return (uint)InterlockedIncrement((int*)((byte*)p - 4));
	}

	internal static unsafe uint Release(COpcDaEnumItem* p)
	{
		return ReleaseComObject((COpcComObject*)((byte*)p - 8));
	}

	internal static unsafe void FreeMemory22(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Advances the cursor at offset 4 by celt. If that passes the count at offset 8, the cursor is
	/// clamped to the count and 1 is returned instead of 0. Example: cursor 3, count 5, celt 4
	/// gives 7, so the cursor becomes 5 and the result is 1.
	/// </summary>
	internal static unsafe int Skip(COpcDaEnumItem* p, uint celt)
	{
		uint position = *(uint*)((byte*)p + 4) + celt;
		uint count = *(uint*)((byte*)p + 8);
		if (position > count)
		{
			*(uint*)((byte*)p + 4) = count;
			return 1;
		}
		*(uint*)((byte*)p + 4) = position;
		return 0;
	}

	internal static unsafe int Reset(COpcDaEnumItem* p)
	{
		*(int*)((byte*)p + 4) = 0;
		return 0;
	}

	/// <summary>
	/// ClearBuffer runs first, while the state and error arrays at offsets 12 and 16 still exist;
	/// then both arrays are freed and the capacity and pointers are zeroed so the buffer reads as
	/// empty.
	/// </summary>
	internal static unsafe void DestroyBuffer(COpcDaBuffer* p)
	{
		ClearBuffer(p);
		OpcFree((void*)*(int*)((byte*)p + 12));
		OpcFree((void*)*(int*)((byte*)p + 16));
		*(int*)p = 0;
		*(int*)((byte*)p + 12) = 0;
		*(int*)((byte*)p + 16) = 0;
	}

	internal static unsafe void* AllocateMemory1(uint nSize)
	{
		return OpcAlloc(nSize);
	}

	internal static unsafe void FreeMemory23(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory24(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// The server handle is the field at offset 16; ReadItem copies the same field into the first
	/// field of an item state.
	/// </summary>
	internal static unsafe uint GetServerHandle(COpcDaGroupItem* p)
	{
		return *(uint*)((byte*)p + 16);
	}

	internal static unsafe uint AddRef(COpcDaGroup* p)
	{
		return (uint)InterlockedIncrement((int*)((byte*)p - 4));
	}

	internal static unsafe uint Release(COpcDaGroup* p)
	{
		return ReleaseComObject((COpcComObject*)((byte*)p - 8));
	}

	/// <summary>
	/// Always runs DestroyGroupItem, and frees the storage only when bit 0 of flags is set, so with
	/// flags 0 the object is torn down but its memory kept. Returns p either way.
	/// </summary>
	internal static unsafe void* DeleteGroupItem(COpcDaGroupItem* p, uint flags)
	{
		DestroyGroupItem(p);
		if ((flags & 1u) != 0u)
		{
			OpcFree((void*)p);
		}
		return (void*)p;
	}

	/// <summary>
	/// Divides the group rate at offset 132 by the base interval; when the ratio exceeds 1 the
	/// group is due only on ticks that are multiples of it. Rate 1000 and interval 100 give ratio
	/// 10, due on ticks 0, 10, 20. A ratio of 0 or 1 makes every tick due. uInterval must not be 0.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsUpdateDue(COpcDaGroup* p, long uTick, uint uInterval)
	{
		uint ratio = *(uint*)((byte*)p + 132) / uInterval;
		if (ratio > 1u)
		{
			return uTick % ratio == 0L;
		}
		return true;
	}

	/// <summary>
	/// Masks the low 12 bits as the base type. If the 8192 bit is set, no bit other than it and the
	/// base bits may be set, so 8192 | 3 passes but 16384 | 8192 | 3 fails. The base type must then
	/// be one of the listed values; without the 8192 bit, higher bits are ignored by the switch.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsValidDataType(ushort vtType)
	{
		if ((vtType & 8192) != 0 && (vtType & 4095 | 8192) != vtType)
		{
			return false;
		}
		switch (vtType & 4095)
		{
			case 0:
			case 2:
			case 3:
			case 4:
			case 5:
			case 6:
			case 7:
			case 8:
			case 11:
			case 12:
			case 14:
			case 16:
			case 17:
			case 18:
			case 19:
			case 20:
			case 21:
				return true;
			default:
				return false;
		}
	}

	/// <summary>
	/// p is an interface pointer 48 bytes into the group, so subtracting 48 recovers the group
	/// object before forwarding, with 0 passed for the argument after the age array.
	/// </summary>
	internal static unsafe int ReadMaxAge(COpcDaGroup* p, uint dwCount, uint* phServer, uint* pdwMaxAge, tagVARIANT** ppvValues, ushort** ppwQualities, _FILETIME** ppftTimeStamps, int** ppErrors)
	{
		return ReadGroupItems((COpcDaGroup*)((byte*)p - 48), dwCount, phServer, pdwMaxAge, 0, ppvValues, ppwQualities, ppftTimeStamps, ppErrors);
	}

	/// <summary>
	/// Same 48-byte adjustment as ReadMaxAge, forwarding the value, quality and timestamp records
	/// to WriteGroupItems with 0 for the extra argument.
	/// </summary>
	internal static unsafe int WriteVQT(COpcDaGroup* p, uint dwCount, uint* phServer, tagOPCITEMVQT* pItemVQT, int** ppErrors)
	{
		return WriteGroupItems((COpcDaGroup*)((byte*)p - 48), dwCount, phServer, pItemVQT, 0, ppErrors);
	}

	/// <summary>
	/// Under the group's critical section at offset 240, reads the count at offset 268 and copies
	/// that many item pointers into a new array, so count and contents agree. Returns the count;
	/// for 0 or less, *item is set to null and nothing is allocated. The array comes from NewArray
	/// and belongs to the caller.
	/// </summary>
	internal static unsafe int GetCacheItems(COpcDaGroup* p, COpcDaCacheItem*** item)
	{
		EnterCriticalSection((_RTL_CRITICAL_SECTION*)((byte*)p + 240));
		int count = *(int*)((byte*)p + 268);
		if (count > 0)
		{
			// Guards the shift: counts up to 1073741823 give count * 4 bytes, larger ones request
			// the all-ones size instead of wrapping. For 5 items the request is 20 bytes.
			int byteCount = (uint)count <= 1073741823u ? count << 2 : -1;
			void* items = NewArray((uint)byteCount);
			*(int*)item = (int)items;
			CopyCacheItems((CacheItemArray*)((byte*)p + 264), (COpcDaCacheItem**)items);
		}
		else
		{
			*(int*)item = 0;
		}
		LeaveCriticalSection((_RTL_CRITICAL_SECTION*)((byte*)p + 240));
		return count;
	}

	internal static unsafe void DestroyTable(ab* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	internal static unsafe void DestroyTable(ac* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	internal static unsafe void DestroyTable(GroupItemMap* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	/// <summary>
	/// On a hit, copies the group item pointer at offset 8 of the entry into cValue; uBin and
	/// keyNum go to FindEntry unchanged.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool LookupGroupItem(GroupItemMap* p, COpcDaCacheItem** cKey, COpcDaGroupItem** cValue, uint* uBin, int keyNum)
	{
		GroupItemMap.COpcEntry* entry = FindEntry(p, uBin, cKey, keyNum);
		if (entry == null)
		{
			return false;
		}
		*(int*)cValue = *(int*)((byte*)entry + 8);
		return true;
	}

	/// <summary>
	/// GetOrAddEntry returns the existing entry for cKey or a new one, and the value at offset 8 is
	/// overwritten either way, so a repeated key replaces its item.
	/// </summary>
	internal static unsafe void SetGroupItem(GroupItemMap* p, COpcDaCacheItem** cKey, COpcDaGroupItem** cValue)
	{
		*(int*)((byte*)GetOrAddEntry(p, cKey) + 8) = *(int*)cValue;
	}

	/// <summary>
	/// This array type has a third field at offset 8 that is zeroed along with the count and
	/// pointer.
	/// </summary>
	internal static unsafe void ClearArray(CacheItemArray* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)((byte*)p + 8) = 0;
		*(int*)p = 0;
	}

	internal static unsafe void DestroyList(cs* p)
	{
		ClearBlocks(p);
	}

	internal static unsafe ct* ConstructArray(ct* p, uint uSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		SetSize(p, uSize);
		return p;
	}

	internal static unsafe void ClearArray(ct* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe cu* ConstructArray(cu* p, uint uSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		SetSize(p, uSize);
		return p;
	}

	internal static unsafe void ClearArray(cu* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe void ClearArray(cv* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe void ClearArray(cw* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe void ClearBlocks(cq* p)
	{
		cq.CVsBlock* block = (cq.CVsBlock*)*(int*)((byte*)p + 16);
		while (block != null)
		{
			cq.CVsBlock* next = (cq.CVsBlock*)*(int*)block;
			OpcFree((void*)*(int*)((byte*)block + 4));
			OpcFree((void*)block);
			block = next;
		}
		*(int*)((byte*)p + 8) = 0;
		*(int*)((byte*)p + 12) = 0;
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
		*(int*)((byte*)p + 16) = 0;
	}

	internal static unsafe void ClearBlocks(cr* p)
	{
		cr.CVsBlock* block = (cr.CVsBlock*)*(int*)((byte*)p + 16);
		while (block != null)
		{
			cr.CVsBlock* next = (cr.CVsBlock*)*(int*)block;
			OpcFree((void*)*(int*)((byte*)block + 4));
			OpcFree((void*)block);
			block = next;
		}
		*(int*)((byte*)p + 8) = 0;
		*(int*)((byte*)p + 12) = 0;
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
		*(int*)((byte*)p + 16) = 0;
	}

	internal static unsafe void ClearBlocks(cs* p)
	{
		cs.CVsBlock* block = (cs.CVsBlock*)*(int*)((byte*)p + 16);
		while (block != null)
		{
			cs.CVsBlock* next = (cs.CVsBlock*)*(int*)block;
			OpcFree((void*)*(int*)((byte*)block + 4));
			OpcFree((void*)block);
			block = next;
		}
		*(int*)((byte*)p + 8) = 0;
		*(int*)((byte*)p + 12) = 0;
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
		*(int*)((byte*)p + 16) = 0;
	}

	internal static unsafe void FreeMemory25(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory26(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe ab.COpcBlock* ConstructBlock(ab.COpcBlock* p, uint uBlockSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		uint byteCount = uBlockSize <= 268435455u ? uBlockSize * 16u : uint.MaxValue;
		ab.COpcEntry* entries = (ab.COpcEntry*)OpcAlloc(byteCount);
		bool constructed = false;
		ab.COpcEntry* result = null;
		try
		{
			if (entries != null)
			{
				byte* entry = (byte*)entries;
				for (int remaining = (int)uBlockSize - 1; remaining >= 0; remaining--)
				{
					*(int*)entry = 0;
					*(int*)(entry + 12) = 0;
					entry += 16;
				}
				result = entries;
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeMemory26), (void*)entries);
			}
		}
		*(int*)((byte*)p + 4) = (int)result;
		return p;
	}

	internal static unsafe void FreeMemory27(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory28(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory29(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe ac.COpcBlock* ConstructBlock(ac.COpcBlock* p, uint uBlockSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		uint byteCount = uBlockSize <= 268435455u ? uBlockSize * 16u : uint.MaxValue;
		ac.COpcEntry* entries = (ac.COpcEntry*)OpcAlloc(byteCount);
		bool constructed = false;
		ac.COpcEntry* result = null;
		try
		{
			if (entries != null)
			{
				byte* entry = (byte*)entries;
				for (int remaining = (int)uBlockSize - 1; remaining >= 0; remaining--)
				{
					*(int*)entry = 0;
					*(int*)(entry + 12) = 0;
					entry += 16;
				}
				result = entries;
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeMemory32), (void*)entries);
			}
		}
		*(int*)((byte*)p + 4) = (int)result;
		return p;
	}

	internal static unsafe void FreeMemory30(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe GroupItemMap.COpcBlock* ConstructBlock(GroupItemMap.COpcBlock* p, uint uBlockSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		uint byteCount = uBlockSize <= 268435455u ? uBlockSize * 16u : uint.MaxValue;
		GroupItemMap.COpcEntry* entries = (GroupItemMap.COpcEntry*)OpcAlloc(byteCount);
		bool constructed = false;
		GroupItemMap.COpcEntry* result = null;
		try
		{
			if (entries != null)
			{
				byte* entry = (byte*)entries;
				for (int remaining = (int)uBlockSize - 1; remaining >= 0; remaining--)
				{
					*(int*)entry = 0;
					*(int*)(entry + 12) = 0;
					entry += 16;
				}
				result = entries;
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeMemory33), (void*)entries);
			}
		}
		*(int*)((byte*)p + 4) = (int)result;
		return p;
	}

	internal static unsafe void FreeMemory31(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory32(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void FreeMemory33(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Circular buffer layout: capacity at 0, head at 4, tail at 8, state array at 12, error array
	/// at 16, full flag byte at 20. Equal head and tail mean full or empty, decided by the flag.
	/// When the tail is behind the head, the unsigned wrap of tail - head plus capacity gives the
	/// count: capacity 16, head 14, tail 2 yields 4.
	/// </summary>
	internal static unsafe uint GetBufferCount(COpcDaBuffer* p)
	{
		uint tail = *(uint*)((byte*)p + 8);
		uint head = *(uint*)((byte*)p + 4);
		if (tail > head)
		{
			return tail - head;
		}
		if (tail == head)
		{
			return *((byte*)p + 20) != 0 ? *(uint*)p : 0u;
		}
		return tail - head + *(uint*)p;
	}

	internal static unsafe tagOPCITEMSTATE* GetItemState(COpcDaBuffer* p, uint dwIndex)
	{
		uint capacity = *(uint*)p;
		uint head = *(uint*)((byte*)p + 4);
		// Maps a logical index to a physical slot past the wrap point: capacity 16, head 14, index
		// 3 gives 14 - 16 + 3 = 1 in unsigned arithmetic. Each state record is 32 bytes.
		uint slot = dwIndex < capacity - head ? head + dwIndex : head - capacity + dwIndex;
		return (tagOPCITEMSTATE*)(*(int*)((byte*)p + 12) + (int)(slot * 32u));
	}

	internal static unsafe int* GetItemError(COpcDaBuffer* p, uint dwIndex)
	{
		uint capacity = *(uint*)p;
		uint head = *(uint*)((byte*)p + 4);
		// Same slot mapping as GetItemState, applied to the 4-byte error entries at offset 16.
		uint slot = dwIndex < capacity - head ? head + dwIndex : head - capacity + dwIndex;
		return (int*)(*(int*)((byte*)p + 16) + (int)(slot * 4u));
	}

	/// <summary>
	/// Fills an item state from the cache: the field at offset 16 goes to the first field, then
	/// value, timestamp and quality go to offsets 16, 4 and 12 of cState. dwSource 1 passes
	/// uint.MaxValue as the age limit and any other source passes 0. A failing status is returned
	/// before quality is touched.
	/// </summary>
	internal static unsafe int ReadItem(COpcDaGroupItem* p, uint dwSource, uint lcid, tagOPCITEMSTATE* cState)
	{
		*(int*)cState = *(int*)((byte*)p + 16);
		uint maxAge = dwSource == 1u ? uint.MaxValue : 0u;
		ushort* quality = (ushort*)((byte*)cState + 12);
		int hr = ReadCacheItemValue(*(int*)p, lcid, *(ushort*)((byte*)p + 28), maxAge, 0u, (tagVARIANT*)((byte*)cState + 16), (_FILETIME*)((byte*)cState + 4), quality);
		if (hr < 0)
		{
			return hr;
		}
		// When the flag at offset 8 is zero and dwSource is 1, a successful read still has its
		// quality overwritten with 28.
		if (*(int*)((byte*)p + 8) == 0 && dwSource == 1u)
		{
			*quality = 28;
		}
		return hr;
	}

	internal static unsafe int ReadItem(COpcDaGroupItem* p, uint dwMaxAge, uint lcid, tagVARIANT* cValue, _FILETIME* ftTimestamp, ushort* wQuality)
	{
		return ReadCacheItemValue(*(int*)p, lcid, *(ushort*)((byte*)p + 28), dwMaxAge, 0u, cValue, ftTimestamp, wQuality);
	}

	/// <summary>
	/// Returns 0 at once when the flag at offset 8 is zero. Otherwise a sample is taken whenever
	/// bDoSample is set, whether or not the tick is due, and the buffered count is returned only on
	/// due ticks. Update rate 1000 and interval 250 give ratio 4, so ticks 0, 4 and 8 report.
	/// uInterval must not be 0.
	/// </summary>
	internal static unsafe uint SampleItem(COpcDaGroupItem* p, [MarshalAs(UnmanagedType.U1)] bool bDoSample, uint updTick, uint uInterval, uint lcid, uint uUpdateRate, float fltDeadband)
	{
		if (*(int*)((byte*)p + 8) == 0)
		{
			return 0u;
		}
		bool due = true;
		uint ratio = uUpdateRate / uInterval;
		if (ratio > 1u)
		{
			due = updTick % ratio == 0u;
		}
		if (bDoSample)
		{
			TakeSample(p, lcid, fltDeadband);
		}
		if (due)
		{
			return GetBufferCount((COpcDaBuffer*)((byte*)p + 84));
		}
		return 0u;
	}

	/// <summary>
	/// Same tick test as IsUpdateDue, except that a per-item rate at offset 36 replaces uUpdateRate
	/// unless it is uint.MaxValue, and false is returned when the flag at offset 8 is zero. Item
	/// rate 300 with interval 100 makes every third tick due.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsItemUpdateDue(COpcDaGroupItem* p, long* uTick, uint uInterval, uint uUpdateRate)
	{
		if (*(int*)((byte*)p + 8) == 0)
		{
			return false;
		}
		uint itemRate = *(uint*)((byte*)p + 36);
		uint rate = itemRate != uint.MaxValue ? itemRate : uUpdateRate;
		uint ratio = rate / uInterval;
		if (ratio > 1u)
		{
			return *uTick % ratio == 0L;
		}
		return true;
	}

	/// <summary>
	/// Same count rule as GetBufferCount, applied to the buffer embedded at offset 84 of the group
	/// item.
	/// </summary>
	internal static unsafe int GetBufferedCount(COpcDaGroupItem* p)
	{
		byte* buffer = (byte*)p + 84;
		uint tail = *(uint*)(buffer + 8);
		uint head = *(uint*)(buffer + 4);
		uint count;
		if (tail > head)
		{
			count = tail - head;
		}
		else if (tail == head)
		{
			count = *(buffer + 20) != 0 ? *(uint*)buffer : 0u;
		}
		else
		{
			count = *(uint*)buffer - head + tail;
		}
		return (int)count;
	}

	internal static unsafe void SetBufferEnabled(COpcDaGroupItem* p, int bBufferEnabled)
	{
		if (*(int*)((byte*)p + 40) != bBufferEnabled)
		{
			// Any nonzero input is stored as 1. ResizeBuffer is called with 16 when buffering is
			// turned on and with 1 when it is turned off, and only when the stored value changes.
			int enabled = bBufferEnabled != 0 ? 1 : 0;
			*(int*)((byte*)p + 40) = enabled;
			if (enabled != 0)
			{
				ResizeBuffer((COpcDaBuffer*)((byte*)p + 84), 16u);
			}
			else
			{
				ResizeBuffer((COpcDaBuffer*)((byte*)p + 84), 1u);
			}
		}
	}

	internal static unsafe void FreeMemory34(void* p)
	{
		OpcFree(p);
	}

	/// <summary>
	/// Writes 1 and returns 0; a null out pointer returns -2147024809 without writing anything.
	/// </summary>
	internal static unsafe int QueryOrganization(COpcDaServer* p, int* pNameSpaceType)
	{
		if (pNameSpaceType == null)
		{
			return -2147024809;
		}
		*pNameSpaceType = 1;
		return 0;
	}

	/// <summary>
	/// The out pointer is set to null before the failure status is returned, so the caller never
	/// finds a leftover interface in it.
	/// </summary>
	internal static unsafe int BrowseAccessPaths(COpcDaServer* p, char* szItemID, IEnumString** ppIEnumString)
	{
		if (ppIEnumString == null)
		{
			return -2147024809;
		}
		*ppIEnumString = null;
		return -2147467263;
	}

	internal static unsafe void DestroyTable(af* p)
	{
		ClearTable(p);
		DeleteArray((void*)*(int*)p);
	}

	internal static unsafe cy* ConstructArray(cy* p, uint uSize)
	{
		*(int*)p = 0;
		*(int*)((byte*)p + 4) = 0;
		SetSize(p, uSize);
		return p;
	}

	internal static unsafe void ClearArray(cy* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe void FreeMemory35(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void DestroyEntry(af.COpcEntry* p)
	{
		DestroyString((COpcString*)((byte*)p + 4));
	}

	internal static unsafe void FreeMemory36(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe uint GetLocaleID(COpcCommon* p)
	{
		return *(uint*)((byte*)p + 4);
	}

	internal static unsafe void FreeMemory37(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void* AllocateMemory2(uint nSize)
	{
		return OpcAlloc(nSize);
	}

	internal static unsafe void FreeMemory38(void* p)
	{
		OpcFree(p);
	}

	internal static unsafe void* AllocateMemory3(uint nSize)
	{
		return OpcAlloc(nSize);
	}

	/// <summary>
	/// Returns every field to its start value: the string at offset 16 is cleared, counts and
	/// pointers become 0, and the field at offset 24 becomes 1. Nothing is freed here; Clear frees
	/// the arrays first and then calls this.
	/// </summary>
	internal static unsafe void Reset(COpcDaTransaction* p)
	{
		ClearString((COpcString*)((byte*)p + 16));
		*(int*)((byte*)p + 20) = 0;
		*(int*)((byte*)p + 24) = 1;
		*(int*)((byte*)p + 28) = 0;
		*(int*)((byte*)p + 32) = 0;
		*(int*)((byte*)p + 36) = 0;
		*(int*)((byte*)p + 40) = 0;
		*(int*)((byte*)p + 44) = 0;
		*(int*)((byte*)p + 48) = 0;
		*(int*)((byte*)p + 52) = 0;
		*(int*)((byte*)p + 68) = 0;
		*(int*)((byte*)p + 56) = 0;
		*(int*)((byte*)p + 60) = 0;
		*(int*)((byte*)p + 64) = 0;
	}

	/// <summary>
	/// Clears the variants in two arrays before freeing them, using the count at offset 36 for
	/// both: 16-byte records at offset 56 and 40-byte records at offset 52, each with a variant at
	/// its start. All eight pointer fields are then freed and Reset zeroes them, so the transaction
	/// no longer points at freed memory.
	/// </summary>
	internal static unsafe void Clear(COpcDaTransaction* p)
	{
		if (*(int*)((byte*)p + 56) != 0)
		{
			for (uint i = 0u; i < *(uint*)((byte*)p + 36); i++)
			{
				OpcVariantClear((tagVARIANT*)(*(int*)((byte*)p + 56) + (int)i * 16));
			}
		}
		if (*(int*)((byte*)p + 52) != 0)
		{
			for (uint i = 0u; i < *(uint*)((byte*)p + 36); i++)
			{
				OpcVariantClear((tagVARIANT*)(*(int*)((byte*)p + 52) + (int)i * 40));
			}
		}
		OpcFree((void*)*(int*)((byte*)p + 40));
		OpcFree((void*)*(int*)((byte*)p + 44));
		OpcFree((void*)*(int*)((byte*)p + 48));
		OpcFree((void*)*(int*)((byte*)p + 52));
		OpcFree((void*)*(int*)((byte*)p + 68));
		OpcFree((void*)*(int*)((byte*)p + 56));
		OpcFree((void*)*(int*)((byte*)p + 60));
		OpcFree((void*)*(int*)((byte*)p + 64));
		Reset(p);
	}

	internal static unsafe void SetType(COpcDaTransaction* p, uint dwType)
	{
		*(int*)((byte*)p + 8) = (int)dwType;
	}

	internal static unsafe void ClearArray(aa* p)
	{
		uint data = *(uint*)p;
		if (data != 0u)
		{
			DeleteArray((void*)data);
		}
		*(int*)((byte*)p + 4) = 0;
		*(int*)p = 0;
	}

	internal static unsafe uint UpdateThreadProc(void* lpParameter)
	{
		// Thread entry point. Returns 0 as the thread exit code once RunUpdateThread returns.
		RunUpdateThread((COpcDaUpdateThread*)lpParameter);
		return 0u;
	}

	internal static unsafe void DestroyList(cr* p)
	{
		ClearBlocks(p);
	}

	/// <summary>
	/// Thread entry for the write loop; the parameter must point at a write-thread object that
	/// stays alive until RunWriteThread returns.
	/// </summary>
	internal static unsafe uint WriteThreadProc(void* lpParameter)
	{
		RunWriteThread((COpcDaWriteThread*)lpParameter);
		return 0u;
	}

	/// <summary>
	/// The critical section is at offset 0 of the write-thread object.
	/// </summary>
	internal static unsafe void DestroyLock(COpcDaWriteThread* p)
	{
		DeleteCriticalSection((_RTL_CRITICAL_SECTION*)p);
	}

	/// <summary>
	/// True when the dllmain reason is uint.MaxValue, or when the vcclrit reason is anything but
	/// uint.MaxValue; otherwise true only if the dllmain reason is neither 0 nor 1. So with the
	/// vcclrit reason at uint.MaxValue, 0 and 1 are the only reasons that give false.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeStateSafe()
	{
		if (__native_dllmain_reason == uint.MaxValue)
		{
			return true;
		}
		if (__native_vcclrit_reason != uint.MaxValue)
		{
			return true;
		}
		return __native_dllmain_reason != 1u && __native_dllmain_reason != 0u;
	}

	/// <summary>
	/// Returns 0 after a GC.KeepAlive call on a boxed constant; the cookie is not read.
	/// </summary>
	internal static unsafe int KeepAliveCallback(void* cookie)
	{
		GC.KeepAlive(int.MaxValue);
		return 0;
	}

	/// <summary>
	/// &amp;&amp; binds tighter than ||, so the startup-state check applies only to the second
	/// alternative. UninitializeCallback puts the state back to uninitialized, which lets that
	/// alternative hold again.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool ShouldInitializeNative()
	{
		return aqi() && !we || aqj() && !wg && __native_startup_state == __enative_startup_state.__uninitialized;
	}

	/// <summary>
	/// The Reset methods from here on each return one start-up field to 0, false or NotStarted, one
	/// field per method.
	/// </summary>
	internal static void ResetInitialized()
	{
		initialized = 0;
	}

	internal static void ResetUninitialized()
	{
		uninitialized = 0;
	}

	internal static void ResetDefaultDomainFlag()
	{
		defaultDomainFlag = false;
	}

	internal static void ResetThirdStageState()
	{
		thirdStageState = CrtImplementationDetails.Progress.State.NotStarted;
	}

	internal static void ResetSecondStageState()
	{
		secondStageState = CrtImplementationDetails.Progress.State.NotStarted;
	}

	internal static void ResetFourthStageState()
	{
		fourthStageState = CrtImplementationDetails.Progress.State.NotStarted;
	}

	internal static void ResetFirstStageState()
	{
		firstStageState = CrtImplementationDetails.Progress.State.NotStarted;
	}

	/// <summary>
	/// The handle's message is replaced before each stage; Initialize's catch blocks pass whatever
	/// text the handle then holds to ThrowModuleLoadException, so the last stage to set it names
	/// the failure.
	/// </summary>
	internal static unsafe void InitializeDefaultDomain(CrtImplementationDetails.LanguageSupport* p)
	{
		SetHandleTarget((StringHandle*)p, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		InitializeDefaultDomainCore();
	}

	/// <summary>
	/// Registers DomainUnload as the handler for module unload; the message is set first so a
	/// failure during registration reports this text.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe void RegisterUnloadEvents(CrtImplementationDetails.LanguageSupport* p)
	{
		SetHandleTarget((StringHandle*)p, "The C++ module failed to load during registration for the unload events.\n");
		RegisterModuleUninitializer(new EventHandler(DomainUnload));
	}

	internal static void AppExitCallback()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs the exit callbacks, then, only if cexitPending is set, runs _cexit, puts the native
	/// startup state back to uninitialized and clears the flag, so a second call skips _cexit.
	/// Returns 0 in every case.
	/// </summary>
	internal static unsafe int UninitializeCallback(void* cookie)
	{
		_exit_callback();
		we = false;
		if (cexitPending)
		{
			_cexit();
			__native_startup_state = __enative_startup_state.__uninitialized;
			cexitPending = false;
		}
		wg = false;
		return 0;
	}

	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[PrePrepareMethod]
	internal static void DomainUnload(object source, EventArgs arguments)
	{
		// Only the first caller after initialization gets past Exchange, since it returns the old
		// value 0 just once; later calls, and calls before initialized is set, do nothing.
		if (initialized != 0 && Interlocked.Exchange(ref uninitialized, 1) == 0)
		{
			// The reference is dropped before the exit callbacks run, but OnLastReferenceReleased
			// runs only after them, and only for the last reference.
			bool lastReference = Interlocked.Decrement(ref moduleReferenceCount) == 0;
			_app_exit_callback();
			if (lastReference)
			{
				OnLastReferenceReleased();
			}
		}
	}

	/// <summary>
	/// Gives back the module reference taken in Initialize and runs the app exit callbacks. An
	/// exception from these steps is combined with innerException through ThrowNestedException, so
	/// the first failure is kept; the parameterless catch handles any throw the typed catch does
	/// not.
	/// </summary>
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[DebuggerStepThrough]
	internal static unsafe void Cleanup(CrtImplementationDetails.LanguageSupport* p, Exception innerException)
	{
		try
		{
			bool lastReference = Interlocked.Decrement(ref moduleReferenceCount) == 0;
			AppExitCallback();
			if (lastReference)
			{
				OnLastReferenceReleased();
			}
		}
		catch (Exception exception)
		{
			ThrowNestedException(innerException, exception);
		}
		catch
		{
			ThrowNestedException(innerException, null);
		}
	}

	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static unsafe void Initialize(CrtImplementationDetails.LanguageSupport* p)
	{
		bool referenceTaken = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			SetHandleTarget((StringHandle*)p, "The C++ module failed to load.\n");
			RuntimeHelpers.PrepareConstrainedRegions();
			// The empty try with its work in the finally block ties the reference count increment
			// to the flag. Inside this constrained region a thread abort cannot land between the
			// two. The catch blocks below then call Cleanup, which decrements moduleReferenceCount,
			// only when the increment really happened.
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref moduleReferenceCount);
				referenceTaken = true;
			}
			InitializeCore(p);
		}
		catch (Exception exception)
		{
			if (referenceTaken)
			{
				Cleanup(p, exception);
			}
			// The text reported is whatever the handle holds at the moment of failure, which later
			// stages may have replaced.
			ThrowModuleLoadException(GetHandleTarget((StringHandle*)p), exception);
		}
		catch
		{
			if (referenceTaken)
			{
				Cleanup(p, null);
			}
			ThrowModuleLoadException(GetHandleTarget((StringHandle*)p), (Exception)null);
		}
	}

	/// <summary>
	/// The language-support object starts with a string handle, so it is built and torn down
	/// through the handle helpers below.
	/// </summary>
	internal static unsafe CrtImplementationDetails.LanguageSupport* ConstructLanguageSupport(CrtImplementationDetails.LanguageSupport* p)
	{
		ConstructHandle((StringHandle*)p);
		return p;
	}

	internal static unsafe void DestroyLanguageSupport(CrtImplementationDetails.LanguageSupport* p)
	{
		DestroyHandle((StringHandle*)p);
	}

	/// <summary>
	/// Allocates a normal GCHandle with no target and stores it in the first field as a 4-byte int,
	/// like every pointer field here.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe StringHandle* ConstructHandle(StringHandle* p)
	{
		IntPtr handle = (IntPtr)GCHandle.Alloc(null);
		*(int*)p = (int)handle;
		return p;
	}

	/// <summary>
	/// Frees the handle and zeroes the field; call it once for each ConstructHandle, since a second
	/// call would rebuild a handle from 0.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe void DestroyHandle(StringHandle* p)
	{
		GCHandle handle = (GCHandle)new IntPtr(*(int*)p);
		handle.Free();
		*(int*)p = 0;
	}

	/// <summary>
	/// Rebuilds the GCHandle from the stored int and replaces its target; the handle itself stays
	/// the same, so setting a new message allocates no handle.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe StringHandle* SetHandleTarget(StringHandle* p, string t)
	{
		GCHandle handle = (GCHandle)new IntPtr(*(int*)p);
		handle.Target = t;
		return p;
	}

	/// <summary>
	/// The cast to string throws if the target is any other type; SetHandleTarget stores only
	/// strings.
	/// </summary>
	internal static unsafe string GetHandleTarget(StringHandle* p)
	{
		GCHandle handle = (GCHandle)new IntPtr(*(int*)p);
		return (string)handle.Target;
	}

	/// <summary>
	/// Adds DomainExitCallback to the app-domain exit list through _atexit_m_appdomain.
	/// </summary>
	internal static unsafe void RegisterAtExit()
	{
		_atexit_m_appdomain((delegate*<void>)(&DomainExitCallback));
	}

	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsDomainReady()
	{
		if (!IsDomainInitialized())
		{
			// InitializeDomain runs only when IsDomainInitialized reports false.
			// IsDomainInitialized is then asked again for the result.
			InitializeDomain();
		}
		return IsDomainInitialized();
	}

	/// <summary>
	/// Allocates the managed exit list once the domain is ready: 128 bytes recorded as room for 32
	/// entries of 4 bytes, with begin and end at the same address to mark it empty. Returns 1 on
	/// success and 0 when the domain is not ready.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe int _initatexit_m()
	{
		int result = 0;
		if (IsDomainReady())
		{
			IntPtr memory = Marshal.AllocHGlobal(128);
			__onexitbegin_m = (delegate*<void>*)memory.ToPointer();
			__onexitend_m = __onexitbegin_m;
			__exit_list_size_m = 32u;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Same allocation for the app-domain list, but 1 is returned even when the domain is not ready
	/// and nothing was allocated.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe int _initatexit_app_domain()
	{
		if (IsDomainReady())
		{
			IntPtr memory = Marshal.AllocHGlobal(128);
			__onexitbegin_app_domain = (delegate*<void>*)memory.ToPointer();
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32u;
		}
		return 1;
	}

	/// <summary>
	/// Rebuilds a GCHandle from the stored value and returns it boxed; a zero value returns null,
	/// so callers must check before unboxing.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe ValueType GetHandle(CrtImplementationDetails.ObjectHandle* p)
	{
		uint value = *(uint*)p;
		if (value != 0u)
		{
			return GCHandle.FromIntPtr(new IntPtr(value));
		}
		return null;
	}

	/// <summary>
	/// Resolves through the module that defines CrtImplementationDetails.ThisModule, which
	/// ResolveMethod uses to look up tokens.
	/// </summary>
	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(CrtImplementationDetails.ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// Treats the pointer value as a metadata token, resolves it against this module and returns
	/// the entry point of the method it names. The token must refer to a method defined in this
	/// module.
	/// </summary>
	[DebuggerStepThrough]
	internal static unsafe delegate*<void*> ResolveMethod(delegate*<void*> methodToken)
	{
		ModuleHandle module = GetThisModuleHandle();
		RuntimeMethodHandle method = module.ResolveMethodHandle((int)(void*)methodToken);
		IntPtr pointer = method.GetFunctionPointer();
		return (delegate*<void*>)pointer.ToPointer();
	}
}
