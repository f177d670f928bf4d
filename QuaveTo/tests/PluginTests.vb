Imports System.Reflection

''' <summary>
''' The plug-in on the stand-in instrument, with callbacks handed to DefineCallbacks as the host
''' does: the sample configuration has the ASCII loop Oven on COM3 (items 0 to 2) and the Modbus
''' FLOAT loop Tank on COM4 (items 3 to 5).
''' </summary>
Public Class PluginTests
    ''' <summary>The host's side: keeps the items added and the values pushed, by handle.</summary>
    Private Class Host
        Implements IDisposable

        ''' <summary>
        ''' The plug-in under test, which this host owns for its whole life; Dispose ends it with
        ''' ShutdownSignal.
        ''' </summary>
        Public ReadOnly Plugin As New AppPlugin
        Public ReadOnly Added As New List(Of String)
        ''' <summary>
        ''' The (value, quality) pairs pushed for each handle, in arrival order; every access locks
        ''' the dictionary itself, so a read through Pushed never sees a list while SetItemValue is
        ''' changing it.
        ''' </summary>
        Private ReadOnly Values As New Dictionary(Of Integer, List(Of KeyValuePair(Of Object, Short)))

        Public Sub New()
            ' Only the add and set-value callbacks are given, and they must be in place before
            ' CreateServerItems, because the items are already in Added when the constructor
            ' returns.
            Plugin.DefineCallbacks(AddressOf AddItem, Nothing, Nothing, AddressOf SetItemValue, Nothing, Nothing, Nothing, Nothing)
            Assert.Equal(0, Plugin.CreateServerItems(""))
        End Sub

        Private Function AddItem(ByVal AppItemHandle As Integer, ByVal ItemId As String, ByVal AccessRights As Integer, ByVal InitValue As Object, ByVal quality As Short, ByVal timestamp As DateTime, ByVal scanRate As Integer) As Integer
            ' Recorded as "handle id rights", e.g. "1 Oven.SP 3" for the writable setpoint and "0
            ' Oven.PV 1" for the reading, so a test can compare the whole list at once.
            Added.Add(AppItemHandle & " " & ItemId & " " & AccessRights)
            Return 0
        End Function

        Private Function SetItemValue(ByVal AppItemHandle As Integer, ByVal newValue As Object, ByVal quality As Short, ByVal timestamp As DateTime) As Integer
            SyncLock Values
                ' The first value pushed for a handle creates that handle's list.
                If Not Values.ContainsKey(AppItemHandle) Then Values(AppItemHandle) = New List(Of KeyValuePair(Of Object, Short))
                Values(AppItemHandle).Add(New KeyValuePair(Of Object, Short)(newValue, quality))
            End SyncLock
            Return 0
        End Function

        ''' <summary>The values pushed for one item so far, newest last.</summary>
        Public Function Pushed(ByVal Handle As Integer) As List(Of KeyValuePair(Of Object, Short))
            SyncLock Values
                ' A handle that has had no push yields an empty list, which makes WaitFor keep
                ' polling and lets Assert.Empty pass for an item that is never pushed.
                If Not Values.ContainsKey(Handle) Then Return New List(Of KeyValuePair(Of Object, Short))
                ' ToList hands back a copy, so the caller can enumerate it after the lock is
                ' released while more values keep arriving.
                Return Values(Handle).ToList()
            End SyncLock
        End Function

        ''' <summary>Waits up to 20 seconds for the newest value of an item to pass the test.</summary>
        Public Function WaitFor(ByVal Handle As Integer, ByVal Test As Func(Of Single, Short, Boolean)) As Single
            Dim until As DateTime = DateTime.Now.AddSeconds(20)
            Do
                Dim p As List(Of KeyValuePair(Of Object, Short)) = Pushed(Handle)
                ' Only the newest value is tested, and it is returned so that the caller can check
                ' its range, as with Oven.PV between 20 and 25.
                If p.Count > 0 AndAlso Test(CSng(p.Last().Key), p.Last().Value) Then Return CSng(p.Last().Key)
                Threading.Thread.Sleep(100)
            Loop While DateTime.Now < until
            ' The timeout message lists every value/quality pair pushed so far, so a failure shows
            ' how the item got there.
            Throw New TimeoutException("item " & Handle & ": " & String.Join(" ", Pushed(Handle).Select(Function(v) v.Key & "/" & v.Value)))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Plugin.ShutdownSignal()
        End Sub
    End Class

    <Fact>
    Public Sub CreatesTheItemsOfEachLoopAndPushesTheirValues()
        ' Using disposes in reverse order, so the plug-in is shut down before the kit folder is
        ' disposed.
        Using kit As New KitFolder(True), host As New Host
            ' Handles are numbered across the loops in configuration order: Oven takes 0 to 2 and
            ' Tank takes 3 to 5.
            Assert.Equal({"0 Oven.PV 1", "1 Oven.SP 3", "2 Oven.Units 1", "3 Tank.PV 1", "4 Tank.SP 3", "5 Tank.Units 1"}, host.Added)
            host.WaitFor(1, Function(v, q) v = 25.0! And q = OPCQuality.GOOD)
            host.WaitFor(4, Function(v, q) v = 250.0! And q = OPCQuality.GOOD)
            host.WaitFor(3, Function(v, q) v >= 200.0! And q = OPCQuality.GOOD)
            Dim before As Integer = host.Pushed(0).Count
            Threading.Thread.Sleep(3000)
            ' Counting the PV pushes over three seconds with a band of 2 to 4 leaves room for
            ' timing jitter in the polling.
            Assert.InRange(host.Pushed(0).Count - before, 2, 4)
            Assert.InRange(host.WaitFor(0, Function(v, q) q = OPCQuality.GOOD), 20.0!, 25.0!)
            Assert.All(host.Pushed(0), Sub(p) Assert.Equal(CShort(OPCQuality.GOOD), p.Value))
            Assert.Empty(host.Pushed(2))
        End Using
    End Sub

    <Fact>
    Public Sub WriteItemsSendsTheSetpointThatSpAndThenPvFollow()
        Using kit As New KitFolder(True), host As New Host
            host.WaitFor(0, Function(v, q) v >= 20.0!)
            Dim errors() As Integer = Nothing
            ' Writes 40 to handle 1 (Oven.SP). The call returns 0 and fills errors with one code
            ' per value written.
            Assert.Equal(0, host.Plugin.WriteItems({New DeviceItemValue With {.Handle = 1, .Value = 40.0!}}, errors))
            Assert.Equal({0}, errors)
            host.WaitFor(1, Function(v, q) v = 40.0!)
            ' PV must pass 26, above the earlier setpoint of 25, which shows that the reading is
            ' heading toward the new setpoint.
            host.WaitFor(0, Function(v, q) v > 26.0!)
        End Using
    End Sub

    <Fact>
    Public Sub PropertiesGiveTheEngineeringUnits()
        Using kit As New KitFolder(True), host As New Host
            Dim n As Integer, ids() As Integer = Nothing, names() As String = Nothing, descriptions() As String = Nothing, values() As Object = Nothing
            ' Handle 4 is Tank.SP, and its only property is the engineering unit of Tank's loop.
            Assert.Equal(S_OK, host.Plugin.QueryProperties(4, n, ids, names, descriptions, values))
            Assert.Equal(1, n)
            Assert.Equal({OPCPROPERTIES.OPC_PROP_EU}, ids.Cast(Of OPCPROPERTIES)())
            Assert.Equal({"l/min"}, values)
            Dim value As Object = Nothing
            Assert.Equal(S_OK, host.Plugin.GetPropertyValue(0, OPCPROPERTIES.OPC_PROP_EU, value))
            Assert.Equal("degC", value)
            ' An unknown property id is refused, and value is cleared to Nothing rather than
            ' keeping the earlier "degC".
            Assert.Equal(OPC_E_INVALIDPID, host.Plugin.GetPropertyValue(0, 5, value))
            Assert.Null(value)
            ' Handle 2 is Oven.Units, for which this call gives S_FALSE.
            Assert.Equal(S_FALSE, host.Plugin.GetPropertyValue(2, OPCPROPERTIES.OPC_PROP_EU, value))
        End Using
    End Sub

    <Fact>
    Public Sub ModbusReadsAndWritesIntegersAndFloats()
        Using kit As New KitFolder(True)
            kit.AddLoop(3, "Pump", "COM5", "StandInModbus.dcf", "SI-MODBUS", 0, "rpm")
            ' Dose reads and writes registers 4-5 as a LONG; Slow's port runs at 300 baud, so an
            ' answer takes longer than the wait after the request.
            Dim modbus As String = IO.Path.Combine(kit.DriverFolder, "StandInModbus.dcf")
            IO.File.AppendAllText(modbus, String.Join(vbCrLf, {"[Param2]", "Name=Dose", "ReqAddress=4", "ReqDataType=LONG", "CmdAddress=4", "CmdDataType=LONG", "Timeout=300", "UpdateInterval=1", ""}))
            ' Slow.dcf is a copy of the Modbus driver file with each 9600 replaced by 300.
            IO.File.WriteAllText(IO.Path.Combine(kit.DriverFolder, "Slow.dcf"), IO.File.ReadAllText(modbus).Replace("9600", "300"))
            kit.AddLoop(4, "Dose", "COM6", "StandInModbus.dcf", "SI-MODBUS", 2, "ml")
            kit.AddLoop(5, "Slow", "COM7", "Slow.dcf", "SI-MODBUS", 1, "l/min")
            Using host As New Host
                ' Skip(6) passes over Oven and Tank. The new loops follow at 6 to 8 (Pump), 9 to
                ' 11 (Dose) and 12 to 14 (Slow).
                Assert.Equal({"6 Pump.PV 1", "7 Pump.SP 3", "8 Pump.Units 1", "9 Dose.PV 1", "10 Dose.SP 3"}, host.Added.Skip(6).Take(5))
                host.WaitFor(6, Function(v, q) v >= 200.0!)
                ' Handle 12 is Slow.PV, which must still reach GOOD quality despite the slow port.
                host.WaitFor(12, Function(v, q) v >= 200.0! And q = OPCQuality.GOOD)
                Dim errors() As Integer = Nothing
                ' Three setpoints in one call: Pump.SP and Dose.SP get -40, and Tank.SP gets
                ' 12.75.
                host.Plugin.WriteItems({New DeviceItemValue With {.Handle = 7, .Value = -40.0!}, New DeviceItemValue With {.Handle = 4, .Value = 12.75!}, New DeviceItemValue With {.Handle = 10, .Value = -40.0!}}, errors)
                host.WaitFor(7, Function(v, q) v = -40.0!)
                host.WaitFor(4, Function(v, q) v = 12.75!)
                host.WaitFor(6, Function(v, q) v < 100.0!)
                ' Tank's PV must drop below 100 with a fractional part, which a value carried as
                ' FLOAT can show.
                host.WaitFor(3, Function(v, q) v < 100.0! And v <> Math.Round(v))
                host.WaitFor(10, Function(v, q) v = -40.0! And q = OPCQuality.GOOD)
                ' Dose.SP and then Dose.PV at -40 with GOOD quality show that a negative value
                ' comes back intact through the LONG registers.
                host.WaitFor(9, Function(v, q) v = -40.0! And q = OPCQuality.GOOD)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnInstrumentThatStopsAnsweringGivesCommFailure()
        Using kit As New KitFolder(True), host As New Host
            host.WaitFor(0, Function(v, q) v >= 20.0! And q = OPCQuality.GOOD)
            kit.StopInstrument()
            ' After the instrument stops, items of both loops report COMM_FAILURE: handle 0 on
            ' Oven and handle 4 on Tank.
            host.WaitFor(0, Function(v, q) q = OPCQuality.COMM_FAILURE)
            host.WaitFor(4, Function(v, q) q = OPCQuality.COMM_FAILURE)
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownSignalClosesTheDevicesAndFreesTheirPorts()
        Using kit As New KitFolder(True)
            ' The host is not in a Using block because ShutdownSignal is called directly below.
            Dim host As New Host
            host.WaitFor(0, Function(v, q) v >= 20.0!)
            Dim adapter As Object = GetType(AppPlugin).GetField("Adapter", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(host.Plugin)
            Dim portManager As Object = adapter.GetType().GetField("PortMgr", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(adapter)
            ' Reflection walks the private fields from the plug-in to its port manager's
            ' collection of open ports.
            Dim ports As Collection = portManager.GetType().GetField("colPorts", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(portManager)
            ' One port for each loop in the sample configuration.
            Assert.Equal(2, ports.Count)
            host.Plugin.ShutdownSignal()
            Assert.Equal(0, ports.Count)
            Dim pushed As Integer = host.Pushed(0).Count
            Threading.Thread.Sleep(2500)
            ' No value arrives in the 2.5 seconds after shutdown, so polling has stopped.
            Assert.Equal(pushed, host.Pushed(0).Count)
        End Using
    End Sub
End Class
