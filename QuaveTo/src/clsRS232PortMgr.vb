Imports System.IO.Ports
Imports System.Threading
''' <summary>
''' Keeps one SerialPort per port number with a client count and a Mutex, so several devices can
''' share one port and take turns.
''' </summary>
Public Class clsRS232PortMgr
  'Manages a list of serial port objects
  'Called by serial device class to obtain the com port reference object


  Private Class mPort

    Private moRS232 As IO.Ports.SerialPort
    Friend mMutex As Mutex
    Private mClientCount As Integer = 0

    Public Sub New()

      'initialize a thread synchronization object
      mMutex = New Mutex

    End Sub
    Public Function WaitMutex() As Boolean
      ' Waits at most 10 seconds and returns False on timeout; the caller must not use the port
      ' then.
      Return mMutex.WaitOne(10000, False)
    End Function

    Public Sub ReleaseMutex()
      ' A Mutex can only be released by the thread that owns it; the exception raised otherwise is
      ' swallowed here.
      Try
        mMutex.ReleaseMutex()
      Catch ex As Exception
      End Try
    End Sub

    Public Property objRS232() As IO.Ports.SerialPort
      Get
        objRS232 = moRS232
      End Get
      Set(ByVal Value As IO.Ports.SerialPort)
        moRS232 = Value
      End Set
    End Property

    Public Property ClientCount() As Integer
      Get
        ClientCount = mClientCount
      End Get
      Set(ByVal Value As Integer)
        mClientCount = Value
      End Set
    End Property

  End Class

  Private colPorts As New Collection

  ''' <summary>
  ''' Ports are keyed by the PortNum string, so "3" and "03" become separate entries for COM3. The
  ''' port is opened once as a test and then closed, so the returned port is closed. Settings are
  ''' fixed at 9600 baud, 8 data bits, no parity, 1 stop bit.
  ''' </summary>
  Public Function GetCommPortRef(ByVal PortNum As String) As IO.Ports.SerialPort
    'adds a client of an existing serial device object
    'if the port is already open, does not change the port attributes, i.e. baud rate

    'look for an existing port object
    Dim myPort As mPort = GetPortItem(PortNum)

    If myPort Is Nothing Then

      'create a real serial port object and initialize
      Dim objRS232 As IO.Ports.SerialPort = New IO.Ports.SerialPort
      Try
        objRS232.PortName = "COM" & CInt(PortNum)
        objRS232.BaudRate = 9600
        objRS232.DataBits = 8
        objRS232.StopBits = IO.Ports.StopBits.One
        objRS232.Parity = IO.Ports.Parity.None

        objRS232.ReadBufferSize = 256
        objRS232.WriteBufferSize = 256

        ' Open throws when the port is missing or held by another process, and the method returns
        ' Nothing.
        objRS232.Open()
        If Not objRS232.IsOpen Then
          Return Nothing
        End If

        objRS232.Close()

      Catch ex As Exception
        Return Nothing
      End Try

      'create the port item
      myPort = New mPort
      myPort.objRS232 = objRS232
      myPort.ClientCount = 0

      'add the port to the collection
      colPorts.Add(myPort, PortNum, Nothing, Nothing)

    End If

    'increment client count
    myPort.ClientCount += 1

    'return reference to underlaying com port object
    Return myPort.objRS232

  End Function

  ''' <summary>
  ''' The last release closes the port and drops its entry and Mutex; the next GetCommPortRef builds
  ''' a new one.
  ''' </summary>
  Public Sub ReleaseCommPortRef(ByVal PortNum As String)
    'remove an existing serial device object client

    'get a reference to the port item
    Dim myPort As mPort = GetPortItem(PortNum)

    'check for no port
    If myPort Is Nothing Then Exit Sub 'should never happen

    'decrement the client count
    myPort.ClientCount -= 1

    'if no more clients, remove the port
    If myPort.ClientCount <= 0 Then
      myPort.objRS232.Close()
      myPort.objRS232 = Nothing
      myPort.mMutex.Close()
      colPorts.Remove(PortNum)
    End If

  End Sub

  Public Function WaitForCommMutex(ByVal PortNum As String) As Boolean
    'called by clients to synchronize access to the com port

    'get a reference to the port item
    Dim myPort As mPort = GetPortItem(PortNum)

    'check for no port
    If myPort Is Nothing Then Return False

    'wait for the mutex
    Return myPort.WaitMutex()

  End Function

  Public Sub ReleaseCommMutex(ByVal PortNum As String)
    'release the comm mutex

    'get a reference to the port item
    Dim myPort As mPort = GetPortItem(PortNum)

    'check for no port
    If myPort Is Nothing Then Exit Sub

    'release the mutex
    myPort.ReleaseMutex()

  End Sub

  ''' <summary>
  ''' Takes and releases a reference, so a port that no one holds is briefly opened and removed
  ''' again.
  ''' </summary>
  Public Function PortExists(ByVal PortNum As Integer) As Boolean
    Dim objRS232 As IO.Ports.SerialPort = GetCommPortRef(PortNum)
    If objRS232 Is Nothing Then
      Return False
    Else
      objRS232 = Nothing
      ReleaseCommPortRef(PortNum)
      Return True
    End If

  End Function

  ''' <summary>
  ''' PortExists has just released its reference, so this is True only if another client still holds
  ''' the port.
  ''' </summary>
  Public Function PortInUse(ByVal PortNum As Integer) As Boolean

    If PortExists(PortNum) = False Then
      Return False
    End If

    If GetPortItem(PortNum) Is Nothing Then
      Return False
    Else
      Return True
    End If

  End Function

  ''' <summary>
  ''' Index is a String, so Collection looks it up by key, never by position; a missing key throws
  ''' and Nothing is returned.
  ''' </summary>
  Private Function GetPortItem(ByVal Index As String) As mPort
    'return an object reference if an object exists

    'catch unset reference exception
    Try
      GetPortItem = CType(colPorts(Index), mPort)
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

  Public Function GetSSProbeType(ByVal PortNum As Integer, ByVal CharSpace As Integer) As String

    Dim mySD As New clsSerialDevice(Me, PortNum, "Scan", CharSpace)

    'return the probe type
    GetSSProbeType = mySD.SSType


    'release the device object
    mySD.CloseDevice()
    mySD = Nothing

  End Function
End Class
