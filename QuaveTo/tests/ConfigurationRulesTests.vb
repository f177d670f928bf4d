Imports System.IO

''' <summary>The rules the configuration jobs rest on: reading RS232OPC.xml and the driver files.</summary>
Public Class ConfigurationRulesTests
    <Fact>
    Public Sub ReadXMLFileFillsEverySlotAndKeepsWhatItReadBeforeAnError()
        Using kit As New KitFolder
            File.Delete(kit.ConfigFile)
            QUAVOVEXCfg.ReadXMLFile(QUAVOVEXCfg.RS232CFGFILE)
            Assert.All(QUAVOVEXCfg.Devices, Sub(d) Assert.Equal("none", d.DevID))
            Assert.Null(QUAVOVEXCfg.GetControllerByName("none"))

            File.Copy(Path.Combine(KitFolder.RepoRoot, "stubs", "RS232OPC.xml"), kit.ConfigFile)
            File.WriteAllText(kit.ConfigFile, File.ReadAllText(kit.ConfigFile).Replace("<item key=""id"" value=""1"" />", "<item key=""id"" value=""one"" />"))
            Array.Clear(QUAVOVEXCfg.Devices, 0, QUAVOVEXCfg.Devices.Length)
            QUAVOVEXCfg.ReadXMLFile(QUAVOVEXCfg.RS232CFGFILE)
            Assert.Equal({"Oven", "Tank", "none"}, QUAVOVEXCfg.Devices.Take(3).Select(Function(d) d.Name))
            Assert.Equal({0, -1}, {QUAVOVEXCfg.Devices(0).ID, QUAVOVEXCfg.Devices(1).ID})
            Assert.Equal("", QUAVOVEXCfg.Devices(1).Port)
            Assert.Same(QUAVOVEXCfg.Devices(1), QUAVOVEXCfg.GetControllerByName("Tank"))
        End Using
    End Sub

    <Fact>
    Public Sub DriverFilesAreListedAndTheirParametersFilteredInFileOrder()
        Using kit As New KitFolder
            ' The protocol tag may open the file.
            File.WriteAllText(Path.Combine(kit.DriverFolder, "Mixed.dcf"), String.Join(vbCrLf, {
                "Protocol=ASCII", "[Driver]", "[Param0]", "Name=ReadOnly", "ReqString=""A?""", "[Param1]", "Name=WriteOnly", "CmdString=""B=""",
                "[Param2]", "Name=Both", "ReqString=""C?""", "CmdString=""C=""", "[Param3]", "Name=Empty", "ReqString=", ""}))
            File.WriteAllText(Path.Combine(kit.DriverFolder, "Other.dcf"), "[Driver]" & vbCrLf & "Protocol=Profibus" & vbCrLf)
            Dim manager As New clsConfigMgr With {.SerialDriverPath = QUAVOVEXCfg.RS232CFGPATH}
            Assert.Equal({"Mixed.dcf", "Other.dcf", "StandInAscii.dcf", "StandInModbus.dcf"}, manager.FileList.OrderBy(Function(f) f))
            Assert.Equal({"ReadOnly", "", "Both", ""}, manager.GetParamList("Mixed.dcf", 0))
            Assert.Equal({"", "WriteOnly", "Both", ""}, manager.GetParamList("Mixed.dcf", 1))
            Assert.Equal({"", "", "Both", ""}, manager.GetParamList("Mixed.dcf", 2))
            Assert.Equal({"Level", "Flow"}, manager.GetParamList("StandInModbus.dcf", 2))
            Assert.Null(manager.GetParamList("Other.dcf", 0))
            Assert.Equal("SI-MODBUS", manager.GetDriverID("StandInModbus.dcf"))
            Assert.Equal("", manager.GetDriverID("Mixed.dcf"))
        End Using
    End Sub

    <Fact>
    Public Sub ASetpointReplyIsReadFromItsOwnOccurrenceOfTheStartCharacter()
        Using kit As New KitFolder(True)
            File.WriteAllText(Path.Combine(kit.DriverFolder, "Pair.dcf"), String.Join(vbCrLf, {
                "[Comm Parameters]", "CommSettings=9600,8,1,N", "[Driver]", "Protocol=ASCII", "[Param0]", "Name=Pair",
                "RcvStart="",", "RdSPRecStart="",", "RdSPRecStartCnt=2", "RdSPStOffset=1", "UpdateInterval=1", ""}))
            Dim device As New clsSerialDevice(QUAVOVEXCfg.RS232CFGPATH & "Pair.dcf", 0, 8, New clsRS232PortMgr)
            device.CloseDevice()
            GetType(clsSerialDevice).GetMethod("ProcessSPResponseString", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(device, {Text.Encoding.ASCII.GetBytes("T,22.5,30.5")})
            Assert.Equal(30.5!, device.SP)
        End Using
    End Sub
End Class
