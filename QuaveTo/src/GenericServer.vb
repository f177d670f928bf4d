Imports System
Imports System.Runtime.InteropServices
''' <summary>
''' These are callbacks into the host. AppItemHandle is the plug-in's own key for an item, and
''' DeleteItem and SetItemValue take the same key.
''' </summary>
Public Delegate Function AddItem(ByVal AppItemHandle As Integer, ByVal ItemId As String, ByVal AccessRights As Integer, ByVal InitValue As Object, ByVal quality As Short, ByVal timestamp As DateTime, ByVal scanRate As Integer) As Integer

Public Delegate Function DeleteItem(ByVal AppItemHandle As Integer) As Integer

''' <summary>
''' Every result except the Integer return comes back through the Out parameters, so interop callers
''' need not initialise them.
''' </summary>
Public Delegate Function GetItemInfo(ByVal itemID As String, <Out()> ByRef GroupLinkCounter As Integer, <Out()> ByRef GroupActiveLinkCounter As Integer, <Out()> ByRef AppHandle As Integer, <Out()> ByRef ScanRate As Integer, <Out()> ByRef SamplingRate As Integer, <Out()> ByRef DataType As Type) As Integer

''' <summary>
''' The handles come back as a raw pointer with their count in numHandles, not as a managed array.
''' </summary>
Public Delegate Function GetRefreshNeed(ByVal mode As Integer, ByVal maxAge As Integer, <Out()> ByRef numHandles As Integer, <Out()> ByRef AppItemHandles As IntPtr) As Integer

Public Delegate Function GetServerInfo(<Out()> ByRef state As Integer, <Out()> ByRef instanceCount As Integer, <Out()> ByRef groupCount As IntPtr) As Integer

Public Delegate Function SetItemValue(ByVal AppItemHandle As Integer, ByVal newValue As Object, ByVal quality As Short, ByVal timestamp As DateTime) As Integer

Public Delegate Sub SetServerState(ByVal state As Integer)

Public Delegate Sub ShutDownRequest(ByVal reason As String)

''' <summary>
''' The plug-in's side of the host: keeps the callbacks the host hands to DefineCallbacks and
''' passes the adapter's items and values on to them.
''' </summary>
Public Class GenericServer
    Private Shared mAddItem As QuaveTo.AddItem
    Private Shared mDeleteItem As QuaveTo.DeleteItem
    Private Shared mShutDownRequest As QuaveTo.ShutDownRequest
    Private Shared mSetItemValue As QuaveTo.SetItemValue
    Private Shared mGetRefreshNeed As QuaveTo.GetRefreshNeed
    Private Shared mSetServerState As QuaveTo.SetServerState
    Private Shared mGetServerInfo As QuaveTo.GetServerInfo
    Private Shared mGetItemInfo As QuaveTo.GetItemInfo

    Public Sub DefineCallbacks(ByVal AddItem As QuaveTo.AddItem, ByVal DeleteItem As QuaveTo.DeleteItem, ByVal ShutDownRequest As QuaveTo.ShutDownRequest, ByVal SetItemValue As QuaveTo.SetItemValue, ByVal GetRefreshNeed As QuaveTo.GetRefreshNeed, ByVal SetServerState As QuaveTo.SetServerState, ByVal GetServerInfo As QuaveTo.GetServerInfo, ByVal GetItemInfo As QuaveTo.GetItemInfo)
        mAddItem = AddItem
        mDeleteItem = DeleteItem
        mShutDownRequest = ShutDownRequest
        mSetItemValue = SetItemValue
        mGetRefreshNeed = GetRefreshNeed
        mSetServerState = SetServerState
        mGetServerInfo = GetServerInfo
        mGetItemInfo = GetItemInfo
    End Sub

    Public Shared Function AddItem(ByVal AppItemHandle As Integer, ByVal ItemId As String, ByVal AccessRights As Integer, ByVal InitValue As Object, ByVal quality As Short, ByVal timestamp As DateTime, ByVal scanRate As Integer) As Integer
        Return mAddItem(AppItemHandle, ItemId, AccessRights, InitValue, quality, timestamp, scanRate)
    End Function

    Public Shared Function SetItemValue(ByVal AppItemHandle As Integer, ByVal newValue As Object, ByVal quality As Short, ByVal timestamp As DateTime) As Integer
        Return mSetItemValue(AppItemHandle, newValue, quality, timestamp)
    End Function

    ''' <summary>
    ''' The adapter's refresh thread already pushes every item about once a second.
    ''' </summary>
    Public Function RefreshItems(ByVal ItemHandles() As Integer) As Integer
        Return S_OK
    End Function

    ''' <summary>
    ''' Items are named "loop.PV", "loop.SP" and "loop.Units", so the full ID is the branch, a dot
    ''' and the item name, or the name alone at the root.
    ''' </summary>
    Public Function BrowseGetFullItemID(ByVal itemDataID As String, ByVal currentBranch As String, ByRef fullItemID As String) As Integer
        If currentBranch = "" Then
            fullItemID = itemDataID
        Else
            fullItemID = currentBranch & "." & itemDataID
        End If
        Return S_OK
    End Function
