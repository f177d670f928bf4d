' Polls one instrument on a serial port, either with a configurable ASCII framing or with Modbus
' reads (function 3) and writes (function 6 or 16), and exposes the last value and setpoint in
' scaled units. The file-based constructor parses the config file, then InitializeDevice takes a
' SerialPort from the port manager and starts SerialCommThread. Each pass of that thread sends any
' command queued by SendCmd, requests the value, requests the setpoint, then sleeps UpdateInterval
' seconds, holding the manager's port mutex for each exchange. Callers and the thread share
' mfReadValue, mfSPValue, mfCmdValue, mbCmdFlag and miRetries, and CloseDevice ends the loop.
Option Explicit On

Imports System.Threading.Thread
Imports System.IO.Ports

''' <summary>
''' Holds its configuration as the strings read from the file and converts many of them only where
''' they are used, so settings are often tested with IsNumeric or compared as text on every pass
''' rather than validated once.
''' </summary>
Public Class clsSerialDevice
    Private msConfigFile As String = ""
    Private msDriverID As String = ""
    Private moSerDevMgr As clsRS232PortMgr
    ''' <summary>
    ''' Port number kept as text; the constructors store the Integer argument, and "0" marks a
    ''' config error, so InitializeDevice, which only accepts 1 to 99, takes no port.
    ''' </summary>
    Private msCommPort As String
    Private msCommSettings As String
    Private msProtocol As String = ""
    ''' <summary>
    ''' Port object handed out by the manager in InitializeDevice; Nothing when no port was
    ''' obtained, which makes SerialCommThread exit at once and CloseDevice skip the release.
    ''' </summary>
    Private moRS232 As SerialPort
    Private msDeviceAddr As String = ""
    Private miParam As Integer
    Private msReqStChar As String = ""
    Private msReqStr As String = ""
    Private msReqEndChar As String = ""
    Private msTimeout As String = ""
    ''' <summary>
    ''' Expected reply length in bytes for the value request; when numeric the thread reads exactly
    ''' that many bytes, otherwise it waits the timeout and takes whatever arrived.
    ''' BuildModbusRequest overwrites it with 7 or 9.
    ''' </summary>
    Private msRcvLength As String = ""
    Private msRcvStart As String = ""
    Private msRcvStartCnt As String = ""
    Private msStOffset As String = ""
    Private msRcvEnd As String = ""
    Private msEndOffset As String = ""
    Private msChkSum As String = "N"
    Private msSPReqStChar As String = ""
    Private msSPReqStr As String = ""
    Private msSPReqEndChar As String = ""
    Private msSPTimeout As String = ""
    Private msSPRcvLength As String = ""
    Private msSPRcvStart As String = ""
    Private msSPRcvStartCnt As String = ""
    Private msSPStOffset As String = ""
    Private msSPRcvEnd As String = ""
    Private msSPEndOffset As String = ""
    Private msSPChkSum As String = "N"
    Private msCmdStr As String = ""
    Private msCmdStChar As String = ""
    Private msCmdEndChar As String = ""
    Private msUpdateInterval As String = ""
    Private msReqAddr As String = ""
    Private msReqDataType As String = ""
    Private msCmdAddr As String = ""
    Private msCmdDataType As String = ""
    ''' <summary>
    ''' IntDecimalPos: "1" to "4" shifts the decimal point of raw readings and commands by that many
    ''' places in PV, SP and SendCmd; any other text leaves values unscaled.
    ''' </summary>
    Private msDecPos As String = ""
    Private msCmdFormat As String = ""
    Private miDevAddr As Integer
    ''' <summary>
    ''' Milliseconds: used as the port's read and write timeout and as the fixed wait before
    ''' ReadExisting for value requests; InitializeDevice defaults it to 200 when Timeout= is not
    ''' numeric.
    ''' </summary>
    Private miTimeout As Integer
    Private miSPTimeout As Integer
    ''' <summary>
    ''' Seconds the polling thread sleeps after each full pass; InitializeDevice defaults it to 5.
    ''' </summary>
    Private miUpdateInterval As Integer
    Private mfReadValue As Single = 0
    Private mfSPValue As Single = 0
    Private mfCmdValue As Single = 0
    ''' <summary>
    ''' Set by SendCmd and SetCalParams on the caller's thread and cleared by SerialCommThread when
    ''' it starts sending, so only the latest mfCmdValue goes out if several calls come between
    ''' passes.
    ''' </summary>
    Private mbCmdFlag As Boolean = False
    Private miCalStep As Integer
    Private mbSerCommFlag As Boolean
    Private mtSerCommThrd As Threading.Thread
    Private miBaud As Integer
    Private miWordLen As Integer
    Private meStopBits As StopBits
    Private meParity As Parity
    ''' <summary>
    ''' Lookup tables filled by InitializeCRCTables and read by CalcCRC16; both constructors fill
    ''' them before any Modbus frame can be built or checked.
    ''' </summary>
    Private HiCRC(255) As Byte
    Private LoCRC(255) As Byte
    ''' <summary>
    ''' Set by AssembleString from a DLY token; BuildCommandString appends the command value only
    ''' while it is 0.
    ''' </summary>
    Private miDelayTime As Integer
    ''' <summary>
    ''' Template that AssembleString parses, loaded by the thread from CmdString, ReqString or
    ''' RdSPString (or the Modbus addresses) before each build; AssembleString may cut it short at a
    ''' DLY token.
    ''' </summary>
    Private msWorkingString As String
    ''' <summary>
    ''' Failure counter: 0 after any good reply, 4 when the thread starts, and 5 or more makes
    ''' Status and OPCQuality report a comm failure. The loop clamps it at 5, but the response
    ''' parsers add without a clamp, hence the &gt;= tests.
    ''' </summary>
    Private miRetries As Integer
    Private miPhaseMax As Integer
    Private miPhaseMin As Integer
    Private midpH As Integer
    Private mipH0 As Integer
    ''' <summary>
    ''' Milliseconds slept before each byte of an ASCII frame; 0 sends the frame in one write.
    ''' Modbus frames always go out in one write.
    ''' </summary>
    Private miCharSpace As Integer
    Private msResponse As String
    ''' <summary>
    ''' While True the thread skips all traffic and checks again every second.
    ''' </summary>
    Private mbPauseCommThread As Boolean
    ''' <summary>
    ''' Remembers whether the last open succeeded, so the "Unable to open" exception is raised only
    ''' when the port goes from open to failing, not on every pass while it stays down.
    ''' </summary>
    Private mbCommWasOpen As Boolean = False

    ''' <summary>
    ''' RtlMoveMemory used to copy the raw bits of a Single into 16-bit words; callers pass the
    ''' first element of a two-element UInt16 array with length 4, so the four bytes span both
    ''' elements, and on a little-endian machine element 0 holds the low-order half.
    ''' </summary>
    Private Declare Sub CpySngToInt Lib "kernel32" Alias "RtlMoveMemory" _
        (ByRef Destination As UInt16, ByRef Source As Single, ByVal Length As IntPtr)

    ''' <summary>
    ''' Reverse of CpySngToInt: rebuilds a Single from two adjacent UInt16 words, element 0
    ''' supplying the low-order half.
    ''' </summary>
    Private Declare Sub CpyIntToSng Lib "kernel32" Alias "RtlMoveMemory" _
        (ByRef Destination As Single, ByRef Source As UInt16, ByVal Length As IntPtr)

    ''' <summary>
    ''' Last reading divided by 10 to the power of IntDecimalPos; for example a raw 1234 with
    ''' IntDecimalPos=2 returns 12.34. The raw value is written by the polling thread and can be 0
    ''' after repeated failures.
    ''' </summary>
    Public ReadOnly Property PV() As Single
        Get
            Select Case msDecPos
                Case "1"
                    Return mfReadValue / 10.0!
                Case "2"
                    Return mfReadValue / 100.0!
                Case "3"
                    Return mfReadValue / 1000.0!
                Case "4"
                    Return mfReadValue / 10000.0!
                Case Else
                    Return mfReadValue
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Setpoint scaled the same way as PV. For ASCII devices with no RdSPString, SendCmd writes the
    ''' device-unit command straight into mfSPValue, so SendCmd(12.34) with IntDecimalPos=2 reads
    ''' back here as 12.34.
    ''' </summary>
    Public ReadOnly Property SP() As Single
        Get
            Select Case msDecPos
                Case "1"
                    Return mfSPValue / 10.0!
                Case "2"
                    Return mfSPValue / 100.0!
                Case "3"
                    Return mfSPValue / 1000.0!
                Case "4"
                    Return mfSPValue / 10000.0!
                Case Else
                    Return mfSPValue
            End Select
        End Get
    End Property
    Public ReadOnly Property SSType() As String
        Get
            Return msProtocol
        End Get
    End Property
    ''' <summary>
    ''' 1 once miRetries reaches 5, else 0; a single good reply brings it back to 0.
    ''' </summary>
    Public ReadOnly Property Status() As Integer
        Get
            If miRetries >= 5 Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Exposes miTimeout in whole seconds: setting 2 stores 2000 ms, and the getter uses integer
    ''' division, so the 200 ms default reads back as 0. It affects only the value request; the
    ''' setpoint request uses RdSPTime.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return miTimeout \ 1000
        End Get
        Set(ByVal value As Integer)
            miTimeout = value * 1000
        End Set
    End Property
    Public Property CharSpace() As Integer
        Get
            Return miCharSpace
        End Get
        Set(ByVal Value As Integer)
            miCharSpace = Value
        End Set
    End Property
    Public Property PauseCommThread() As Boolean
        Get
            Return mbPauseCommThread
        End Get
        Set(ByVal Value As Boolean)
            mbPauseCommThread = Value
        End Set
    End Property
    ''' <summary>
    ''' Decided from the request and the command: CmdString and ReqString, or for Modbus CmdAddress
    ''' and ReqAddress; with neither set the result is WRITEABLE.
    ''' </summary>
    Public ReadOnly Property OPCAccess() As OPCAccess
        Get
            ' & binds tighter than <> and <> tighter than And, so each side tests whether either
            ' field of the pair is non-empty; for an ASCII device CmdString and ReqString count,
            ' for Modbus CmdAddress and ReqAddress.
            If msCmdStr & msCmdAddr <> "" And msReqStr & msReqAddr <> "" Then
                Return QuaveTo.OPCAccess.READWRITEABLE
            ElseIf msReqStr & msReqAddr <> "" Then
                Return QuaveTo.OPCAccess.READABLE
            Else
                Return QuaveTo.OPCAccess.WRITEABLE
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same threshold as Status: COMM_FAILURE at five or more counted failures, GOOD
    ''' otherwise.
    ''' </summary>
    Public ReadOnly Property OPCQuality() As OPCQuality
        Get
            If miRetries >= 5 Then
                Return QuaveTo.OPCQuality.COMM_FAILURE
            Else
                Return QuaveTo.OPCQuality.GOOD
            End If
        End Get
    End Property
    ''' <summary>
    ''' Acts only when the protocol text is exactly "SSpH". Values are stored in hundredths through
    ''' implicit conversion to Integer, for example 7.0 becomes 700, and mbCmdFlag is raised with
    ''' miCalStep reset to 0.
    ''' </summary>
    Public Sub SetCalParams(ByVal fMax As Single, ByVal fMin As Single, ByVal dpH As Single, ByVal pH0 As Single)
        If msProtocol = "SSpH" Then
            miPhaseMax = fMax * 100
            miPhaseMin = fMin * 100
            midpH = dpH * 100
            mipH0 = pH0 * 100
            mbCmdFlag = True
            miCalStep = 0
        End If
    End Sub
    ''' <summary>
    ''' Converts an engineering value into device units, the inverse of PV: with IntDecimalPos=2,
    ''' 12.34 becomes about 1234. The thread sends it on its next pass; until then a further call
    ''' simply replaces mfCmdValue. For ASCII devices with no setpoint request the value is echoed
    ''' into mfSPValue so SP reflects it.
    ''' </summary>
    Public Sub SendCmd(ByVal Value As Single)
        Select Case msDecPos
            Case "1"
                mfCmdValue = Value * 10.0!
            Case "2"
                mfCmdValue = Value * 100.0!
            Case "3"
                mfCmdValue = Value * 1000.0!
            Case "4"
                mfCmdValue = Value * 10000.0!
            Case Else
                mfCmdValue = Value
        End Select
        mbCmdFlag = True
        If msSPReqStr = "" And msProtocol <> "Modbus" Then mfSPValue = mfCmdValue
    End Sub

    ''' <summary>
    ''' Order matters: the CRC tables and config must be in place before InitializeDevice, which
    ''' starts the polling thread. Param selects the [ParamN] section; CommPort is stored as text,
    ''' e.g. 3 becomes "3". CharSpace starts at 20 ms and the file may override it.
    ''' </summary>
    Public Sub New(ByVal ConfigFile As String, ByVal Param As Integer, ByVal CommPort As Integer, ByVal DevMgr As clsRS232PortMgr)
        msConfigFile = ConfigFile
        msCommPort = CommPort
        miParam = Param
        moSerDevMgr = DevMgr
        miCharSpace = 20
        mbPauseCommThread = False
        InitializeCRCTables()
        ReadConfigFile()
        InitializeDevice()
    End Sub
    ''' <summary>
    ''' Builds a device without a config file: it fills the CRC tables and sets the protocol, a 20
    ''' ms timeout and the character spacing (300 ms unless given), but neither takes a port nor
    ''' starts the polling thread.
    ''' </summary>
    Public Sub New(ByVal DevMgr As clsRS232PortMgr, ByVal CommPort As Integer, ByVal SType As String, Optional ByVal CharSpace As Integer = 300)
        msConfigFile = ""
        msCommPort = CommPort
        moSerDevMgr = DevMgr
        miTimeout = 20
        miCharSpace = CharSpace
        msProtocol = SType
        mbPauseCommThread = False
        InitializeCRCTables()
    End Sub
    ''' <summary>
    ''' Clearing mbSerCommFlag stops the loop at its next test, and Join waits at most 5 seconds; a
    ''' thread still sleeping out a longer update interval is not waited for, and its reference is
    ''' dropped either way. The port reference goes back to the manager only if one was obtained.
    ''' </summary>
    Public Sub CloseDevice()
        mbSerCommFlag = False
        If Not mtSerCommThrd Is Nothing Then
            mtSerCommThrd.Join(5000)
            mtSerCommThrd = Nothing
        End If
        If Not moRS232 Is Nothing Then
            moSerDevMgr.ReleaseCommPortRef(msCommPort)
            moRS232 = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Reads the file in one pass, sorting lines into three buffers by the last section header
    ''' seen: [Comm Parameters], [Driver], and the [ParamN] section matching miParam. Any other
    ''' [Param...] header stops collection, but other headers do not, so their lines go to whichever
    ''' section was open. Each buffer is then split on vbCr and scanned for key= entries, where the
    ''' last non-empty value of a key wins. A validation failure shows a message and sets msCommPort
    ''' to "0".
    ''' </summary>
    Private Sub ReadConfigFile()
        Dim msLine, msParam As String
        Dim miPos, miPos2 As Integer
        Dim msParse, msParseComm, msParseDriver, msParseParams As String

        ' Cleared first so the check below can tell whether any CommSettings line was found.
        msCommSettings = ""
        Try
            Dim sr As New System.IO.StreamReader(msConfigFile)
            msParseComm = ""
            msParseDriver = ""
            msParseParams = ""
            msParse = ""
            msLine = sr.ReadLine
            Do Until msLine Is Nothing
                If InStr(msLine, "[Comm Parameters]") > 0 Then
                    msParse = "Comm"
                ElseIf InStr(msLine, "[Driver]") > 0 Then
                    msParse = "Driver"
                ElseIf InStr(msLine, "[Param" & miParam & "]") > 0 Then
                    msParse = "Params"
                ElseIf InStr(msLine, "[Param") > 0 Then
                    msParse = ""
                ElseIf msParse = "Comm" Then
                    msParseComm = msParseComm & msLine & vbCr
                ElseIf msParse = "Driver" Then
                    msParseDriver = msParseDriver & msLine & vbCr
                ElseIf msParse = "Params" Then
                    msParseParams = msParseParams & msLine & vbCr
                End If
                msLine = sr.ReadLine
            Loop
            sr.Close()

            'Parse comm information
            miPos = InStr(msParseComm, vbCr)
            ' Each buffer holds lines joined with vbCr; the loop takes the text up to the first
            ' vbCr and keeps the rest, ending when no vbCr remains. Every stored line was followed
            ' by a vbCr, so every line is visited.
            If miPos > 0 Then
                msLine = Left(msParseComm, miPos - 1)
                msParseComm = Right(msParseComm, Len(msParseComm) - miPos)
            Else
                msLine = Nothing
            End If
            Do Until msLine Is Nothing
                msParam = ExtractParamValue(msLine, "CommSettings=")
                If msParam <> "" Then msCommSettings = msParam
                ' A CharSpace= line without a value sets 20, the default.
                msParam = ExtractParamValue(msLine, "CharSpace=")
                ' A numeric value is clamped to 2..5000 ms except that 0 is kept, since 0 means
                ' send the whole frame at once; e.g. CharSpace=1 gives 2 and CharSpace=9000 gives
                ' 5000. Non-numeric text gives 20.
                If msParam <> "" Then
                    If IsNumeric(msParam) Then
                        miCharSpace = msParam
                        If miCharSpace <> 0 Then
                            If miCharSpace < 2 Then
                                miCharSpace = 2 'Minimum spacing for timer interval
                            ElseIf miCharSpace > 5000 Then
                                miCharSpace = 5000
                            End If
                        End If
                    Else
                        miCharSpace = 20
                    End If
                ElseIf InStr(msLine, "CharSpace=") > 0 Then
                    miCharSpace = 20
                End If
                miPos = InStr(msParseComm, vbCr)
                If miPos > 0 Then
                    msLine = Left(msParseComm, miPos - 1)
                    msParseComm = Right(msParseComm, Len(msParseComm) - miPos)
                Else
                    msLine = Nothing
                End If
            Loop

            'Parse driver information
            miPos = InStr(msParseDriver, vbCr)
            If miPos > 0 Then
                msLine = Left(msParseDriver, miPos - 1)
                msParseDriver = Right(msParseDriver, Len(msParseDriver) - miPos)
            Else
                msLine = Nothing
            End If
            ' Protocol must end up exactly ASCII or Modbus, case-sensitive, to pass the check
            ' below; DeviceAddress is kept as text and checked when a Modbus frame is built.
            Do Until msLine Is Nothing
                msParam = ExtractParamValue(msLine, "DriverID=")
                If msParam <> "" Then msDriverID = msParam
                msParam = ExtractParamValue(msLine, "Protocol=")
                If msParam <> "" Then msProtocol = msParam
                msParam = ExtractParamValue(msLine, "DeviceAddress=")
                If msParam <> "" Then msDeviceAddr = msParam
                miPos = InStr(msParseDriver, vbCr)
                If miPos > 0 Then
                    msLine = Left(msParseDriver, miPos - 1)
                    msParseDriver = Right(msParseDriver, Len(msParseDriver) - miPos)
                Else
                    msLine = Nothing
                End If
            Loop

            'Parse parameter information
            miPos = InStr(msParseParams, vbCr)
            If miPos > 0 Then
                msLine = Left(msParseParams, miPos - 1)
                msParseParams = Right(msParseParams, Len(msParseParams) - miPos)
            Else
                msLine = Nothing
            End If
            ' Every key is tried on every line and ExtractParamValue finds a key anywhere in the
            ' line, so no key here may be contained in another; as written none is. An empty value
            ' leaves the earlier one, so a later line cannot clear a key.
            Do Until msLine Is Nothing
                msParam = ExtractParamValue(msLine, "ReqStartChar=")
                If msParam <> "" Then msReqStChar = msParam
                msParam = ExtractParamValue(msLine, "ReqString=")
                If msParam <> "" Then msReqStr = msParam
                msParam = ExtractParamValue(msLine, "ReqEndChar=")
                If msParam <> "" Then msReqEndChar = msParam
                msParam = ExtractParamValue(msLine, "Timeout=")
                If msParam <> "" Then msTimeout = msParam
                msParam = ExtractParamValue(msLine, "RcvStart=")
                If msParam <> "" Then msRcvStart = msParam
                msParam = ExtractParamValue(msLine, "RcvStartCnt=")
                If msParam <> "" Then msRcvStartCnt = msParam
                msParam = ExtractParamValue(msLine, "RcvLength=")
                If msParam <> "" Then msRcvLength = msParam
                msParam = ExtractParamValue(msLine, "StartOffset=")
                If msParam <> "" Then msStOffset = msParam
                msParam = ExtractParamValue(msLine, "RcvEnd=")
                If msParam <> "" Then msRcvEnd = msParam
                msParam = ExtractParamValue(msLine, "EndOffset=")
                If msParam <> "" Then msEndOffset = msParam
                msParam = ExtractParamValue(msLine, "CheckSum=")
                If msParam <> "" Then msChkSum = msParam

                msParam = ExtractParamValue(msLine, "RdSPStartChar=")
                If msParam <> "" Then msSPReqStChar = msParam
                msParam = ExtractParamValue(msLine, "RdSPString=")
                If msParam <> "" Then msSPReqStr = msParam
                msParam = ExtractParamValue(msLine, "RdSPEndChar=")
                If msParam <> "" Then msSPReqEndChar = msParam
                msParam = ExtractParamValue(msLine, "RdSPTime=")
                If msParam <> "" Then msSPTimeout = msParam
                msParam = ExtractParamValue(msLine, "RdSPRecStart=")
                If msParam <> "" Then msSPRcvStart = msParam
                msParam = ExtractParamValue(msLine, "RdSPRecStartCnt=")
                If msParam <> "" Then msSPRcvStartCnt = msParam
                msParam = ExtractParamValue(msLine, "RdSPRecLength=")
                If msParam <> "" Then msSPRcvLength = msParam
                msParam = ExtractParamValue(msLine, "RdSPStOffset=")
                If msParam <> "" Then msSPStOffset = msParam
                msParam = ExtractParamValue(msLine, "RdSPRecEnd=")
                If msParam <> "" Then msSPRcvEnd = msParam
                msParam = ExtractParamValue(msLine, "RdSPEOffset=")
                If msParam <> "" Then msSPEndOffset = msParam
                msParam = ExtractParamValue(msLine, "RdSPChkSum=")
                If msParam <> "" Then msSPChkSum = msParam

                msParam = ExtractParamValue(msLine, "CmdStartChar=")
                If msParam <> "" Then msCmdStChar = msParam
                msParam = ExtractParamValue(msLine, "CmdString=")
                If msParam <> "" Then msCmdStr = msParam
                msParam = ExtractParamValue(msLine, "CmdFormat=")
                If msParam <> "" Then msCmdFormat = msParam
                msParam = ExtractParamValue(msLine, "CmdEndChar=")
                If msParam <> "" Then msCmdEndChar = msParam
                msParam = ExtractParamValue(msLine, "UpdateInterval=")
                If msParam <> "" Then msUpdateInterval = msParam

                msParam = ExtractParamValue(msLine, "ReqAddress=")
                If msParam <> "" Then msReqAddr = msParam
                msParam = ExtractParamValue(msLine, "ReqDataType=")
                If msParam <> "" Then msReqDataType = msParam
                msParam = ExtractParamValue(msLine, "IntDecimalPos=")
                If msParam <> "" Then msDecPos = msParam
                msParam = ExtractParamValue(msLine, "CmdAddress=")
                If msParam <> "" Then msCmdAddr = msParam
                msParam = ExtractParamValue(msLine, "CmdDataType=")
                If msParam <> "" Then msCmdDataType = msParam

                miPos = InStr(msParseParams, vbCr)
                If miPos > 0 Then
                    msLine = Left(msParseParams, miPos - 1)
                    msParseParams = Right(msParseParams, Len(msParseParams) - miPos)
                Else
                    msLine = Nothing
                End If
            Loop

            'Check for required items
            If msCommPort = "0" Then
                MsgBox("No comm port specified in serial config file.")
                Return
            End If
            If Not IsNumeric(msCommPort) Then
                MsgBox("The specified comm port is not numeric.")
                msCommPort = "0"
                Return
            End If
            If msCommSettings = "" Then
                MsgBox("No comm settings string specified in serial config file.")
                msCommPort = "0"
                Return
            End If

            'Parse Baud Rate
            miPos = InStr(msCommSettings, ",")
            ' CommSettings has the form baud,databits,stopbits,parity. For "9600,8,1,N": the first
            ' comma is at 5, giving baud "9600"; the second at 7, giving data bits Mid(s, 6, 1) =
            ' "8"; the third at 9, giving stop bits "1". A third comma is required even when
            ' parity is omitted.
            If miPos > 1 Then
                msParam = Left(msCommSettings, miPos - 1)
                If IsNumeric(msParam) Then
                    miBaud = msParam
                Else
                    MsgBox("Invalid baud rate in serial config file.")
                    msCommPort = "0"
                    Return
                End If
            Else
                MsgBox("Invalid baud rate in serial config file.")
                msCommPort = "0"
                Return
            End If
            'Parse Data Bits
            miPos2 = InStr(miPos + 1, msCommSettings, ",")
            If miPos2 > miPos + 1 Then
                msParam = Mid(msCommSettings, miPos + 1, miPos2 - miPos - 1)
                If IsNumeric(msParam) Then
                    miWordLen = msParam
                Else
                    MsgBox("Invalid data bits in serial config file.")
                    msCommPort = "0"
                    Return
                End If
            Else
                MsgBox("Invalid data bits in serial config file.")
                msCommPort = "0"
                Return
            End If
            'Parse Stop Bits
            miPos = InStr(miPos2 + 1, msCommSettings, ",")
            If miPos > miPos2 + 1 Then
                msParam = Mid(msCommSettings, miPos2 + 1, miPos - miPos2 - 1)
                If IsNumeric(msParam) Then
                    miPos2 = msParam
                    ' Any stop-bit count above 1 selects two stop bits; 1 or less selects one.
                    If miPos2 > 1 Then
                        meStopBits = StopBits.Two
                    Else
                        meStopBits = StopBits.One
                    End If
                Else
                    MsgBox("Invalid stop bits in serial config file.")
                    msCommPort = "0"
                    Return
                End If
            Else
                MsgBox("Invalid stop bits in serial config file.")
                msCommPort = "0"
                Return
            End If
            'Parse Parity
            If InStr(msCommSettings, "E") > 0 Then
                meParity = Parity.Even
            ElseIf InStr(msCommSettings, "O") > 0 Then
                meParity = Parity.Odd
            ElseIf InStr(msCommSettings, "M") > 0 Then
                meParity = Parity.Mark
            Else
                meParity = Parity.None
            End If
            'Verify protocol
            If msProtocol <> "ASCII" And msProtocol <> "Modbus" Then
                MsgBox("No valid protocol specified in serial config file.")
                msCommPort = "0"
                Return
            End If
        Catch Ex As Exception
            ' Any exception while reading or converting, including a missing file or an
            ' out-of-range number, marks the port as "0" and miRetries as 5.
            msCommPort = "0"
            miRetries = 5
            MsgBox("Error reading serial device configuration file.", , "Generic Serial Driver")
        End Try
    End Sub
    ''' <summary>
    ''' Takes the port from the manager for ports 1 to 99, converts the timing settings to integers
    ''' with defaults (200 ms read timeouts, 5 s update interval), then starts SerialCommThread. If
    ''' the manager returns Nothing the device is counted as failed and the method returns without
    ''' starting the thread.
    ''' </summary>
    Private Sub InitializeDevice()
        Dim iPort As Integer

        iPort = msCommPort
        If iPort > 0 And iPort < 100 Then
            moRS232 = moSerDevMgr.GetCommPortRef(msCommPort)
            If moRS232 Is Nothing Then
                MsgBox("Unable to open COM" & msCommPort & ".  It may be in use by another application.", , "Generic Serial Driver")
                miRetries = 5
                mfReadValue = 0
                Return
            End If
        End If
        If IsNumeric(msDeviceAddr) Then
            miDevAddr = msDeviceAddr
        Else
            miDevAddr = 0
        End If

        If IsNumeric(msTimeout) Then
            miTimeout = msTimeout
        Else
            miTimeout = 200
        End If

        If IsNumeric(msSPTimeout) Then
            miSPTimeout = msSPTimeout
        Else
            miSPTimeout = 200
        End If

        If IsNumeric(msUpdateInterval) Then
            miUpdateInterval = msUpdateInterval
        Else
            miUpdateInterval = 5
        End If

        ' The thread reads these fields directly, so every one of them is set before it starts.
        mtSerCommThrd = New System.Threading.Thread(AddressOf SerialCommThread)
        mtSerCommThrd.Start()
    End Sub
    ''' <summary>
    ''' Runs until CloseDevice clears mbSerCommFlag or while no port is held. Each pass has three
    ''' optional steps, each guarded by the manager's per-port mutex: send a pending command,
    ''' request and parse the value, request and parse the setpoint. Any exception in a pass counts
    ''' one failure, releases the mutex and starts the next pass without the update sleep.
    ''' </summary>
    Private Sub SerialCommThread()
        Dim baOutput() As Byte = Nothing
        Dim baInput() As Byte = Nothing
        Dim iCount As Integer
        Dim Ex As Exception
        Dim sInput As String
        Dim i As Integer

        mbSerCommFlag = True
        mbCommWasOpen = True
        ' Starting at 4 means one failed exchange reports a comm failure, while one good reply
        ' clears it.
        miRetries = 4
        Do While mbSerCommFlag And Not moRS232 Is Nothing
            If Not mbPauseCommThread Then
                Try

                    'Check for a command first
                    If mbCmdFlag Then
                        ' The flag is cleared before building, so a SendCmd arriving during the
                        ' send raises it again for the next pass.
                        mbCmdFlag = False
                        'Build command string and send it 
                        If msProtocol = "ASCII" Then
                            msWorkingString = msCmdStr
                        ElseIf msProtocol = "Modbus" Then
                            msWorkingString = msCmdAddr
                        End If
                        ' An empty CmdString (or CmdAddress for Modbus) means the device takes no
                        ' commands, so the flag is just dropped.
                        If msWorkingString <> "" Then
                            If msProtocol = "ASCII" Then
                                baOutput = BuildCommandString()
                            ElseIf msProtocol = "Modbus" Then
                                baOutput = BuildModbusCommand()
                            End If
                            If (msProtocol = "ASCII" Or msProtocol = "Modbus") And Not baOutput Is Nothing Then
                                ' If the mutex is not granted the step is skipped without counting
                                ' a failure.
                                If moSerDevMgr.WaitForCommMutex(msCommPort) Then
                                    Try
                                        ' Each exchange closes the port, applies this device's
                                        ' settings and reopens it, so settings left by any other
                                        ' holder of the same port object do not carry over. Close
                                        ' sits in its own Try so a failure there does not abort
                                        ' the exchange.
                                        moRS232.Close()
                                    Catch Ex
                                    End Try
                                    moRS232.BaudRate = miBaud
                                    moRS232.DataBits = miWordLen
                                    moRS232.Parity = meParity
                                    moRS232.StopBits = meStopBits
                                    moRS232.Open()

                                    ' Raised only on the transition from open to failing; the
                                    ' Catch at the end of the pass counts it and releases the
                                    ' mutex.
                                    If Not moRS232.IsOpen Then
                                        If mbCommWasOpen Then
                                            mbCommWasOpen = False
                                            Throw New System.ApplicationException("Unable to open Comm " & msCommPort)
                                        End If
                                    Else
                                        mbCommWasOpen = True
                                    End If
                                    EmptyReceiveBuffer(moRS232) 'Empty the read buffer

                                    ' ASCII frames go out one byte at a time with CharSpace ms
                                    ' before each byte, so a 10-byte frame at 20 ms takes at least
                                    ' 200 ms plus the 100 ms pause below.
                                    If miCharSpace = 0 Or msProtocol = "Modbus" Then
                                        'Send the entire array of bytes
                                        moRS232.Write(baOutput, 0, UBound(baOutput) + 1)
                                    Else
                                        'Send the array of bytes, one at a time
                                        For i = 0 To UBound(baOutput)
                                            Sleep(miCharSpace)
                                            moRS232.Write(baOutput, i, 1)
                                        Next
                                    End If
                                    Sleep(100) 'Give time for last characters to send
                                    ' The command step reads no reply and leaves the port open;
                                    ' the next exchange closes it, reopens it and empties the
                                    ' receive buffer before sending.
                                    moSerDevMgr.ReleaseCommMutex(msCommPort)
                                End If
                            End If
                        End If
                    End If

                    'Now, request the current value
                    If msProtocol = "ASCII" Then
                        msWorkingString = msReqStr
                    ElseIf msProtocol = "Modbus" Then
                        msWorkingString = msReqAddr
                    End If
                    ' Cleared so the Nothing test below cannot pick up the command frame built
                    ' earlier in this pass.
                    baOutput = Nothing
                    If msWorkingString <> "" Then
                        'Build the command string to be sent
                        If msProtocol = "ASCII" Then
                            baOutput = BuildRequestString()  'Build the request string
                        ElseIf msProtocol = "Modbus" Then
                            baOutput = BuildModbusRequest() 'Build the request string
                        End If

                        If (msProtocol = "ASCII" Or msProtocol = "Modbus") And Not baOutput Is Nothing Then
                            If moSerDevMgr.WaitForCommMutex(msCommPort) Then
                                Try
                                    moRS232.Close()
                                Catch Ex
                                End Try
                                moRS232.BaudRate = miBaud
                                moRS232.DataBits = miWordLen
                                moRS232.Parity = meParity
                                moRS232.StopBits = meStopBits
                                moRS232.Open()

                                If Not moRS232.IsOpen Then
                                    If mbCommWasOpen Then
                                        mbCommWasOpen = False
                                        Throw New System.ApplicationException("Unable to open Comm " & msCommPort)
                                    End If
                                Else
                                    mbCommWasOpen = True
                                End If

                                ' The value request uses the Timeout= setting for both directions;
                                ' the setpoint step below uses RdSPTime instead.
                                moRS232.ReadTimeout = miTimeout
                                moRS232.WriteTimeout = miTimeout
                                EmptyReceiveBuffer(moRS232) ' Empty the receive buffer
                                If miCharSpace = 0 Or msProtocol = "Modbus" Then
                                    'Send the entire array of bytes
                                    moRS232.Write(baOutput, 0, UBound(baOutput) + 1)
                                Else
                                    'Send the array of bytes, one at a time
                                    For i = 0 To UBound(baOutput)
                                        Sleep(miCharSpace)
                                        moRS232.Write(baOutput, i, 1)
                                    Next
                                End If
                                Sleep(100) 'Give time for last characters to send

                                ' For Modbus this branch is always taken, since BuildModbusRequest
                                ' sets msRcvLength to 7 or 9. A silent device makes Read throw a
                                ' TimeoutException, which the Catch at the end of the pass counts
                                ' as one failure. Read returns what has arrived, so it is called
                                ' until the whole length is in.
                                If IsNumeric(msRcvLength) Then
                                    ReDim baInput(CInt(msRcvLength - 1))
                                    iCount = 0
                                    Do While iCount < CInt(msRcvLength)
                                        iCount += moRS232.Read(baInput, iCount, CInt(msRcvLength) - iCount)
                                    Loop
                                Else
                                    'Read the response (if any)
                                    Sleep(miTimeout)
                                    sInput = moRS232.ReadExisting()
                                    If Len(sInput) > 0 Then
                                        ReDim baInput(Len(sInput) - 1)
                                        For iCount = 0 To Len(sInput) - 1
                                            baInput(iCount) = Asc(Mid(sInput, iCount + 1, 1))
                                        Next
                                    End If
                                End If

                                ' Closed and released before parsing, so the port is not held
                                ' while the reply is processed.
                                Try
                                    moRS232.Close()
                                Catch Ex
                                End Try
                                moSerDevMgr.ReleaseCommMutex(msCommPort)

                                'Process response
                                If msProtocol = "ASCII" Then
                                    ' baInput is Nothing here only when ReadExisting returned
                                    ' nothing, since a fixed-length read either fills the buffer
                                    ' or throws. No reply counts a failure, and at the cap of 5
                                    ' the value is zeroed.
                                    If Not baInput Is Nothing Then
                                        ProcessResponseString(baInput)
                                        baInput = Nothing
                                    Else
                                        miRetries = miRetries + 1
                                        If miRetries > 5 Then
                                            miRetries = 5
                                            mfReadValue = 0
                                        End If
                                    End If
                                ElseIf msProtocol = "Modbus" Then
                                    If Not baInput Is Nothing Then
                                        ProcessModbusResponse(baInput)
                                        baInput = Nothing
                                    Else
                                        miRetries = miRetries + 1
                                        If miRetries > 5 Then
                                            miRetries = 5
                                            mfReadValue = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'Now, request the current setpoint
                    Sleep(50)
                    If msProtocol = "ASCII" Then
                        msWorkingString = msSPReqStr
                    ElseIf msProtocol = "Modbus" Then
                        ' Modbus reads the setpoint back from the command register with
                        ' CmdDataType, so a device without CmdAddress skips this step.
                        msWorkingString = msCmdAddr
                    End If
                    baOutput = Nothing
                    If msWorkingString <> "" Then
                        'Build the command string to be sent
                        If msProtocol = "ASCII" Then
                            baOutput = BuildSPRequestString()  'Build the request string
                        ElseIf msProtocol = "Modbus" Then
                            baOutput = BuildModbusSPRequest() 'Build the request string
                            miDelayTime = 0
                        Else
                            miDelayTime = 0
                        End If

                        If (msProtocol = "ASCII" Or msProtocol = "Modbus") And Not baOutput Is Nothing Then
                            If moSerDevMgr.WaitForCommMutex(msCommPort) Then
                                Try
                                    moRS232.Close()
                                Catch Ex
                                End Try
                                moRS232.BaudRate = miBaud
                                moRS232.DataBits = miWordLen
                                moRS232.Parity = meParity
                                moRS232.StopBits = meStopBits
                                moRS232.Open()

                                If Not moRS232.IsOpen Then
                                    If mbCommWasOpen Then
                                        mbCommWasOpen = False
                                        Throw New System.ApplicationException("Unable to open Comm " & msCommPort)
                                    End If
                                Else
                                    mbCommWasOpen = True
                                End If
                                ' The setpoint exchange uses its own RdSPTime timeout; for Modbus,
                                ' BuildModbusSPRequest has just set msSPRcvLength to 7 or 9.
                                moRS232.ReadTimeout = miSPTimeout
                                moRS232.WriteTimeout = miSPTimeout
                                EmptyReceiveBuffer(moRS232) ' Empty the receive buffer
                                If miCharSpace = 0 Or msProtocol = "Modbus" Then
                                    'Send the entire array of bytes
                                    moRS232.Write(baOutput, 0, UBound(baOutput) + 1)
                                Else
                                    'Send the array of bytes, one at a time
                                    For i = 0 To UBound(baOutput)
                                        Sleep(miCharSpace)
                                        moRS232.Write(baOutput, i, 1)
                                    Next
                                End If
                                Sleep(100) 'Give time for last characters to send

                                If IsNumeric(msSPRcvLength) Then
                                    ReDim baInput(CInt(msSPRcvLength - 1))
                                    iCount = 0
                                    Do While iCount < CInt(msSPRcvLength)
                                        iCount += moRS232.Read(baInput, iCount, CInt(msSPRcvLength) - iCount)
                                    Loop
                                Else
                                    'Read the response (if any)
                                    Sleep(miSPTimeout)
                                    sInput = moRS232.ReadExisting()
                                    If Len(sInput) > 0 Then
                                        ReDim baInput(Len(sInput) - 1)
                                        For iCount = 0 To Len(sInput) - 1
                                            baInput(iCount) = Asc(Mid(sInput, iCount + 1, 1))
                                        Next
                                    End If
                                End If

                                Try
                                    moRS232.Close()
                                Catch Ex
                                End Try
                                moSerDevMgr.ReleaseCommMutex(msCommPort)

                                'Process response
                                If msProtocol = "ASCII" Then
                                    ' Same failure handling as the value step; a failed ASCII
                                    ' setpoint read zeroes mfSPValue once the count is capped.
                                    If Not baInput Is Nothing Then
                                        ProcessSPResponseString(baInput)
                                        baInput = Nothing
                                    Else
                                        miRetries = miRetries + 1
                                        If miRetries > 5 Then
                                            miRetries = 5
                                            mfSPValue = 0
                                        End If
                                    End If
                                ElseIf msProtocol = "Modbus" Then
                                    If Not baInput Is Nothing Then
                                        ProcessModbusSPResponse(baInput)
                                        baInput = Nothing
                                    Else
                                        miRetries = miRetries + 1
                                        If miRetries > 5 Then
                                            miRetries = 5
                                            mfReadValue = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Sleeps UpdateInterval seconds, e.g. 5000 ms for the default of 5; a command
                    ' queued now waits for the next pass.
                    Sleep(miUpdateInterval * 1000)
                Catch Ex
                    ' Any exception, such as a read timeout, a port that will not open or a
                    ' non-numeric Modbus address, counts one failure. The mutex release is
                    ' attempted in its own Try because the exception may have come before the
                    ' mutex was taken or after it was released.
                    miRetries = miRetries + 1
                    If miRetries > 5 Then
                        miRetries = 5
                        mfReadValue = 0
                    End If
                    Try
                        moSerDevMgr.ReleaseCommMutex(msCommPort)
                    Catch
                    End Try
                End Try
            Else
                ' Paused: no traffic, and the flag is checked again in one second.
                Sleep(1000)
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Builds an ASCII command frame: start character(s), the CmdString template expanded by
    ''' AssembleString, the formatted command value unless the template set a DLY, then end
    ''' character(s). The frame is assembled in a 256-byte buffer, so a longer frame throws and the
    ''' polling loop counts a failure; the buffer is then trimmed to the bytes used.
    ''' </summary>
    Private Function BuildCommandString() As Byte()
        Dim baInput(255) As Byte
        Dim iCount As Integer
        Dim sCommString As String
        Dim msTemp As String

        'Process the command start characters
        If UCase(msCmdStChar) = "LF" Then
            baInput(0) = &HA
            iCount = 1
        ElseIf UCase(msCmdStChar) = "CR" Then
            baInput(0) = &HD
            iCount = 1
        ElseIf UCase(msCmdStChar) = "LFCR" Then
            baInput(0) = &HA
            baInput(1) = &HD
            iCount = 2
        ElseIf UCase(msCmdStChar) = "CRLF" Then
            baInput(0) = &HD
            baInput(1) = &HA
            iCount = 2
        ElseIf UCase(msCmdStChar) = "TAB" Then
            baInput(0) = &H9
            iCount = 1
        ElseIf UCase(msCmdStChar) = "STX" Then
            baInput(0) = &H2
            iCount = 1
        ElseIf UCase(msCmdStChar) = "ETX" Then
            baInput(0) = &H3
            iCount = 1
        ElseIf UCase(msCmdStChar) = "ACK" Then
            baInput(0) = &H6
            iCount = 1
        ElseIf UCase(msCmdStChar) = "NAK" Then
            baInput(0) = &H15
            iCount = 1
        ElseIf Left(msCmdStChar, 1) = """" Then
            baInput(0) = Asc(Mid(msCmdStChar, 2, 1))
            iCount = 1
        ElseIf IsNumeric(msCmdStChar) Then
            baInput(0) = msCmdStChar
            iCount = 1
        End If

        'Process command string
        sCommString = AssembleString()
        For i = 1 To Len(sCommString)
            baInput(iCount + i - 1) = Asc(Mid(sCommString, i, 1))
        Next
        iCount = iCount + Len(sCommString)

        'Add the value to be sent
        If miDelayTime = 0 Then
            ' An empty CmdFormat uses the default Single-to-String conversion; otherwise VB Format
            ' applies, e.g. 1234 with "00000" gives "01234".
            If msCmdFormat = "" Then
                msTemp = mfCmdValue
            Else
                msTemp = Format(mfCmdValue, msCmdFormat)
            End If
            For i = 1 To Len(msTemp)
                baInput(iCount - 1 + i) = Asc(Mid(msTemp, i, 1))
            Next
            iCount = iCount + Len(msTemp)
        End If

        'Process the command end characters
        If msCmdEndChar = "LF" Then
            baInput(iCount) = &HA
            iCount = iCount + 1
        ElseIf msCmdEndChar = "CR" Then
            baInput(iCount) = &HD
            iCount = iCount + 1
        ElseIf msCmdEndChar = "LFCR" Then
            baInput(iCount) = &HA
            baInput(iCount + 1) = &HD
            iCount = iCount + 2
        ElseIf msCmdEndChar = "CRLF" Then
            baInput(iCount) = &HD
            baInput(iCount + 1) = &HA
            iCount = iCount + 2
        ElseIf UCase(msCmdEndChar) = "TAB" Then
            baInput(iCount) = &H9
            iCount = iCount + 1
        ElseIf UCase(msCmdEndChar) = "STX" Then
            baInput(iCount) = &H2
            iCount = iCount + 1
        ElseIf UCase(msCmdEndChar) = "ETX" Then
            baInput(iCount) = &H3
            iCount = iCount + 1
        ElseIf UCase(msCmdEndChar) = "ACK" Then
            baInput(iCount) = &H6
            iCount = iCount + 1
        ElseIf UCase(msCmdEndChar) = "NAK" Then
            baInput(iCount) = &H15
            iCount = iCount + 1
        ElseIf Left(msCmdEndChar, 1) = """" Then
            baInput(iCount) = Asc(Mid(msCmdEndChar, 2, 1))
            iCount = iCount + 1
        ElseIf IsNumeric(msCmdEndChar) Then
            baInput(iCount) = msCmdEndChar
            iCount = iCount + 1
        End If

        ' Trims to the bytes written; if nothing was written this yields an empty array rather
        ' than Nothing, unlike the request builders.
        ReDim Preserve baInput(iCount - 1)
        Return baInput
    End Function
    ''' <summary>
    ''' Renders bytes as hex separated by spaces with no zero padding, e.g. {1, 171} gives "1 AB ";
    ''' Nothing gives an empty string.
    ''' </summary>
    Private Function ByteArrayToHexStr(ByVal baInput() As Byte) As String
        Dim BuildStr As String = ""
        If baInput Is Nothing Then
            Return BuildStr
        End If
        For i = 0 To UBound(baInput)
            BuildStr = BuildStr & Hex(baInput(i)) & " "
        Next
        Return BuildStr
    End Function
    ''' <summary>
    ''' Cuts the value out of an ASCII reply into mfReadValue. The start is the nth RcvStart
    ''' character (RcvStartCnt), a 1-based column when RcvStart is numeric, or 0, shifted by
    ''' StartOffset. The end is the first RcvEnd character after the start, a 1-based column of the
    ''' whole reply, or the last byte, shifted by EndOffset. Bytes from start to end inclusive must
    ''' pass IsNumeric; success clears miRetries and each failure adds one without the loop's cap.
    ''' </summary>
    Private Sub ProcessResponseString(ByVal Resp() As Byte)
        Dim iEndPos As Integer
        Dim iValue As Integer
        Dim msValue As String
        Dim iStPos As Integer
        Dim iCount As Integer
        Dim baTemp() As Byte = Nothing

        ' A quoted value uses the one character after the quote; CR, LF and TAB name control
        ' characters and are matched case-sensitively. The position found points at the start
        ' character itself.
        If Left(msRcvStart, 1) = """" Then
            iValue = Asc(Mid(msRcvStart, 2, 1))
            iStPos = FindStartPos(Resp, iValue, msRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msRcvStart = "CR" Then
            iValue = &HD
            iStPos = FindStartPos(Resp, iValue, msRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msRcvStart = "LF" Then
            iValue = &HA
            iStPos = FindStartPos(Resp, iValue, msRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msRcvStart = "TAB" Then
            iValue = &H9
            iStPos = FindStartPos(Resp, iValue, msRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf IsNumeric(msRcvStart) Then
            iStPos = CInt(msRcvStart) - 1
        Else
            iStPos = 0
        End If

        'Check to see if an offset is specified
        If IsNumeric(msStOffset) Then
            iStPos = iStPos + CInt(msStOffset)
        End If
        If iStPos < 0 Then
            iStPos = 0
        End If

        'Copy array starting at correct position
        If iStPos <= UBound(Resp) Then
            ReDim baTemp(UBound(Resp) - iStPos)
            For i = 0 To UBound(Resp) - iStPos
                baTemp(i) = Resp(iStPos + i)
            Next
        End If

        'Find end of string
        If Left(msRcvEnd, 1) = """" Then
            iValue = Asc(Mid(msRcvEnd, 2, 1))
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msRcvEnd = "CR" Then
            iValue = &HD
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msRcvEnd = "LF" Then
            iValue = &HA
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msRcvEnd = "TAB" Then
            iValue = &H9
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf IsNumeric(msRcvEnd) Then
            ' A numeric RcvEnd is a 1-based column of the whole reply, converted into baTemp by
            ' subtracting the start: RcvStart=3 and RcvEnd=6 give start index 2 and end 6 - 2 - 1
            ' = 3, i.e. reply columns 3 to 6.
            iEndPos = CInt(msRcvEnd) - iStPos - 1
        Else
            iEndPos = UBound(baTemp)
        End If

        'Check for end offset
        If IsNumeric(msEndOffset) Then
            iEndPos = iEndPos + CInt(msEndOffset)
        End If
        ' The end is clamped to the last byte, but a negative end is counted as a failure rather
        ' than clamped.
        If iEndPos > UBound(baTemp) Then
            iEndPos = UBound(baTemp)
        End If
        If iEndPos < 0 Then  'End position not valid
            miRetries = miRetries + 1
            Return
        End If

        'Convert array to a value
        msValue = ""
        For iCount = 0 To iEndPos
            msValue = msValue & Chr(baTemp(iCount))
        Next

        ' IsNumeric decides success; the implicit conversion then stores the number as a Single.
        If IsNumeric(msValue) Then
            mfReadValue = msValue
            miRetries = 0
        Else
            miRetries = miRetries + 1
        End If
    End Sub
    ''' <summary>
    ''' Same extraction rules as ProcessResponseString, driven by the RdSP settings and storing into
    ''' mfSPValue; the worked example there applies unchanged.
    ''' </summary>
    Private Sub ProcessSPResponseString(ByVal Resp() As Byte)
        Dim iEndPos As Integer
        Dim iValue As Integer
        Dim msValue As String
        Dim iStPos As Integer
        Dim iCount As Integer
        Dim baTemp() As Byte = Nothing

        If Left(msSPRcvStart, 1) = """" Then
            iValue = Asc(Mid(msSPRcvStart, 2, 1))
            iStPos = FindStartPos(Resp, iValue, msSPRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msSPRcvStart = "CR" Then
            iValue = &HD
            iStPos = FindStartPos(Resp, iValue, msSPRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msSPRcvStart = "LF" Then
            iValue = &HA
            iStPos = FindStartPos(Resp, iValue, msSPRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msSPRcvStart = "TAB" Then
            iValue = &H9
            iStPos = FindStartPos(Resp, iValue, msSPRcvStartCnt)
            If iStPos = -1 Then  'Start character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf IsNumeric(msSPRcvStart) Then
            iStPos = CInt(msSPRcvStart) - 1
        Else
            iStPos = 0
        End If

        'Check to see if an offset is specified
        If IsNumeric(msSPStOffset) Then
            iStPos = iStPos + CInt(msSPStOffset)
        End If
        If iStPos < 0 Then
            iStPos = 0
        End If

        'Copy array starting at correct position
        If iStPos <= UBound(Resp) Then
            ReDim baTemp(UBound(Resp) - iStPos)
            For i = 0 To UBound(Resp) - iStPos
                baTemp(i) = Resp(iStPos + i)
            Next
        End If

        'Find end of string
        If Left(msSPRcvEnd, 1) = """" Then
            iValue = Asc(Mid(msSPRcvEnd, 2, 1))
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msSPRcvEnd = "CR" Then
            iValue = &HD
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msSPRcvEnd = "LF" Then
            iValue = &HA
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf msSPRcvEnd = "TAB" Then
            iValue = &H9
            iEndPos = FindEndPos(baTemp, iValue)
            If iEndPos = -1 Then  'End character not in buffer, do something with miRetries
                miRetries = miRetries + 1
                Return
            End If
        ElseIf IsNumeric(msSPRcvEnd) Then
            iEndPos = CInt(msSPRcvEnd) - iStPos - 1
        Else
            iEndPos = UBound(baTemp)
        End If

        'Check for end offset
        If IsNumeric(msSPEndOffset) Then
            iEndPos = iEndPos + CInt(msSPEndOffset)
        End If
        If iEndPos > UBound(baTemp) Then
            iEndPos = UBound(baTemp)
        End If
        If iEndPos < 0 Then  'End position not valid
            miRetries = miRetries + 1
            Return
        End If

        'Convert array to a value
        msValue = ""
        For iCount = 0 To iEndPos
            msValue = msValue & Chr(baTemp(iCount))
        Next

        If IsNumeric(msValue) Then
            mfSPValue = msValue
            miRetries = 0
        Else
            miRetries = miRetries + 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the nth occurrence of Value, with n taken from StartCnt (RcvStartCnt or
    ''' RdSPRecStartCnt) and raised to at least 1. Returns -1 when there are fewer occurrences or no
    ''' reply. Example: n=2 in "a,b,c" for "," gives 3.
    ''' </summary>
    Private Function FindStartPos(ByVal Resp() As Byte, ByVal Value As Integer, ByVal StartCnt As String) As Integer
        Dim iMatchCount As Integer
        Dim i As Integer
        Dim iRetVal As Integer = -1
        If Resp Is Nothing Then Return iRetVal
        If IsNumeric(StartCnt) Then 'Search for the nth occurence of start character
            iMatchCount = StartCnt
            If iMatchCount < 1 Then
                iMatchCount = 1
            End If
        Else
            iMatchCount = 1
        End If

        For i = 0 To UBound(Resp)
            If Resp(i) = Value Then
                iMatchCount = iMatchCount - 1
                If iMatchCount < 1 Then 'Matched number of occurences of start character
                    iRetVal = i
                    Exit For
                End If
            End If
        Next i

        Return iRetVal
    End Function
    ''' <summary>
    ''' Returns the index of the first byte equal to Value, or -1 when there is none or Resp is
    ''' Nothing; e.g. CR in "12.5" plus CR gives 4.
    ''' </summary>
    Private Function FindEndPos(ByVal Resp() As Byte, ByVal Value As Integer) As Integer
        Dim i As Integer
        Dim iRetVal As Integer = -1
        If Resp Is Nothing Then Return iRetVal
        For i = 0 To UBound(Resp)
            If Resp(i) = Value Then
                iRetVal = i
                Exit For
            End If
        Next i

        Return iRetVal
    End Function
    ''' <summary>
    ''' Expands the template in msWorkingString into the text to send. Text in double quotes is
    ''' copied as is, and an empty pair "" yields one quote character. Outside quotes, characters
    ''' build up a token: CR, LF, TAB, STX, ETX, ACK and NAK in any case add that control character,
    ''' a space or &amp; discards the token, and other text is dropped. So "RD"CR gives RD plus CR,
    ''' but RDCR gives nothing, because tokens must be separated. DLY switches to reading a delay.
    ''' </summary>
    Private Function AssembleString() As String
        Dim bInPos As Boolean = False
        Dim iLtrCount As Integer = -1
        Dim sInput As String
        Dim i As Integer
        Dim sValue As String = ""
        Dim sTemp As String = ""
        Dim bInDly As Boolean = False

        For i = 1 To Len(msWorkingString)
            sInput = Mid(msWorkingString, i, 1)

            ' After DLY, spaces are skipped and digits collected; the first other character ends
            ' expansion there: the digits become miDelayTime, the unread part from that character
            ' on stays in msWorkingString, and only the text before DLY is returned. For "W"DLY 50
            ' "V" the result is W, miDelayTime is 50 and msWorkingString becomes the remainder
            ' starting with the space before "V". A non-digit before any digit sets the delay to
            ' 0.
            If bInDly Then

                If IsNumeric(sInput) Then
                    sTemp = sTemp & sInput
                Else
                    If sTemp <> "" Then
                        miDelayTime = sTemp
                        msWorkingString = Right(msWorkingString, Len(msWorkingString) - i + 1)
                        Return sValue
                    ElseIf sInput <> " " Then
                        miDelayTime = 0
                        msWorkingString = Right(msWorkingString, Len(msWorkingString) - i + 1)
                        Return sValue
                    End If
                End If

            ElseIf sInput = """" Then
                ' iLtrCount is -1 outside quotes and otherwise the number of characters copied
                ' since the opening quote.
                If iLtrCount = -1 Then
                    iLtrCount = 0
                ElseIf iLtrCount = 0 Then
                    sValue = sValue & """"
                    iLtrCount = -1
                Else
                    iLtrCount = -1
                End If
                sTemp = ""
            ElseIf iLtrCount >= 0 Then  'character found
                'add it to the string and bump the counter
                sValue = sValue & sInput
                iLtrCount = iLtrCount + 1
            Else
                sTemp = sTemp & sInput
                If UCase(sTemp) = "CR" Then
                    sValue = sValue & vbCr
                    sTemp = ""
                ElseIf UCase(sTemp) = "LF" Then
                    sValue = sValue & vbLf
                    sTemp = ""
                ElseIf UCase(sTemp) = "TAB" Then
                    sValue = sValue & vbTab
                    sTemp = ""
                ElseIf UCase(sTemp) = "STX" Then
                    sValue = sValue & Chr(2)
                    sTemp = ""
                ElseIf UCase(sTemp) = "ETX" Then
                    sValue = sValue & Chr(3)
                    sTemp = ""
                ElseIf UCase(sTemp) = "ACK" Then
                    sValue = sValue & Chr(6)
                    sTemp = ""
                ElseIf UCase(sTemp) = "NAK" Then
                    sValue = sValue & Chr(21)
                    sTemp = ""
                ElseIf UCase(sTemp) = "DLY" Then
                    sTemp = ""
                    bInDly = True
                ElseIf sInput = " " Then
                    sTemp = ""
                ElseIf sInput = "&" Then
                    sTemp = ""
                End If
            End If
        Next
        ' Reached only when the template runs out, so a DLY number at the very end, with nothing
        ' after it, leaves the delay at 0.
        miDelayTime = 0
        Return sValue
    End Function
    ''' <summary>
    ''' Builds the ASCII value request from ReqStartChar, the ReqString template and ReqEndChar,
    ''' with the same tokens and case rules as BuildCommandString but no value. Returns Nothing when
    ''' no byte was written, which makes the polling loop skip the exchange; frames over 256 bytes
    ''' throw and count as a failure.
    ''' </summary>
    Private Function BuildRequestString() As Byte()
        Dim baInput(255) As Byte
        Dim iCount As Integer
        Dim sCommString As String

        'Process the command start characters
        If UCase(msReqStChar) = "LF" Then
            baInput(0) = &HA
            iCount = 1
        ElseIf UCase(msReqStChar) = "CR" Then
            baInput(0) = &HD
            iCount = 1
        ElseIf UCase(msReqStChar) = "LFCR" Then
            baInput(0) = &HA
            baInput(1) = &HD
            iCount = 2
        ElseIf UCase(msReqStChar) = "CRLF" Then
            baInput(0) = &HD
            baInput(1) = &HA
            iCount = 2
        ElseIf UCase(msReqStChar) = "TAB" Then
            baInput(0) = &H9
            iCount = 1
        ElseIf UCase(msReqStChar) = "STX" Then
            baInput(0) = &H2
            iCount = 1
        ElseIf UCase(msReqStChar) = "ETX" Then
            baInput(0) = &H3
            iCount = 1
        ElseIf UCase(msReqStChar) = "ACK" Then
            baInput(0) = &H6
            iCount = 1
        ElseIf UCase(msReqStChar) = "NAK" Then
            baInput(0) = &H15
            iCount = 1
        ElseIf Left(msReqStChar, 1) = """" Then
            baInput(0) = Asc(Mid(msReqStChar, 2, 1))
            iCount = 1
        ElseIf IsNumeric(msReqStChar) Then
            baInput(0) = msReqStChar
            iCount = 1
        End If

        'Process command string
        sCommString = AssembleString()
        For i = 1 To Len(sCommString)
            baInput(iCount + i - 1) = Asc(Mid(sCommString, i, 1))
        Next
        iCount = iCount + Len(sCommString)

        'Process the command end characters
        If msReqEndChar = "LF" Then
            baInput(iCount) = &HA
            iCount = iCount + 1
        ElseIf msReqEndChar = "CR" Then
            baInput(iCount) = &HD
            iCount = iCount + 1
        ElseIf msReqEndChar = "LFCR" Then
            baInput(iCount) = &HA
            baInput(iCount + 1) = &HD
            iCount = iCount + 2
        ElseIf msReqEndChar = "CRLF" Then
            baInput(iCount) = &HD
            baInput(iCount + 1) = &HA
            iCount = iCount + 2
        ElseIf UCase(msReqEndChar) = "TAB" Then
            baInput(iCount) = &H9
            iCount = iCount + 1
        ElseIf UCase(msReqEndChar) = "STX" Then
            baInput(iCount) = &H2
            iCount = iCount + 1
        ElseIf UCase(msReqEndChar) = "ETX" Then
            baInput(iCount) = &H3
            iCount = iCount + 1
        ElseIf UCase(msReqEndChar) = "ACK" Then
            baInput(iCount) = &H6
            iCount = iCount + 1
        ElseIf UCase(msReqEndChar) = "NAK" Then
            baInput(iCount) = &H15
            iCount = iCount + 1
        ElseIf Left(msReqEndChar, 1) = """" Then
            baInput(iCount) = Asc(Mid(msReqEndChar, 2, 1))
            iCount = iCount + 1
        ElseIf IsNumeric(msReqEndChar) Then
            baInput(iCount) = msReqEndChar
            iCount = iCount + 1
        End If

        If iCount > 0 Then
            ReDim Preserve baInput(iCount - 1)
            Return baInput
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Same as BuildRequestString, using the RdSPStartChar, RdSPString and RdSPEndChar settings.
    ''' </summary>
    Private Function BuildSPRequestString() As Byte()
        Dim baInput(255) As Byte
        Dim iCount As Integer
        Dim sCommString As String

        'Process the command start characters
        If UCase(msSPReqStChar) = "LF" Then
            baInput(0) = &HA
            iCount = 1
        ElseIf UCase(msSPReqStChar) = "CR" Then
            baInput(0) = &HD
            iCount = 1
        ElseIf UCase(msSPReqStChar) = "LFCR" Then
            baInput(0) = &HA
            baInput(1) = &HD
            iCount = 2
        ElseIf UCase(msSPReqStChar) = "CRLF" Then
            baInput(0) = &HD
            baInput(1) = &HA
            iCount = 2
        ElseIf UCase(msSPReqStChar) = "TAB" Then
            baInput(0) = &H9
            iCount = 1
        ElseIf UCase(msSPReqStChar) = "STX" Then
            baInput(0) = &H2
            iCount = 1
        ElseIf UCase(msSPReqStChar) = "ETX" Then
            baInput(0) = &H3
            iCount = 1
        ElseIf UCase(msSPReqStChar) = "ACK" Then
            baInput(0) = &H6
            iCount = 1
        ElseIf UCase(msSPReqStChar) = "NAK" Then
            baInput(0) = &H15
            iCount = 1
        ElseIf Left(msSPReqStChar, 1) = """" Then
            baInput(0) = Asc(Mid(msSPReqStChar, 2, 1))
            iCount = 1
        ElseIf IsNumeric(msSPReqStChar) Then
            baInput(0) = msSPReqStChar
            iCount = 1
        End If

        'Process command string
        sCommString = AssembleString()
        For i = 1 To Len(sCommString)
            baInput(iCount + i - 1) = Asc(Mid(sCommString, i, 1))
        Next
        iCount = iCount + Len(sCommString)

        'Process the command end characters
        If msSPReqEndChar = "LF" Then
            baInput(iCount) = &HA
            iCount = iCount + 1
        ElseIf msSPReqEndChar = "CR" Then
            baInput(iCount) = &HD
            iCount = iCount + 1
        ElseIf msSPReqEndChar = "LFCR" Then
            baInput(iCount) = &HA
            baInput(iCount + 1) = &HD
            iCount = iCount + 2
        ElseIf msSPReqEndChar = "CRLF" Then
            baInput(iCount) = &HD
            baInput(iCount + 1) = &HA
            iCount = iCount + 2
        ElseIf UCase(msSPReqEndChar) = "TAB" Then
            baInput(iCount) = &H9
            iCount = iCount + 1
        ElseIf UCase(msSPReqEndChar) = "STX" Then
            baInput(iCount) = &H2
            iCount = iCount + 1
        ElseIf UCase(msSPReqEndChar) = "ETX" Then
            baInput(iCount) = &H3
            iCount = iCount + 1
        ElseIf UCase(msSPReqEndChar) = "ACK" Then
            baInput(iCount) = &H6
            iCount = iCount + 1
        ElseIf UCase(msSPReqEndChar) = "NAK" Then
            baInput(iCount) = &H15
            iCount = iCount + 1
        ElseIf Left(msSPReqEndChar, 1) = """" Then
            baInput(iCount) = Asc(Mid(msSPReqEndChar, 2, 1))
            iCount = iCount + 1
        ElseIf IsNumeric(msSPReqEndChar) Then
            baInput(iCount) = msSPReqEndChar
            iCount = iCount + 1
        End If

        If iCount > 0 Then
            ReDim Preserve baInput(iCount - 1)
            Return baInput
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Builds a Modbus write of mfCmdValue to CmdAddress. FLOAT, SINGLE and LONG use two registers
    ''' in one function 16 frame of 13 bytes: address, 0x10, register, count 2, byte count 4, high
    ''' word, low word, check bytes. Other types use one function 6 frame of 8 bytes: address, 6,
    ''' register, value, check bytes. A non-numeric address throws and the polling loop counts a
    ''' failure.
    ''' </summary>
    Private Function BuildModbusCommand() As Byte()
        Dim baCRC(1) As Byte
        Dim baOutput() As Byte
        Dim intWords As Integer
        Dim iAddress As Integer
        Dim fValue As Single
        Dim iLongValue As Integer
        Dim usValch(1) As UInt16

        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msCmdAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If

        'Separate commanded float value into 2 ushorts (intels other way)

        If UCase(msCmdDataType) = "FLOAT" Then
            intWords = 2
            fValue = mfCmdValue
            CpySngToInt(usValch(0), fValue, 4)
        ElseIf UCase(msCmdDataType) = "SINGLE" Then
            intWords = 2
            fValue = mfCmdValue
            CpySngToInt(usValch(0), fValue, 4)
        ElseIf UCase(msCmdDataType) = "LONG" Then
            intWords = 2
            iLongValue = mfCmdValue
            usValch(0) = iLongValue And &HFFFF
            usValch(1) = (iLongValue >> 16) And &HFFFF
        Else
            intWords = 1
            iLongValue = mfCmdValue
            ' INTEGER sends 16-bit two's complement: -5 becomes 65531 (FFFB), and values outside
            ' -32768..32767 send 0. Other types send the rounded value as an unsigned word, so it
            ' must fit 0..65535 or the conversion throws.
            If UCase(msCmdDataType) = "INTEGER" Then
                If iLongValue < -32768 Or iLongValue > 32767 Then
                    usValch(0) = 0
                ElseIf iLongValue < 0 Then
                    usValch(0) = 65536 + iLongValue
                Else
                    usValch(0) = iLongValue
                End If
            Else
                usValch(0) = iLongValue
            End If
        End If

        If intWords = 2 Then
            ReDim baOutput(8 + intWords * 2)
        Else
            ReDim baOutput(7)
        End If

        ' The DeviceAddress text converts to a byte, so it must lie in 0..255. Register addresses
        ' are split high byte first: 300 gives 1 and 44.
        baOutput(0) = msDeviceAddr
        iAddress = msCmdAddr
        baOutput(2) = iAddress \ 256
        baOutput(3) = iAddress Mod 256
        If intWords = 2 Then
            baOutput(1) = &H10
            baOutput(4) = 0
            baOutput(5) = intWords
            baOutput(6) = intWords * 2
            baOutput(7) = usValch(1) \ 256
            baOutput(8) = usValch(1) Mod 256
            baOutput(9) = usValch(0) \ 256
            baOutput(10) = usValch(0) Mod 256
            ' The check bytes cover every byte before them, and CalcCRC16's first result byte is
            ' placed first.
            CalcCRC16(baOutput, 11, baCRC)
            baOutput(11) = baCRC(0)
            baOutput(12) = baCRC(1)
        Else
            baOutput(1) = 6
            baOutput(4) = usValch(0) \ 256
            baOutput(5) = usValch(0) Mod 256
            CalcCRC16(baOutput, 6, baCRC)
            baOutput(6) = baCRC(0)
            baOutput(7) = baCRC(1)
        End If

        Return baOutput
    End Function
    ''' <summary>
    ''' Builds a function 3 read of one register (two for FLOAT, SINGLE or LONG) at ReqAddress, and
    ''' sets msRcvLength to the exact reply size: address, function and byte count (3) plus 2 or 4
    ''' data bytes plus 2 check bytes, so 7 or 9. The polling loop therefore always reads a fixed
    ''' length for Modbus.
    ''' </summary>
    Private Function BuildModbusRequest() As Byte()
        Dim baInput(7) As Byte
        Dim baCRC(1) As Byte
        Dim intWords As Integer
        Dim iAddress As Integer

        'Modbus protocol - build request in a byte array - add CRC to end
        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msReqAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If
        baInput(0) = msDeviceAddr
        baInput(1) = &H3
        iAddress = CInt(msReqAddr)
        baInput(2) = iAddress \ 256
        baInput(3) = iAddress Mod 256
        If UCase(msReqDataType) = "FLOAT" Then
            intWords = 2
            msRcvLength = "9"
        ElseIf UCase(msReqDataType) = "SINGLE" Then
            intWords = 2
            msRcvLength = "9"
        ElseIf UCase(msReqDataType) = "LONG" Then
            intWords = 2
            msRcvLength = "9"
        Else
            intWords = 1
            msRcvLength = "7"
        End If

        baInput(4) = 0
        baInput(5) = intWords

        CalcCRC16(baInput, 6, baCRC)
        baInput(6) = baCRC(0)
        baInput(7) = baCRC(1)

        Return baInput
    End Function
    ''' <summary>
    ''' Same frame as BuildModbusRequest but reads CmdAddress with CmdDataType and sets
    ''' msSPRcvLength, so the setpoint is read back from the register that commands write.
    ''' </summary>
    Private Function BuildModbusSPRequest() As Byte()
        Dim baOutput(7) As Byte

        Dim baCRC(1) As Byte
        Dim intWords As Integer
        Dim iAddress As Integer

        'Modbus protocol - build request in a byte array - add CRC to end
        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msCmdAddr) Then
            Throw New Exception("Modbus command register address is not numeric.")
        End If
        baOutput(0) = msDeviceAddr
        baOutput(1) = &H3
        iAddress = CInt(msCmdAddr)
        baOutput(2) = iAddress \ 256
        baOutput(3) = iAddress Mod 256
        If UCase(msCmdDataType) = "FLOAT" Then
            intWords = 2
            msSPRcvLength = "9"
        ElseIf UCase(msCmdDataType) = "SINGLE" Then
            intWords = 2
            msSPRcvLength = "9"
        ElseIf UCase(msCmdDataType) = "LONG" Then
            intWords = 2
            msSPRcvLength = "9"
        Else
            intWords = 1
            msSPRcvLength = "7"
        End If

        baOutput(4) = 0
        baOutput(5) = intWords

        CalcCRC16(baOutput, 6, baCRC)
        baOutput(6) = baCRC(0)
        baOutput(7) = baCRC(1)

        Return baOutput
    End Function
    ''' <summary>
    ''' Checks the reply in order: slave address, function 3, a byte count of 2 per register, then
    ''' the two check bytes computed over everything before them. Any mismatch adds one to miRetries
    ''' and keeps the previous value; a reply passing all checks clears miRetries before decoding.
    ''' </summary>
    Private Sub ProcessModbusResponse(ByVal Resp() As Byte)
        Dim baTemp(1) As Byte
        Dim usResp(1) As UInt16
        Dim intWords As Integer
        Dim fTempFloat As Single
        Dim intTempInteger As Integer

        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msReqAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If
        If UCase(msReqDataType) = "FLOAT" Then
            intWords = 2
        ElseIf UCase(msReqDataType) = "SINGLE" Then
            intWords = 2
        ElseIf UCase(msReqDataType) = "LONG" Then
            intWords = 2
        Else
            intWords = 1
        End If

        'Get the response
        If CByte(msDeviceAddr) <> Resp(0) Then 'Address doesn't match expected response
            miRetries = miRetries + 1
            Return
        End If
        If Resp(1) <> 3 Then 'Not a valid function code
            miRetries = miRetries + 1
            Return
        End If
        If Resp(2) <> intWords * 2 Then 'Byte count mismatch
            miRetries = miRetries + 1
            Return
        End If
        'Check CRC
        CalcCRC16(Resp, intWords * 2 + 3, baTemp)
        If Resp(intWords * 2 + 3) <> baTemp(0) Then 'CRC 1 doesn't match
            miRetries = miRetries + 1
            Return
        End If
        If Resp(intWords * 2 + 4) <> baTemp(1) Then 'CRC 2 doesn't match
            miRetries = miRetries + 1
            Return
        End If
        miRetries = 0 ' Valid response, assume valid data, clear retry flag
        'Data bytes are okay, parse them
        If intWords = 2 Then
            usResp(1) = Convert.ToUInt16((Resp(3) * 256) + Resp(4))
            usResp(0) = Convert.ToUInt16((Resp(5) * 256) + Resp(6))
        Else
            usResp(0) = Convert.ToUInt16((Resp(3) * 256) + Resp(4))
            usResp(1) = Convert.ToUInt16(0)
        End If

        If UCase(msReqDataType) = "FLOAT" Or UCase(msReqDataType) = "SINGLE" Then
            CpyIntToSng(fTempFloat, usResp(0), 4)
            mfReadValue = fTempFloat
        Else
            ' LONG is signed: a high word of 8000 hex or more shifts into the sign bit. Bytes 00
            ' 01 11 70 give 65536 + 4464 = 70000. INTEGER maps 32768..65535 to negative, e.g. FFFB
            ' (65531) to -5; other one-register types stay 0..65535.
            intTempInteger = Convert.ToInt32(usResp(1)) << 16
            intTempInteger += Convert.ToInt32(usResp(0))
            mfReadValue = intTempInteger
            If UCase(msReqDataType) = "INTEGER" Then
                If mfReadValue > 32767 Then mfReadValue = mfReadValue - 65536
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same checks and decoding as ProcessModbusResponse, using CmdDataType and storing into
    ''' mfSPValue.
    ''' </summary>
    Private Sub ProcessModbusSPResponse(ByVal Resp() As Byte)
        Dim baTemp(1) As Byte
        Dim usResp(1) As UInt16
        Dim intWords As Integer
        Dim fTempFloat As Single
        Dim intTempInteger As Integer

        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msCmdAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If
        If UCase(msCmdDataType) = "FLOAT" Then
            intWords = 2
        ElseIf UCase(msCmdDataType) = "SINGLE" Then
            intWords = 2
        ElseIf UCase(msCmdDataType) = "LONG" Then
            intWords = 2
        Else
            intWords = 1
        End If

        'Get the response
        If CByte(msDeviceAddr) <> Resp(0) Then 'Address doesn't match expected response
            miRetries = miRetries + 1
            Return
        End If
        If Resp(1) <> 3 Then 'Not a valid function code
            miRetries = miRetries + 1
            Return
        End If
        If Resp(2) <> intWords * 2 Then 'Byte count mismatch
            miRetries = miRetries + 1
            Return
        End If
        'Check CRC
        CalcCRC16(Resp, intWords * 2 + 3, baTemp)
        If Resp(intWords * 2 + 3) <> baTemp(0) Then 'CRC 1 doesn't match
            miRetries = miRetries + 1
            Return
        End If
        If Resp(intWords * 2 + 4) <> baTemp(1) Then 'CRC 2 doesn't match
            miRetries = miRetries + 1
            Return
        End If
        miRetries = 0 ' Valid response, assume valid data, clear retry flag
        'Data bytes are okay, parse them
        If intWords = 2 Then
            usResp(1) = Convert.ToUInt16((Resp(3) * 256) + Resp(4))
            usResp(0) = Convert.ToUInt16((Resp(5) * 256) + Resp(6))
        Else
            usResp(0) = Convert.ToUInt16((Resp(3) * 256) + Resp(4))
            usResp(1) = Convert.ToUInt16(0)
        End If

        If UCase(msCmdDataType) = "FLOAT" Or UCase(msCmdDataType) = "SINGLE" Then
            CpyIntToSng(fTempFloat, usResp(0), 4)
            mfSPValue = fTempFloat
        Else
            intTempInteger = Convert.ToInt32(usResp(1)) << 16
            intTempInteger += Convert.ToInt32(usResp(0))
            mfSPValue = intTempInteger
            If UCase(msCmdDataType) = "INTEGER" Then
                If mfSPValue > 32767 Then mfSPValue = mfSPValue - 65536
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns everything after the first occurrence of Param anywhere in the line, untrimmed:
    ''' "Timeout=500" with "Timeout=" gives "500", and a line without the key gives an empty string,
    ''' which callers treat as not set.
    ''' </summary>
    Private Function ExtractParamValue(ByVal InString As String, ByVal Param As String) As String
        'Extract the correct variable value from long string
        Dim miPos As Integer
        miPos = InStr(InString, Param)
        If miPos > 0 Then
            miPos = miPos + Len(Param) - 1
            Return (Right(InString, Len(InString) - miPos))
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Discards everything already received so a stale reply is not parsed as the answer to the
    ''' next request. An error shows a message box from the polling thread and the exchange
    ''' continues.
    ''' </summary>
    Private Sub EmptyReceiveBuffer(ByVal objPort As SerialPort)
        Dim sInBuf As String
        Try
            Do While objPort.BytesToRead > 0
                sInBuf = objPort.ReadExisting
            Loop
        Catch Ex As Exception
            MsgBox("Empty Receive Buffer " & Ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Computes the two check bytes over the first Len bytes of bArray: each byte is XORed with the
    ''' running high byte to pick a table index, and the two tables give the next high and low
    ''' bytes, both starting at FF. bResult is replaced by a new two-element array whose element 0
    ''' is sent or compared first. Len shadows the VB Len function inside this method.
    ''' </summary>
    Private Sub CalcCRC16(ByVal bArray() As Byte, _
                            ByVal Len As Integer, _
                            ByRef bResult() As Byte)
        Dim ucCRCHi As Byte = &HFF       ' high byte of CRC initialized 
        Dim ucCRCLo As Byte = &HFF       ' low byte of CRC initialized 
        Dim iIndex As Integer            ' will index into CRC lookup table 
        For i = 0 To Len - 1
            iIndex = (ucCRCHi Xor bArray(i))                     ' calculate the CRC 
            ucCRCHi = ucCRCLo Xor HiCRC(iIndex)
            ucCRCLo = LoCRC(iIndex)
        Next
        ReDim bResult(1)
        bResult(0) = ucCRCHi
        bResult(1) = ucCRCLo
    End Sub

    ''' <summary>
    ''' Fills both 256-entry tables used by CalcCRC16; every Modbus frame and every reply check
    ''' depends on these exact values, so both constructors call this first.
    ''' </summary>
    Private Sub InitializeCRCTables()
        HiCRC(0) = &H0
        HiCRC(1) = &HC1
        HiCRC(2) = &H81
        HiCRC(3) = &H40
        HiCRC(4) = &H1
        HiCRC(5) = &HC0
        HiCRC(6) = &H80
        HiCRC(7) = &H41
        HiCRC(8) = &H1
        HiCRC(9) = &HC0
        HiCRC(10) = &H80
        HiCRC(11) = &H41
        HiCRC(12) = &H0
        HiCRC(13) = &HC1
        HiCRC(14) = &H81
        HiCRC(15) = &H40
        HiCRC(16) = &H1
        HiCRC(17) = &HC0
        HiCRC(18) = &H80
        HiCRC(19) = &H41
        HiCRC(20) = &H0
        HiCRC(21) = &HC1
        HiCRC(22) = &H81
        HiCRC(23) = &H40
        HiCRC(24) = &H0
        HiCRC(25) = &HC1
        HiCRC(26) = &H81
        HiCRC(27) = &H40
        HiCRC(28) = &H1
        HiCRC(29) = &HC0
        HiCRC(30) = &H80
        HiCRC(31) = &H41
        HiCRC(32) = &H1
        HiCRC(33) = &HC0
        HiCRC(34) = &H80
        HiCRC(35) = &H41
        HiCRC(36) = &H0
        HiCRC(37) = &HC1
        HiCRC(38) = &H81
        HiCRC(39) = &H40
        HiCRC(40) = &H0
        HiCRC(41) = &HC1
        HiCRC(42) = &H81
        HiCRC(43) = &H40
        HiCRC(44) = &H1
        HiCRC(45) = &HC0
        HiCRC(46) = &H80
        HiCRC(47) = &H41
        HiCRC(48) = &H0
        HiCRC(49) = &HC1
        HiCRC(50) = &H81
        HiCRC(51) = &H40
        HiCRC(52) = &H1
        HiCRC(53) = &HC0
        HiCRC(54) = &H80
        HiCRC(55) = &H41
        HiCRC(56) = &H1
        HiCRC(57) = &HC0
        HiCRC(58) = &H80
        HiCRC(59) = &H41
        HiCRC(60) = &H0
        HiCRC(61) = &HC1
        HiCRC(62) = &H81
        HiCRC(63) = &H40
        HiCRC(64) = &H1
        HiCRC(65) = &HC0
        HiCRC(66) = &H80
        HiCRC(67) = &H41
        HiCRC(68) = &H0
        HiCRC(69) = &HC1
        HiCRC(70) = &H81
        HiCRC(71) = &H40
        HiCRC(72) = &H0
        HiCRC(73) = &HC1
        HiCRC(74) = &H81
        HiCRC(75) = &H40
        HiCRC(76) = &H1
        HiCRC(77) = &HC0
        HiCRC(78) = &H80
        HiCRC(79) = &H41
        HiCRC(80) = &H0
        HiCRC(81) = &HC1
        HiCRC(82) = &H81
        HiCRC(83) = &H40
        HiCRC(84) = &H1
        HiCRC(85) = &HC0
        HiCRC(86) = &H80
        HiCRC(87) = &H41
        HiCRC(88) = &H1
        HiCRC(89) = &HC0
        HiCRC(90) = &H80
        HiCRC(91) = &H41
        HiCRC(92) = &H0
        HiCRC(93) = &HC1
        HiCRC(94) = &H81
        HiCRC(95) = &H40
        HiCRC(96) = &H0
        HiCRC(97) = &HC1
        HiCRC(98) = &H81
        HiCRC(99) = &H40
        HiCRC(100) = &H1
        HiCRC(101) = &HC0
        HiCRC(102) = &H80
        HiCRC(103) = &H41
        HiCRC(104) = &H1
        HiCRC(105) = &HC0
        HiCRC(106) = &H80
        HiCRC(107) = &H41
        HiCRC(108) = &H0
        HiCRC(109) = &HC1
        HiCRC(110) = &H81
        HiCRC(111) = &H40
        HiCRC(112) = &H1
        HiCRC(113) = &HC0
        HiCRC(114) = &H80
        HiCRC(115) = &H41
        HiCRC(116) = &H0
        HiCRC(117) = &HC1
        HiCRC(118) = &H81
        HiCRC(119) = &H40
        HiCRC(120) = &H0
        HiCRC(121) = &HC1
        HiCRC(122) = &H81
        HiCRC(123) = &H40
        HiCRC(124) = &H1
        HiCRC(125) = &HC0
        HiCRC(126) = &H80
        HiCRC(127) = &H41
        HiCRC(128) = &H1
        HiCRC(129) = &HC0
        HiCRC(130) = &H80
        HiCRC(131) = &H41
        HiCRC(132) = &H0
        HiCRC(133) = &HC1
        HiCRC(134) = &H81
        HiCRC(135) = &H40
        HiCRC(136) = &H0
        HiCRC(137) = &HC1
        HiCRC(138) = &H81
        HiCRC(139) = &H40
        HiCRC(140) = &H1
        HiCRC(141) = &HC0
        HiCRC(142) = &H80
        HiCRC(143) = &H41
        HiCRC(144) = &H0
        HiCRC(145) = &HC1
        HiCRC(146) = &H81
        HiCRC(147) = &H40
        HiCRC(148) = &H1
        HiCRC(149) = &HC0
        HiCRC(150) = &H80
        HiCRC(151) = &H41
        HiCRC(152) = &H1
        HiCRC(153) = &HC0
        HiCRC(154) = &H80
        HiCRC(155) = &H41
        HiCRC(156) = &H0
        HiCRC(157) = &HC1
        HiCRC(158) = &H81
        HiCRC(159) = &H40
        HiCRC(160) = &H0
        HiCRC(161) = &HC1
        HiCRC(162) = &H81
        HiCRC(163) = &H40
        HiCRC(164) = &H1
        HiCRC(165) = &HC0
        HiCRC(166) = &H80
        HiCRC(167) = &H41
        HiCRC(168) = &H1
        HiCRC(169) = &HC0
        HiCRC(170) = &H80
        HiCRC(171) = &H41
        HiCRC(172) = &H0
        HiCRC(173) = &HC1
        HiCRC(174) = &H81
        HiCRC(175) = &H40
        HiCRC(176) = &H1
        HiCRC(177) = &HC0
        HiCRC(178) = &H80
        HiCRC(179) = &H41
        HiCRC(180) = &H0
        HiCRC(181) = &HC1
        HiCRC(182) = &H81
        HiCRC(183) = &H40
        HiCRC(184) = &H0
        HiCRC(185) = &HC1
        HiCRC(186) = &H81
        HiCRC(187) = &H40
        HiCRC(188) = &H1
        HiCRC(189) = &HC0
        HiCRC(190) = &H80
        HiCRC(191) = &H41
        HiCRC(192) = &H0
        HiCRC(193) = &HC1
        HiCRC(194) = &H81
        HiCRC(195) = &H40
        HiCRC(196) = &H1
        HiCRC(197) = &HC0
        HiCRC(198) = &H80
        HiCRC(199) = &H41
        HiCRC(200) = &H1
        HiCRC(201) = &HC0
        HiCRC(202) = &H80
        HiCRC(203) = &H41
        HiCRC(204) = &H0
        HiCRC(205) = &HC1
        HiCRC(206) = &H81
        HiCRC(207) = &H40
        HiCRC(208) = &H1
        HiCRC(209) = &HC0
        HiCRC(210) = &H80
        HiCRC(211) = &H41
        HiCRC(212) = &H0
        HiCRC(213) = &HC1
        HiCRC(214) = &H81
        HiCRC(215) = &H40
        HiCRC(216) = &H0
        HiCRC(217) = &HC1
        HiCRC(218) = &H81
        HiCRC(219) = &H40
        HiCRC(220) = &H1
        HiCRC(221) = &HC0
        HiCRC(222) = &H80
        HiCRC(223) = &H41
        HiCRC(224) = &H1
        HiCRC(225) = &HC0
        HiCRC(226) = &H80
        HiCRC(227) = &H41
        HiCRC(228) = &H0
        HiCRC(229) = &HC1
        HiCRC(230) = &H81
        HiCRC(231) = &H40
        HiCRC(232) = &H0
        HiCRC(233) = &HC1
        HiCRC(234) = &H81
        HiCRC(235) = &H40
        HiCRC(236) = &H1
        HiCRC(237) = &HC0
        HiCRC(238) = &H80
        HiCRC(239) = &H41
        HiCRC(240) = &H0
        HiCRC(241) = &HC1
        HiCRC(242) = &H81
        HiCRC(243) = &H40
        HiCRC(244) = &H1
        HiCRC(245) = &HC0
        HiCRC(246) = &H80
        HiCRC(247) = &H41
        HiCRC(248) = &H1
        HiCRC(249) = &HC0
        HiCRC(250) = &H80
        HiCRC(251) = &H41
        HiCRC(252) = &H0
        HiCRC(253) = &HC1
        HiCRC(254) = &H81
        HiCRC(255) = &H40

        LoCRC(0) = &H0
        LoCRC(1) = &HC0
        LoCRC(2) = &HC1
        LoCRC(3) = &H1
        LoCRC(4) = &HC3
        LoCRC(5) = &H3
        LoCRC(6) = &H2
        LoCRC(7) = &HC2
        LoCRC(8) = &HC6
        LoCRC(9) = &H6
        LoCRC(10) = &H7
        LoCRC(11) = &HC7
        LoCRC(12) = &H5
        LoCRC(13) = &HC5
        LoCRC(14) = &HC4
        LoCRC(15) = &H4
        LoCRC(16) = &HCC
        LoCRC(17) = &HC
        LoCRC(18) = &HD
        LoCRC(19) = &HCD
        LoCRC(20) = &HF
        LoCRC(21) = &HCF
        LoCRC(22) = &HCE
        LoCRC(23) = &HE
        LoCRC(24) = &HA
        LoCRC(25) = &HCA
        LoCRC(26) = &HCB
        LoCRC(27) = &HB
        LoCRC(28) = &HC9
        LoCRC(29) = &H9
        LoCRC(30) = &H8
        LoCRC(31) = &HC8
        LoCRC(32) = &HD8
        LoCRC(33) = &H18
        LoCRC(34) = &H19
        LoCRC(35) = &HD9
        LoCRC(36) = &H1B
        LoCRC(37) = &HDB
        LoCRC(38) = &HDA
        LoCRC(39) = &H1A
        LoCRC(40) = &H1E
        LoCRC(41) = &HDE
        LoCRC(42) = &HDF
        LoCRC(43) = &H1F
        LoCRC(44) = &HDD
        LoCRC(45) = &H1D
        LoCRC(46) = &H1C
        LoCRC(47) = &HDC
        LoCRC(48) = &H14
        LoCRC(49) = &HD4
        LoCRC(50) = &HD5
        LoCRC(51) = &H15
        LoCRC(52) = &HD7
        LoCRC(53) = &H17
        LoCRC(54) = &H16
        LoCRC(55) = &HD6
        LoCRC(56) = &HD2
        LoCRC(57) = &H12
        LoCRC(58) = &H13
        LoCRC(59) = &HD3
        LoCRC(60) = &H11
        LoCRC(61) = &HD1
        LoCRC(62) = &HD0
        LoCRC(63) = &H10
        LoCRC(64) = &HF0
        LoCRC(65) = &H30
        LoCRC(66) = &H31
        LoCRC(67) = &HF1
        LoCRC(68) = &H33
        LoCRC(69) = &HF3
        LoCRC(70) = &HF2
        LoCRC(71) = &H32
        LoCRC(72) = &H36
        LoCRC(73) = &HF6
        LoCRC(74) = &HF7
        LoCRC(75) = &H37
        LoCRC(76) = &HF5
        LoCRC(77) = &H35
        LoCRC(78) = &H34
        LoCRC(79) = &HF4
        LoCRC(80) = &H3C
        LoCRC(81) = &HFC
        LoCRC(82) = &HFD
        LoCRC(83) = &H3D
        LoCRC(84) = &HFF
        LoCRC(85) = &H3F
        LoCRC(86) = &H3E
        LoCRC(87) = &HFE
        LoCRC(88) = &HFA
        LoCRC(89) = &H3A
        LoCRC(90) = &H3B
        LoCRC(91) = &HFB
        LoCRC(92) = &H39
        LoCRC(93) = &HF9
        LoCRC(94) = &HF8
        LoCRC(95) = &H38
        LoCRC(96) = &H28
        LoCRC(97) = &HE8
        LoCRC(98) = &HE9
        LoCRC(99) = &H29
        LoCRC(100) = &HEB
        LoCRC(101) = &H2B
        LoCRC(102) = &H2A
        LoCRC(103) = &HEA
        LoCRC(104) = &HEE
        LoCRC(105) = &H2E
        LoCRC(106) = &H2F
        LoCRC(107) = &HEF
        LoCRC(108) = &H2D
        LoCRC(109) = &HED
        LoCRC(110) = &HEC
        LoCRC(111) = &H2C
        LoCRC(112) = &HE4
        LoCRC(113) = &H24
        LoCRC(114) = &H25
        LoCRC(115) = &HE5
        LoCRC(116) = &H27
        LoCRC(117) = &HE7
        LoCRC(118) = &HE6
        LoCRC(119) = &H26
        LoCRC(120) = &H22
        LoCRC(121) = &HE2
        LoCRC(122) = &HE3
        LoCRC(123) = &H23
        LoCRC(124) = &HE1
        LoCRC(125) = &H21
        LoCRC(126) = &H20
        LoCRC(127) = &HE0
        LoCRC(128) = &HA0
        LoCRC(129) = &H60
        LoCRC(130) = &H61
        LoCRC(131) = &HA1
        LoCRC(132) = &H63
        LoCRC(133) = &HA3
        LoCRC(134) = &HA2
        LoCRC(135) = &H62
        LoCRC(136) = &H66
        LoCRC(137) = &HA6
        LoCRC(138) = &HA7
        LoCRC(139) = &H67
        LoCRC(140) = &HA5
        LoCRC(141) = &H65
        LoCRC(142) = &H64
        LoCRC(143) = &HA4
        LoCRC(144) = &H6C
        LoCRC(145) = &HAC
        LoCRC(146) = &HAD
        LoCRC(147) = &H6D
        LoCRC(148) = &HAF
        LoCRC(149) = &H6F
        LoCRC(150) = &H6E
        LoCRC(151) = &HAE
        LoCRC(152) = &HAA
        LoCRC(153) = &H6A
        LoCRC(154) = &H6B
        LoCRC(155) = &HAB
        LoCRC(156) = &H69
        LoCRC(157) = &HA9
        LoCRC(158) = &HA8
        LoCRC(159) = &H68
        LoCRC(160) = &H78
        LoCRC(161) = &HB8
        LoCRC(162) = &HB9
        LoCRC(163) = &H79
        LoCRC(164) = &HBB
        LoCRC(165) = &H7B
        LoCRC(166) = &H7A
        LoCRC(167) = &HBA
        LoCRC(168) = &HBE
        LoCRC(169) = &H7E
        LoCRC(170) = &H7F
        LoCRC(171) = &HBF
        LoCRC(172) = &H7D
        LoCRC(173) = &HBD
        LoCRC(174) = &HBC
        LoCRC(175) = &H7C
        LoCRC(176) = &HB4
        LoCRC(177) = &H74
        LoCRC(178) = &H75
        LoCRC(179) = &HB5
        LoCRC(180) = &H77
        LoCRC(181) = &HB7
        LoCRC(182) = &HB6
        LoCRC(183) = &H76
        LoCRC(184) = &H72
        LoCRC(185) = &HB2
        LoCRC(186) = &HB3
        LoCRC(187) = &H73
        LoCRC(188) = &HB1
        LoCRC(189) = &H71
        LoCRC(190) = &H70
        LoCRC(191) = &HB0
        LoCRC(192) = &H50
        LoCRC(193) = &H90
        LoCRC(194) = &H91
        LoCRC(195) = &H51
        LoCRC(196) = &H93
        LoCRC(197) = &H53
        LoCRC(198) = &H52
        LoCRC(199) = &H92
        LoCRC(200) = &H96
        LoCRC(201) = &H56
        LoCRC(202) = &H57
        LoCRC(203) = &H97
        LoCRC(204) = &H55
        LoCRC(205) = &H95
        LoCRC(206) = &H94
        LoCRC(207) = &H54
        LoCRC(208) = &H9C
        LoCRC(209) = &H5C
        LoCRC(210) = &H5D
        LoCRC(211) = &H9D
        LoCRC(212) = &H5F
        LoCRC(213) = &H9F
        LoCRC(214) = &H9E
        LoCRC(215) = &H5E
        LoCRC(216) = &H5A
        LoCRC(217) = &H9A
        LoCRC(218) = &H9B
        LoCRC(219) = &H5B
        LoCRC(220) = &H99
        LoCRC(221) = &H59
        LoCRC(222) = &H58
        LoCRC(223) = &H98
        LoCRC(224) = &H88
        LoCRC(225) = &H48
        LoCRC(226) = &H49
        LoCRC(227) = &H89
        LoCRC(228) = &H4B
        LoCRC(229) = &H8B
        LoCRC(230) = &H8A
        LoCRC(231) = &H4A
        LoCRC(232) = &H4E
        LoCRC(233) = &H8E
        LoCRC(234) = &H8F
        LoCRC(235) = &H4F
        LoCRC(236) = &H8D
        LoCRC(237) = &H4D
        LoCRC(238) = &H4C
        LoCRC(239) = &H8C
        LoCRC(240) = &H44
        LoCRC(241) = &H84
        LoCRC(242) = &H85
        LoCRC(243) = &H45
        LoCRC(244) = &H87
        LoCRC(245) = &H47
        LoCRC(246) = &H46
        LoCRC(247) = &H86
        LoCRC(248) = &H82
        LoCRC(249) = &H42
        LoCRC(250) = &H43
        LoCRC(251) = &H83
        LoCRC(252) = &H41
        LoCRC(253) = &H81
        LoCRC(254) = &H80
        LoCRC(255) = &H40
    End Sub

End Class
