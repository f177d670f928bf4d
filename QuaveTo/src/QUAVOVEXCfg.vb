Module QUAVOVEXCfg

#Region "Constants"
    Public Const RS232SVR As String = "NBSRS232"
    Public Const RS232CFGPATH As String = "C:\Program Files\Example Labs\RS232 Device Interface Kit\Driver Files\"
    Public Const RS232CFGFILE As String = "C:\Program Files\Example Labs\RS232 Device Interface Kit\RS232OPC.xml"
    ''' <summary>
    ''' Devices is declared with upper bound MAXDEVICES - 1, so it holds exactly MAXDEVICES slots,
    ''' indexes 0 to 7.
    ''' </summary>
    Public Const MAXDEVICES As Integer = 8
    Public Const MAXPORTS As Integer = 8
    Public Const MAXPERPORT As Integer = 8

#End Region 'Constants

#Region "Public Data"
    ' List of configured devices
    Public Devices(MAXDEVICES - 1) As clsCtrlConfig
    ' Set to True when any changes made to configuration
    Public bDirty As Boolean
    ' Version of the workspace file read
    Public ConfigFileVersion As String
    ' Device searching - 
    Public SearchCommIndex As Integer = 0
    Public SearchProtocol As Integer = 0
    Public SearchLowID As Integer = 0
    Public SearchHighID As Integer = MAXPORTS
    Public RefreshCount As Long = 0

#End Region 'Public Data