End Class

''' <summary>The items the adapter hands to the server.</summary>
Public Class ConfigData
    Public Items() As ConfigItem

    Public Sub New(ByVal count As Integer)
        ReDim Items(count - 1)
    End Sub

    Public Function NewItem(ByVal name As String, ByVal handle As Integer, ByVal access As OPCAccess, ByVal value As Object, ByVal quality As OPCQuality) As ConfigItem
        Dim item As New ConfigItem
        item.name = name
        item.handle = handle
        item.Value = value
        item.Quality = quality
        item.Timestamp = DateTime.Now
        Return item
    End Function
End Class

Public Class ConfigItem
    Public name As String
    Public handle As Integer
    Public Value As Object
    Public Quality As OPCQuality
    Public Timestamp As DateTime
    Public itemDefs As New ItemDefs
End Class

Public Class ItemDefs
    Public properties() As PropertyDef
End Class

Public Class PropertyDef
    Public id As Integer
    Public name As String
    Public descr As String
    Public val As Object

    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal descr As String, ByVal val As Object)
        Me.id = id
        Me.name = name
        Me.descr = descr
        Me.val = val
    End Sub
End Class

''' <summary>A value the host writes to an item, by the item's handle.</summary>
Public Class DeviceItemValue
    Public Handle As Integer
    Public Value As Object
End Class

Public Module OPCResults
    Public Const S_OK As Integer = 0
    Public Const S_FALSE As Integer = 1
    Public Const OPC_E_INVALIDPID As Integer = &HC0040203
End Module

Public Enum OPCPROPERTIES
    ''' <summary>The item's engineering units.</summary>
    OPC_PROP_EU = 100
End Enum

''' <summary>clsSerialDevice.Status while the device answers.</summary>
Public Enum StatusEnum
    Good = 0
End Enum

''' <summary>Server registration definitions.</summary>
Public Structure SrvRegDef
    ''' <summary>
    ''' This is a value type, so assigning it copies all seven strings.
    ''' </summary>
    Public ClsidServer As String
    Public ClsidApp As String
    Public PrgidServer As String
    Public PrgidCurrServer As String
    Public NameServer As String
    Public NameCurrServer As String
    Public CompanyName As String
End Structure

''' <summary>The browse mode.</summary>
Public Enum BROWSEMODE
    ''' <summary>
    ''' The values are explicit and not consecutive, so they cannot be worked out by counting
    ''' members.
    ''' </summary>
    REAL = 0
    VIRTUAL = 2
End Enum

''' <summary>The OPC access rights.</summary>
Public Enum OPCAccess As Short
    ''' <summary>The item is readable.</summary>
    READABLE = 1
    ''' <summary>The item is writeable.</summary>
    WRITEABLE = 2
    ''' <summary>The item is readable and writeable.</summary>
    READWRITEABLE = 3
End Enum

''' <summary>The OPC browse types.</summary>
Public Enum OPCBROWSETYPE
    ''' <summary>The object can potentially contain other items.</summary>
    OPC_BRANCH = 1
    ''' <summary>The object is an item.</summary>
    OPC_LEAF
    ''' <summary>The object is not to be considered as either a branch or an item.</summary>
    OPC_FLAT
End Enum


''' <summary>The OPC browse direction.</summary>
Public Enum OPCBROWSEDIRECTION
    ''' <summary>Pass the name of an item to browse up one level.</summary>
    OPC_BROWSE_UP = 1
    ''' <summary>Pass the name of a branch to browse down one level.</summary>
    OPC_BROWSE_DOWN
    ''' <summary>Pass the fully qualified name of an item and this method is used to browse
    ''' the server name space. Calling this method with the OPC_BROWSE_TO flag
    ''' enables the name space to be browsed directly to an item.</summary>
    OPC_BROWSE_TO
End Enum

''' <summary>The OPC quality.</summary>
Public Enum OPCQuality As Short
    ''' <summary>Bad quality, nonspecific.</summary>
    BAD = &H0
    ''' <summary>Uncertain, nonspecific.</summary>
    UNCERTAIN = &H40
    ''' <summary>Good quality, nonspecific.</summary>
    GOOD = &HC0
    ''' <summary>Configuration Error.</summary>
    CONFIG_ERROR = &H4
    ''' <summary>Not Connected.</summary>
    NOT_CONNECTED = &H8
    ''' <summary>Device Failure.</summary>
    DEVICE_FAILURE = &HC
    ''' <summary>Sensor Failure.</summary>
    SENSOR_FAILURE = &H10
    ''' <summary>Last Known Value.</summary>
    LAST_KNOWN = &H14
    ''' <summary>Communication Failure.</summary>
    COMM_FAILURE = &H18
    ''' <summary>Out of Service.</summary>
    OUT_OF_SERVICE = &H1C
    ''' <summary>Last usable value.</summary>
    LAST_USABLE = &H44
    ''' <summary>Sensor calibration.</summary>
    SENSOR_CAL = &H50
    ''' <summary>Exceeded an engineering unit limit, invalid value.</summary>
    EGU_EXCEEDED = &H54
    ''' <summary>Quality not specific.</summary>
    SUB_NORMAL = &H58
    ''' <summary>Local override.</summary>
    LOCAL_OVERRIDE = &HD8
End Enum

''' <summary>The OPC Specification version 3 browse types.</summary>
Public Enum OPCV3BrowseType
    ''' <summary>Browse all.</summary>
    OPC_BROWSE_FILTER_ALL = 1
    ''' <summary>Browse all branches. Browsing all branches actually browses all
    ''' non-item entries in the designated hierarchy.</summary>
    OPC_BROWSE_FILTER_BRANCHES = 2
    ''' <summary>Browse all items. Browsing all items actually browses all item
    ''' entries in the designated hierarchy.</summary>
    OPC_BROWSE_FILTER_ITEMS = 3
End Enum

''' <summary>The OPC Specification version 3 node types.</summary>
Public Enum OPCV3NodeType
    ''' <summary>The branch has children.</summary>
    OPC_BROWSE_HASCHILDREN = 1
    ''' <summary>The node is an item.</summary>
    OPC_BROWSE_ISITEM
