''' <summary>
''' Holds the settings of one device (its ID, display name, port, numeric ID, status, driver file,
''' driver ID and units) as plain read/write properties, with defaults set by the constructor.
''' </summary>
Public Class clsCtrlConfig

  Private mDevID As String
  Private mName As String
  Private mCommPort As String
  Private mID As Integer
  Private mStatus As String
  Private mDriverFile As String
  Private mDriverID As String
  Private mUnits As String

  Public Property DevID() As String
    Get
      DevID = mDevID
    End Get
    Set(ByVal Value As String)
      mDevID = Value
    End Set
  End Property

  Public Property Name() As String
    Get
      Name = mName
    End Get
    Set(ByVal Value As String)
      mName = Value
    End Set
  End Property

  Public Property Port() As String
    Get
      Port = mCommPort
    End Get
    Set(ByVal Value As String)
      mCommPort = Value
    End Set
  End Property

  Public Property ID() As Integer
    Get
      ID = mID
    End Get
    Set(ByVal Value As Integer)
      mID = Value
    End Set
  End Property

  Public Property Status() As String
    Get
      Status = mStatus
    End Get
    Set(ByVal Value As String)
      mStatus = Value
    End Set
  End Property

  Public Property DriverFile() As String
    Get
      DriverFile = mDriverFile
    End Get
    Set(ByVal Value As String)
      mDriverFile = Value
    End Set
  End Property

  Public Property DriverID() As String
    Get
      DriverID = mDriverID
    End Get
    Set(ByVal Value As String)
      mDriverID = Value
    End Set
  End Property

  Public Property Units() As String
    Get
      Units = mUnits
    End Get
    Set(ByVal Value As String)
      mUnits = Value
    End Set
  End Property

  Public Sub New(ByVal DevID As String)

    mDevID = DevID
    ' The display name starts as a copy of the device ID, so the device shows under its ID until
    ' Name is set.
    mName = DevID
    ' The numeric ID starts at -1, not 0, until the ID setter is called.
    mID = -1
    mCommPort = ""
    ' A new device starts with status "InActive" and with empty port, driver file and units
    ' strings.
    mStatus = "InActive"
    mDriverFile = ""
    mUnits = ""

  End Sub
End Class
