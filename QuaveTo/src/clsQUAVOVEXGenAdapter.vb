Imports System.Threading
Imports System.IO.Ports
''' <summary>
''' Connects the generic server to up to eight serial devices. The device slot number is stored as
''' each item's handle.
''' </summary>
Public Class clsQUAVOVEXGenAdapter
  Implements IDisposable

  Private Svr As GenericServer

  Private PortMgr As clsRS232PortMgr 'manages a pool of com ports
  ''' <summary>
  ''' Slots 0 to 7; the loops below hard-code 0 To 7, so changing the size means changing them too.
  ''' </summary>
  Private SerDev(7) As clsSerialDevice 'array of serial devices, one per port
  Private Config As ConfigData
  Private myThread As Thread
  Private StopThread As Boolean

  Public Sub New(ByVal ServerRef As GenericServer)

    Svr = ServerRef
    PortMgr = New clsRS232PortMgr
    QUAVOVEXCfg.ReadXMLFile(QUAVOVEXCfg.RS232CFGFILE)

  End Sub

  ''' <summary>
  ''' Two passes: the first creates devices and counts items to size ConfigData, the second fills
  ''' it. The counts must match what the second pass adds: PV and/or SP, plus Units.
  ''' </summary>
  Function CreateServerItems(ByVal pszParams As String) As Integer
    Try

      'step 1. create a serial device for each configured device
      Dim sPort As String
      Dim N As Integer
      Dim iCount As Integer = 0
      For N = 0 To 7
        ' A slot is skipped when its DevID is "none" or it has no port name.
        If QUAVOVEXCfg.Devices(N).DevID <> "none" And QUAVOVEXCfg.Devices(N).Port <> "" Then
          'create the device
          If Len(QUAVOVEXCfg.Devices(N).Port) = 4 Then
            sPort = Right(QUAVOVEXCfg.Devices(N).Port, 1)
          Else
            sPort = Right(QUAVOVEXCfg.Devices(N).Port, 2)
          End If
          SerDev(N) = New clsSerialDevice(QUAVOVEXCfg.RS232CFGPATH & QUAVOVEXCfg.Devices(N).DriverFile, QUAVOVEXCfg.Devices(N).ID, CInt(sPort), PortMgr)

          'increment the counter
          If SerDev(N).OPCAccess = OPCAccess.READWRITEABLE Then
            iCount = iCount + 3 'provide for PV, SP, and EUUnits
          Else
            iCount = iCount + 2 'provide for PV and EUUnits
          End If

        Else
          'no device configured for this slot
          SerDev(N) = Nothing
        End If
      Next N

      'check for no devices defined
      If iCount = 0 Then
        Return -2147467259 'E_FAIL
      End If

      'create the configuration request object
      Config = New ConfigData(iCount)

      'add items for each serial device
      Dim J As Integer
      ' From here iCount is both the index into Config.Items and the handle given to AddItem;
      ' WriteItems and RefreshThread rely on these being equal.
      iCount = 0
      For N = 0 To 7
        If Not SerDev(N) Is Nothing Then
          '  create an OPC item for the N DorvoRia Generic Adapter server

          'add items to the configuration request object
          Select Case SerDev(N).OPCAccess
            Case OPCAccess.READABLE, OPCAccess.READWRITEABLE
              'create a readable item
              Config.Items(iCount) = Config.NewItem(QUAVOVEXCfg.Devices(N).Name & ".PV", N, OPCAccess.READABLE, SerDev(N).PV, SerDev(N).OPCQuality)
              'add item properties
              Config.Items(iCount).itemDefs.properties = New PropertyDef(0) {}
              Config.Items(iCount).itemDefs.properties(0) = New PropertyDef(OPCPROPERTIES.OPC_PROP_EU, "EUUnits", "Units", QUAVOVEXCfg.Devices(N).Units)
              'call back into generic server to add item to internal OPC server
              GenericServer.AddItem(iCount, Config.Items(iCount).name, OPCAccess.READABLE, Config.Items(iCount).Value, OPCQuality.GOOD, System.DateTime.Now, 1000)
              iCount = iCount + 1
          End Select

          'add items to the configuration request object
          Select Case SerDev(N).OPCAccess
            Case OPCAccess.WRITEABLE, OPCAccess.READWRITEABLE
              'create a writeable item
              Config.Items(iCount) = Config.NewItem(QUAVOVEXCfg.Devices(N).Name & ".SP", N, OPCAccess.READWRITEABLE, SerDev(N).SP, SerDev(N).OPCQuality)
              'add item properties
              Config.Items(iCount).itemDefs.properties = New PropertyDef(0) {}
              Config.Items(iCount).itemDefs.properties(0) = New PropertyDef(OPCPROPERTIES.OPC_PROP_EU, "EUUnits", "Units", QUAVOVEXCfg.Devices(N).Units)
              'call back into generic server to add item to internal OPC server
              GenericServer.AddItem(iCount, Config.Items(iCount).name, OPCAccess.READWRITEABLE, Config.Items(iCount).Value, OPCQuality.GOOD, System.DateTime.Now, 1000)
              iCount = iCount + 1
          End Select

          'read-only item - units
          Config.Items(iCount) = Config.NewItem(QUAVOVEXCfg.Devices(N).Name & ".Units", N, OPCAccess.READABLE, QUAVOVEXCfg.Devices(N).Units, OPCQuality.GOOD)
          GenericServer.AddItem(iCount, Config.Items(iCount).name, OPCAccess.READABLE, Config.Items(iCount).Value, OPCQuality.GOOD, System.DateTime.Now, 1000)
          iCount = iCount + 1


        End If
      Next N

      'start acquisition thread
      StopThread = False
      ' Started only after every item exists, because the thread walks Config.Items.
      myThread = New System.Threading.Thread(New ThreadStart(AddressOf RefreshThread))
      myThread.Name = "Serial Device Data Collection"
      myThread.Start()

      'return success
      Return S_OK

    Catch ex As Exception
      'return error
      MsgBox(ex.ToString)
      Return -2147467259 'E_FAIL
    End Try
  End Function

  ''' <summary>
  ''' The one-second wait matches the refresh loop's sleep so the thread can see StopThread before
  ''' the devices close; the thread is not joined.
  ''' </summary>
  Sub ShutdownSignal()
    'close each serial device
    StopThread = True
    Thread.Sleep(1000)
    Dim N As Integer
    For N = 0 To UBound(SerDev)
      If Not SerDev(N) Is Nothing Then
        SerDev(N).CloseDevice()
      End If
    Next

  End Sub

  ''' <summary>
  ''' Each value's Handle indexes Config.Items, and that item's handle gives the device slot. Every
  ''' error entry and the return value are always 0, even when no device exists for the slot.
  ''' </summary>
  Function WriteItems(ByVal values() As DeviceItemValue, ByRef errors() As Integer) As Integer

    'initialize error array
    ReDim errors(values.Length - 1)
    Dim N As Integer
    For N = 0 To values.Length - 1
      errors(N) = 0
    Next N

    Dim iDev As Integer
    Dim iItem As Integer

    'write items
    For N = 0 To values.Length - 1

      'identify the item handle
      iItem = values(N).Handle

      'identify the serial device handle
      iDev = Config.Items(iItem).handle

      'send the command
      If Not SerDev(iDev) Is Nothing Then
        SerDev(iDev).SendCmd(values(N).Value)
      End If

    Next N

    'return SUCCESS
    WriteItems = 0

  End Function

  ''' <summary>
  ''' With no properties, all outputs are set to Nothing and S_FALSE is returned.
  ''' </summary>
  Function QueryProperties(ByVal ItemHandle As Integer, ByRef numProp As Integer, ByRef IDs() As Integer, ByRef Names() As String, ByRef Descriptions() As String, ByRef Values() As Object) As Integer

    'check for no properties
    If Config.Items(ItemHandle).itemDefs.properties Is Nothing Then
      numProp = 0
      IDs = Nothing
      Names = Nothing
      Descriptions = Nothing
      Values = Nothing
      Return S_FALSE 'returning S_FALSE and no properties indicates
      '  that the item has no properties
    End If

    Dim N As Integer

    numProp = Config.Items(ItemHandle).itemDefs.properties.Length
    ReDim IDs(numProp - 1)
    ReDim Names(numProp - 1)
    ReDim Descriptions(numProp - 1)
    ReDim Values(numProp - 1)

    'populate arrays with property data
    For N = 0 To numProp - 1
      IDs(N) = Config.Items(ItemHandle).itemDefs.properties(N).id
      Names(N) = Config.Items(ItemHandle).itemDefs.properties(N).name
      Descriptions(N) = Config.Items(ItemHandle).itemDefs.properties(N).descr
      Values(N) = Config.Items(ItemHandle).itemDefs.properties(N).val
    Next N

    'return SUCCESS
    Return S_OK

  End Function

  ''' <summary>
  ''' Linear search by property ID; returns OPC_E_INVALIDPID when no property has that ID.
  ''' </summary>
  Function GetPropertyValue(ByVal ItemHandle As Integer, ByVal pID As Integer, ByRef Value As Object) As Integer

    'initialize outputs
    Value = Nothing

    'check for no properties
    If Config.Items(ItemHandle).itemDefs.properties Is Nothing Then
      Return S_FALSE 'returning S_FALSE and no properties indicates
      '  that the item has no properties
    End If

    Dim propCount As Integer
    Dim N As Integer
    propCount = Config.Items(ItemHandle).itemDefs.properties.Length
    For N = 0 To propCount - 1
      If pID = Config.Items(ItemHandle).itemDefs.properties(N).id Then
        'return the value
        Value = Config.Items(ItemHandle).itemDefs.properties(N).val
        Return S_OK 'SUCCESS
      End If
    Next N

    'property ID not found
    Return OPC_E_INVALIDPID

  End Function

  ''' <summary>
  ''' About once a second, copies each device's PV and SP into its items and pushes them to the
  ''' server. Items are matched by slot handle and by name suffix, so ".Units" items are never
  ''' refreshed.
  ''' </summary>
  Private Sub RefreshThread()

    While True

      Try

        'loop through the serial devices
        Dim M As Integer
        Dim N As Integer

        For M = 0 To 7 'for each comm port
          If Not SerDev(M) Is Nothing Then 'a device is configured on this port
            For N = 0 To UBound(Config.Items) 'for each OPC item
              If Config.Items(N).handle = M Then 'this item is from this device

                If Right(Config.Items(N).name, 2) = "PV" Then
                  'load the data value to the item's memory
                  Config.Items(N).Quality = SerDev(M).OPCQuality
                  Config.Items(N).Value = SerDev(M).PV
                  Config.Items(N).Timestamp = System.DateTime.Now
                  'signal Generic Server to load it to the OPC server
                  If StopThread = False Then
                    GenericServer.SetItemValue(N, Config.Items(N).Value, Config.Items(N).Quality, Config.Items(N).Timestamp)
                  End If

                ElseIf Right(Config.Items(N).name, 2) = "SP" Then 'control signal

                  'load the data value to the item's memory
                  Config.Items(N).Quality = SerDev(M).OPCQuality
                  Config.Items(N).Value = SerDev(M).SP
                  Config.Items(N).Timestamp = System.DateTime.Now
                  'signal Generic Server to load it to the OPC server
                  If StopThread = False Then
                    GenericServer.SetItemValue(N, Config.Items(N).Value, Config.Items(N).Quality, Config.Items(N).Timestamp)
                  End If
                End If
              End If
            Next N
          End If
        Next M

      Catch ex As Exception
        ' MsgBox is modal, so refreshing stops until the message is dismissed; afterwards the loop
        ' resumes.
        MsgBox(ex.ToString)
      End Try

      Thread.Sleep(1000)

      ' The flag is checked after the sleep, so stopping can take up to one second plus one pass.
      If StopThread = True Then
        Exit While
      End If

      QUAVOVEXCfg.RefreshCount = QUAVOVEXCfg.RefreshCount + 1
      ' Wraps back to 0 once above 10,000,000 so the counter never overflows.
      If QUAVOVEXCfg.RefreshCount > 10000000 Then
        QUAVOVEXCfg.RefreshCount = 0
      End If


    End While

  End Sub

  Public Sub ShowConfigWizard()

    'show the config forms
    Dim frmCfg As frmConfig
    frmCfg = New frmConfig
    frmCfg.ShowDialog()


  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      StopThread = True
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