End Enum


''' <summary>The server state.</summary>
Public Enum OpcServerState
    ''' <summary>The server is running properly.</summary>
    OPC_STATUS_RUNNING = 1
    ''' <summary>The server is in a failed state.</summary>
    OPC_STATUS_FAILED
    ''' <summary>The server is running but none of the vendors' device(s) are configured.</summary>
    OPC_STATUS_NOCONFIG
    ''' <summary>The server has been suspended.</summary>
    OPC_STATUS_SUSPENDED
    ''' <summary>The server is running in test mode.</summary>
    OPC_STATUS_TEST
    ''' <summary>The server cannot communicate with its vendors' device(s).</summary>
    OPC_STATUS_COMM_FAULT
End Enum

' Event Related Items
<Flags()> Public Enum EventType
    ''' <summary>
    ''' Each value is a single bit, so they combine. All is 1 Or 2 Or 4 = 7.
    ''' </summary>
    SimpleEvent = 1
    TrackingEvent = 2
    ConditionEvent = 4
    All = SimpleEvent Or TrackingEvent Or ConditionEvent
End Enum

''' <summary>
''' Each level is the start of a band: Low covers 1 to 200 and MediumLow 201 to 400, up to High at
''' 801 to 1000. Minimum and Low share 1, so converting 1 back to a name may give either.
''' </summary>
Public Enum OpcSeverityLevel
    Minimum = 1
    Low = 1
    MediumLow = 201
    Medium = 401
    MediumHigh = 601
    High = 801
    Maximum = 1000
End Enum

Public Enum EventBrowseType
    Area = 1
    Source = 2
End Enum

<Flags()> _
Public Enum EventFilter
    ''' <summary>
    ''' These are single-bit flags. Filtering by category and severity together is 2 Or 4 = 6.
    ''' </summary>
    ByEvent = 1
    ByCategory = 2
    BySeverity = 4
    ByArea = 8
    BySource = 16
End Enum

''' <summary>
''' EventChangeMask
''' </summary>
<Flags()> _
Public Enum EventChangeMask
    ''' <summary>
    ''' There are eight single bits, so every combination fits in one byte. A change to active and
    ''' acked state together is 3.
    ''' </summary>
    ActiveState = 1
    AckState = 2
    EnableState = 4
    Quality = 8
    Severity = 16
    SubCondition = 32
    Message = 64
    Attribute = 128
End Enum

<Flags()> _
Public Enum ConditionState
    ''' <summary>
    ''' A condition that is enabled and active but not yet acknowledged is 1 Or 2 = 3. Adding Acked
    ''' gives 7.
    ''' </summary>
    Enabled = 1
    Active = 2
    Acked = 4
End Enum

''' <summary>
''' There are no explicit values, so ManyChanges is 0 and is the default for an unset field.
''' Reordering the members changes their numbers.
''' </summary>
Public Enum ClientUpdateHandlingMode
    ManyChanges
    ManyItems
End Enum

''' <summary>When items are validated.</summary>
Public Enum ValidateMode
    ''' <summary>
    ''' UnknownItems is 0, so it is the value of any ValidateMode field left unset.
    ''' </summary>
    UnknownItems = 0
    Never = 1
    Always = 2
End Enum

''' <summary>The reason for an item validation.</summary>
Public Enum ValidateReason
    ''' <summary>
    ''' The values are fixed explicitly, so inserting a member does not shift the ones after it.
    ''' </summary>
    ValidateItems = 0
    AddItems = 1
    Read = 2
    Write = 3
    QueryAvailableProperties = 4
    GetItemProperties = 5
    GetPropertiesV3 = 6
End Enum

''' <summary>How the write cache is updated.</summary>
Public Enum WriteCacheUpdateHandlingMode
    ''' <summary>
    ''' GenericServer is 0, so it is the default of an unset field.
    ''' </summary>
    GenericServer = 0
    Custom = 1
End Enum