#Region "Public Functions"
    ''' <summary>
    ''' Return a reference to the named controller
    ''' </summary>
    ''' <param name="Name">Name</param>
    ''' <returns>handle to clsCtrlConfig, nothing if not found</returns>
    Public Function GetControllerByName(ByVal Name As String) As clsCtrlConfig

        Dim X As Integer = 0
        ' The scan covers indexes 0 to 7, which is every slot while MAXDEVICES is 8. The first
        ' slot with a matching name wins, and slots whose DevID is "none" are passed over. Every
        ' slot must hold an object, as ReadXMLFile leaves it, or the property access throws.
        Do
            If Devices(X).Name = Name And Devices(X).DevID <> "none" Then Return Devices(X)
            X += 1
        Loop While X <= 7
        Return Nothing
    End Function

    Public Sub ReadXMLFile(ByVal FileName As String)
        Dim Ver As String = ""
        Dim s As String = ""
        Dim i As Integer = 0
        Dim n As String = ""

        ' With no file, every slot still gets a placeholder, so later code can index Devices
        ' without meeting Nothing.
        If Not System.IO.File.Exists(FileName) Then
            For j As Integer = 0 To MAXDEVICES - 1
                Devices(j) = New clsCtrlConfig("none")
            Next
            Return
        End If

        ' declare stream object
        Dim xmr As Xml.XmlTextReader = Nothing
        Try
            ' Create new XML stream object
            xmr = New Xml.XmlTextReader(FileName)
            ' Do not resolve external resources
            xmr.XmlResolver = Nothing
            ' process entire stream until all nodes are read
            While xmr.Read
                ' Select action based on node type
                Select Case xmr.NodeType
                    Case Xml.XmlNodeType.Element
                        ' Select on type of node found
                        ' If ATTRIBUTE, process it
                        If xmr.HasAttributes Then
                            ' Ver holds the name of the last element seen without attributes, and
                            ' it decides how the attributed elements that follow are read.
                            If Ver = "SYSCONFIG" Then
                                ' The integer indexer returns attribute values, so the first
                                ' attribute's value names the field and the second carries its
                                ' data. The date must come before the version to be appended: date
                                ' "d" then version "2" gives "2  d".
                                If xmr(0) = "date" Then
                                    ' Get date from attributes
                                    s = xmr(1)
                                ElseIf xmr(0) = "version" Then
                                    ' Get version from attributes - append date
                                    s = xmr(1) & "  " & s
                                    ConfigFileVersion = s
                                End If
                            ElseIf Ver = "DEVICELIST" Then
                                ' Find which section of the list node we are in
                                ' If attribute then
                                If IsNumeric(xmr(0)) Then
                                    n = xmr(1)
                                    ' Process device node
                                    If Left(n, 4) = "Loop" Then
                                        ' A name such as "Loop3" gives index 2. A bare "Loop", or
                                        ' a non-numeric tail, makes CInt throw, which ends the
                                        ' whole read through the Catch below.
                                        i = CInt(Right(n, Len(n) - 4)) - 1
                                        If i >= 0 And i < MAXDEVICES Then
                                            Devices(i) = Nothing
                                            ' The constructor receives the whole "LoopN" string
                                            ' from the second attribute.
                                            Devices(i) = New clsCtrlConfig(xmr(1))
                                        End If
                                    End If
                                End If
                            ElseIf Left(Ver, 4) = "Loop" Then
                                ' Handle node info for device 
                                n = Right(Ver, Len(Ver) - 4)
                                ' Check for 2 digit device #
                                If IsNumeric(Mid(n, 2, 1)) Then
                                    i = CInt(Left(n, 2)) - 1
                                Else
                                    i = CInt(Left(n, 1)) - 1
                                End If
                                ' Process node info.  All names are the same 
                                ' as the respective controller properties 
                                If i >= 0 And i < MAXDEVICES Then
                                    If xmr(0) = "name" Then
                                        Devices(i).Name = xmr(1)
                                    ElseIf xmr(0) = "id" Then
                                        ' CInt throws on a non-numeric id, and that also ends the
                                        ' read.
                                        Devices(i).ID = CInt(xmr(1))
                                    ElseIf xmr(0) = "port" Then
                                        Devices(i).Port = xmr(1)
                                    ElseIf xmr(0) = "driver" Then
                                        Devices(i).DriverFile = xmr(1)
                                    ElseIf xmr(0) = "driverID" Then
                                        Devices(i).DriverID = xmr(1)
                                    ElseIf xmr(0) = "units" Then
                                        Devices(i).Units = xmr(1)
                                    End If
                                End If
                            End If
                        Else
                            ' Node found, no attribute, define context
                            Ver = xmr.Name
                        End If
                    ' Each message box below blocks this thread until it is dismissed.
                    Case Xml.XmlNodeType.Text ' The text is stored in the Value property.
                        MsgBox("Text: " & xmr.Value)
                    Case Xml.XmlNodeType.CDATA
                        MsgBox("CDATA: " & xmr.Value)
                    Case Xml.XmlNodeType.ProcessingInstruction
                        MsgBox("Inst: " & xmr.Name & ", " & xmr.Value)
                    ' VB cases do not fall through, so comments, the XML declaration and document
                    ' nodes are skipped and never reach the DocumentType message box.
                    Case Xml.XmlNodeType.Comment
                    Case Xml.XmlNodeType.XmlDeclaration
                    Case Xml.XmlNodeType.Document
                    Case Xml.XmlNodeType.DocumentType
                        MsgBox("Document Type: " & xmr.Name & ", " & xmr.Value)
                    Case Xml.XmlNodeType.EntityReference
                        MsgBox("EntityRef: " & xmr.Name)
                    Case Else
                        ' Ignore other node types 
                End Select
            End While
            ' Close the stream
            xmr.Close()

        Catch
            ' Cover open file errors
            If xmr IsNot Nothing Then xmr.Close()
        End Try

        ' Null check to handle missing devices in XML file
        For j As Integer = 0 To MAXDEVICES - 1
            ' Slots not named in the file, or not reached before an exception stopped the read,
            ' become placeholders. Slots already filled keep their values.
            If Devices(j) Is Nothing Then Devices(j) = New clsCtrlConfig("none")
        Next
    End Sub

#End Region ' Public Functions
End Module
