Imports System.Threading
Imports System.Xml

Public Class frmConfig

    Private PortMgr As clsRS232PortMgr
    ''' <summary>
    ''' There are eight slots, 0 to 7, indexed the same as QUAVOVEXCfg.Devices.
    ''' </summary>
    Private SerDev(7) As clsSerialDevice
    ''' <summary>
    ''' This starts as True so the first timer tick polls every configured device.
    ''' </summary>
    Private StatusFlag As Boolean = True
    Private InTimer As Boolean = False
    Private InUpdateLB As Boolean = False
    Private SendFlag As Boolean = False
    Private fStat As frmStatus

    Public Sub SetStatusRef(ByVal f As frmStatus)
        fStat = f
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    'Update the listbox to display the current device configuration.
    Private Sub UpdateListBox()
        Dim Key As String
        Dim i, j, n As Integer
        Dim value As Single
        Dim status As String

        ' This guard stops recursion. Setting SelectedIndex below raises SelectedIndexChanged, and
        ' that handler calls UpdateListBox again.
        If InUpdateLB = True Then Exit Sub

        InUpdateLB = True

        j = 0

        'Save the current selected index
        i = lstDevices.SelectedIndex

        lstDevices.BeginUpdate()

        'First remove all items in the lb and then update the contents
        lstDevices.Items.Clear()

        'Owner Draw list boxes don't support column headers - create headings 
        'in the list box as an item.
        lstDevices.Items.Add("Header")

        'Loop through all possible items...if it is in the configuration then
        'update the list box, otherwise skip it.
        For n = 0 To 7
            If QUAVOVEXCfg.Devices(n) IsNot Nothing Then
                If QUAVOVEXCfg.Devices(n).DevID <> "none" Then
                    ' Every field, including the last, is followed by a tab. The DrawItem parser
                    ' only takes text that comes before a tab, and GetSelectedControllerName takes
                    ' the name up to the first tab. A tab inside a name would shift every column
                    ' to its right.
                    Key = QUAVOVEXCfg.Devices(n).Name & vbTab
                    Key = Key & QUAVOVEXCfg.Devices(n).Units & vbTab
                    Key = Key & QUAVOVEXCfg.Devices(n).Port & vbTab
                    Key = Key & QUAVOVEXCfg.Devices(n).DriverID & vbTab
                    Key = Key & QUAVOVEXCfg.Devices(n).DriverFile & vbTab

                    If SerDev(n) IsNot Nothing Then
                        If SerDev(n).Status = StatusEnum.Good Then
                            status = "Active"
                        Else
                            status = "InActive"
                        End If
                        value = SerDev(n).PV
                    Else
                        value = 0.0
                        status = "InActive"
                    End If

                    Key = Key & status & vbTab
                    ' The Single is converted to text using the current culture.
                    Key = Key & value & vbTab

                    lstDevices.Items.Add(Key)
                    'Bump the counter by 1
                    j = j + 1
                End If
            End If
        Next n

        'Now restore the selected index - if possible
        If j >= i Then
            ' Row 0 is the header, so the list holds j + 1 items and any index from -1 to j is
            ' valid. A previous index of -1 passes this test and stays -1.
            lstDevices.SelectedIndex = i
        Else
            lstDevices.SelectedIndex = -1
        End If

        lstDevices.EndUpdate()
        lstDevices.Refresh()

        InUpdateLB = False

    End Sub


    'Handles the draw event for the owner draw list box - used for displaying
    'the device information in the list box
    Private Sub lstDevices_DrawItem(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.DrawItemEventArgs) _
                Handles lstDevices.DrawItem

        Dim myBackBrush As Brush
        Dim myTextBrush As Brush
        Dim name As String = ""
        Dim pos As Integer
        Dim stat As String = ""
        Dim drv As String = ""
        Dim drvID As String = ""
        Dim status As String = ""
        Dim pv As String = ""
        Dim tmp As String
        Dim rect As Rectangle
        Dim units As String = ""
        Dim myFont As Font

        'Draw item is passed the index of the item - make sure it is 
        'w/in range.
        If e.Index < 0 Or e.Index >= sender.Items.Count Then Exit Sub

        ' sender is an Object, so these calls are late-bound.
        rect = sender.GetItemRectangle(e.Index)

        'If first item then draw the colum headings
        If e.Index = 0 Then
            'First item is static column headings....
            myFont = New Font("Microsoft SansSerif", 8, FontStyle.Regular)
            myBackBrush = New SolidBrush(Color.White)
            myTextBrush = New SolidBrush(Color.Black)

            e.Graphics.FillRectangle(myBackBrush, rect)

            e.Graphics.DrawString("Loop Name", myFont, myTextBrush, _
                          rect.Left + 2, rect.Top + 2)

            e.Graphics.DrawString("Units", myFont, myTextBrush, _
                          rect.Left + 82, rect.Top + 2)

            e.Graphics.DrawString("Comm Port", myFont, myTextBrush, _
                          rect.Left + 124, rect.Top + 2)

            e.Graphics.DrawString("Driver ID", myFont, myTextBrush, _
                          rect.Left + 200, rect.Top + 2)

            e.Graphics.DrawString("Driver File", myFont, myTextBrush, _
                          rect.Left + 320, rect.Top + 2)

            e.Graphics.DrawString("Status", myFont, myTextBrush, _
                          rect.Left + 420, rect.Top + 2)

            e.Graphics.DrawString("PV", myFont, myTextBrush, _
                          rect.Left + 500, rect.Top + 2)

            e.Graphics.DrawLine(Pens.Black, rect.Left, rect.Bottom, rect.Right, _
                                rect.Bottom)

        Else

            tmp = sender.Items(e.Index)

            'Tokens are written into the list box as tab delimited data - pull 
            'it apart and that's the string.
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                name = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                units = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                stat = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                drvID = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                drv = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                status = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If
            pos = InStr(tmp, vbTab)
            If pos >= 1 Then
                pv = Strings.Left(tmp, pos - 1)
                tmp = Strings.Right(tmp, Len(tmp) - pos)
            End If


            ' The selected row is drawn white on blue. All other rows are black on white.
            If e.Index = sender.SelectedIndex Then
                myFont = New Font("Microsoft SansSerif", 8)
                myBackBrush = New SolidBrush(Color.Blue)
                myTextBrush = New SolidBrush(Color.White)
            Else
                myFont = New Font("Microsoft SansSerif", 8)
                myBackBrush = New SolidBrush(Color.White)
                myTextBrush = New SolidBrush(Color.Black)
            End If

            ' The fill starts one pixel down, so each row's top pixel row stays unpainted. The
            ' header's underline is drawn at its Bottom, which is the next row's first pixel, so
            ' this keeps the line visible.
            e.Graphics.FillRectangle(myBackBrush, rect.Left, rect.Top + 1, rect.Right - rect.Left, rect.Bottom - rect.Top - 1)

            ' These x offsets (2, 82, 124, 200, 320, 420, 500) must match the header offsets so
            ' the columns line up.
            e.Graphics.DrawString(name, myFont, myTextBrush, _
                          rect.Left + 2, rect.Top + 6)

            e.Graphics.DrawString(units, myFont, myTextBrush, _
                          rect.Left + 82, rect.Top + 6)

            e.Graphics.DrawString(stat, myFont, myTextBrush, _
                          rect.Left + 124, rect.Top + 6)

            e.Graphics.DrawString(drvID, myFont, myTextBrush, _
                          rect.Left + 200, rect.Top + 6)

            e.Graphics.DrawString(drv, myFont, myTextBrush, _
                          rect.Left + 320, rect.Top + 6)

            e.Graphics.DrawString(status, myFont, myTextBrush, _
                          rect.Left + 420, rect.Top + 6)

            e.Graphics.DrawString(pv, myFont, myTextBrush, _
                          rect.Left + 500, rect.Top + 6)

        End If

        ' Both branches create a font and two brushes, so these are always disposed.
        myBackBrush.Dispose()
        myTextBrush.Dispose()
        myFont.Dispose()

    End Sub

    'Kicks of the 2 second timer for polling each loop controller in the list
    'of configured devices.  
    Private Sub frmConfig_Activated(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) _
                                    Handles MyBase.Activated

        ' The timer is re-enabled on every activation. Its 2000 ms interval is set in the
        ' designer.
        Timer1.Enabled = True

    End Sub

    Private Sub frmConfig_FormClosing(ByVal sender As Object, _
                                      ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                                      Handles MyBase.FormClosing
        ' CloseForm returns True when the user chooses Cancel, which keeps the form open.
        e.Cancel = CloseForm()
    End Sub

    Private Sub frmConfig_Load(ByVal sender As Object, _
                               ByVal e As System.EventArgs) Handles MyBase.Load

        'Instantiate the port manager.
        PortMgr = New clsRS232PortMgr()

        'Read the xml config file and load it into memory.
        QUAVOVEXCfg.ReadXMLFile(QUAVOVEXCfg.RS232CFGFILE)

        'Display the current configuration.
        lblRefresh.Visible = True
        ' No SerDev exists yet, so every row shows InActive with a PV of 0 until the first poll.
        UpdateListBox()
        Me.Refresh()

    End Sub

    'Add a new loop to the configuration.
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim ID As Integer = -1
        Dim i As Integer
        Dim frmctrlr As frmWizard
        Dim newcontroller As clsCtrlConfig

        'Find the next open slot to config a loop in
        For i = 0 To 7
            ' Unlike UpdateListBox, this assumes all eight Devices entries are not Nothing.
            If QUAVOVEXCfg.Devices(i).DevID = "none" Then
                ID = i
                Exit For
            End If
        Next

        ' ID is still -1 here when no slot holds "none".
        If (ID < 0 Or ID >= 8) Then
            MsgBox("Cannot add a new controller.  Maximun number of controllers has been reached.", _
                    MsgBoxStyle.OkOnly, _
                    "QUAVOVEX RS232 Device Interface Kit")
            Exit Sub
        End If


        'Start the "wizard" for the first step in assigning which
        'loop connects to which comm port.
        QUAVOVEXCfg.Devices(ID) = Nothing
        ' The + binds tighter than &, so slot 2 gets the name "Loop3".
        newcontroller = New clsCtrlConfig("Loop" & ID + 1)
        ' The wizard edits this same object in place, so the slot reflects the wizard's changes
        ' straight away.
        QUAVOVEXCfg.Devices(ID) = newcontroller
        frmctrlr = New frmWizard()
        frmctrlr.SetCtrlrRef(newcontroller)
        frmctrlr.ShowDialog()

        'If the wizard was cancelled then reset this controller
        If frmctrlr.Cancel Then
            ' On cancel the new object stays in the slot, but DevID "none" frees the slot for the
            ' next Add and keeps it out of the list and the saved file.
            QUAVOVEXCfg.Devices(ID).DevID = "none"
            Exit Sub
        End If

        'Otherwise update the list box and set the save button to enabled.
        lblRefresh.Visible = True
        UpdateListBox()
        Me.Refresh()
        QUAVOVEXCfg.bDirty = True
        btnSave.Enabled = True
        'Set flag so next time through the timer loop we update status
        StatusFlag = True

    End Sub

    'Save the device configuration to the XML file
    Private Sub btnSave_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnSave.Click

        'If the config has changed then write it to disk.
        If QUAVOVEXCfg.bDirty AndAlso WriteXMLFile(QUAVOVEXCfg.RS232CFGFILE) Then
            QUAVOVEXCfg.bDirty = False
            btnSave.Enabled = False
        End If

    End Sub


    'Manual request to update the status.
    Private Sub btnRefresh_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles btnRefresh.Click
        lblRefresh.Visible = True
        Me.Refresh()
        StatusFlag = True
    End Sub

    'Edit the parameters of the selected config
    Private Sub btnEdit_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnEdit.Click
        Dim name As String
        Dim i As clsCtrlConfig
        Dim frmctrlr As frmWizard


        'See if an item is selected.
        name = GetSelectedControllerName()
        If name = "" Then
            MsgBox("Select an item before clicking Edit", _
                    MsgBoxStyle.OkOnly, _
                    "QUAVOVEX RS232 Device Interface Kit")
            Exit Sub
        End If

        'Determine the controller object from the name
        i = QUAVOVEXCfg.GetControllerByName(name)

        'Start the "wizard" for the first step in assigning which
        'loop connects to which comm port.  Kind of a magic number here, but
        'each step is assigned a number.  Update this number if a change is
        'made to the number of steps in the wizard or to the ordering.
        If i IsNot Nothing Then
            frmctrlr = New frmWizard()
            frmctrlr.EditStep = 1
            frmctrlr.SetCtrlrRef(i)
            frmctrlr.ShowDialog()

            'If the wizard was cancelled then reset this controller
            If frmctrlr.Cancel Then Exit Sub

            'Otherwise update the list box and set the save button to enabled.
            lblRefresh.Visible = True
            UpdateListBox()
            Me.Refresh()
            QUAVOVEXCfg.bDirty = True
            btnSave.Enabled = True
            'Set flag so next time through the timer loop we update status
            StatusFlag = True
        End If

    End Sub

    'Returns the name of the (text) of the selected controller
    Private Function GetSelectedControllerName() As String
        Dim name As String
        Dim i As Integer
        Dim tmp As String

        'selected index of > 0 means something is selected, otherwise null
        If lstDevices.SelectedIndex < 1 Or lstDevices.SelectedIndex >= lstDevices.Items.Count Then Return ""

        'Pull out the name up to the first tab delim
        tmp = lstDevices.Items(lstDevices.SelectedIndex)
        i = InStr(tmp, vbTab)
        ' InStr is 1-based. A result of 0 means there is no tab, and 1 means the name is empty.
        ' Both return "".
        If i < 2 Then Return ""
        Return Strings.Left(tmp, i - 1)

    End Function

    'Remove all loops - get verification from the user first
    Private Sub btmRmvAll_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btmRmvAll.Click
        Dim result As Long
        Dim msg As String
        Dim i As Integer

        msg = "Are you sure you want to remove all loops from the server configuration?"
        result = MsgBox(msg, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, _
                        "Remove All Loops")

        If result = vbYes Then

            QUAVOVEXCfg.bDirty = True
            btnSave.Enabled = True

            'Reset all of the controllers to no device assigned
            For i = 0 To UBound(QUAVOVEXCfg.Devices)
                QUAVOVEXCfg.Devices(i).Name = ""
                QUAVOVEXCfg.Devices(i).ID = -1
                QUAVOVEXCfg.Devices(i).DevID = "none"
            Next i
            UpdateListBox()
        End If
    End Sub

    'Removes the selected device from the configuration after putting up a 
    'verification dialog.
    Private Sub btnRemove_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnRemove.Click
        Dim name As String
        Dim result As Long
        Dim msg As String
        Dim i As clsCtrlConfig

        'See if an item is selected.
        name = GetSelectedControllerName()
        If name = "" Then
            MsgBox("Select an item before clicking Remove", _
                    MsgBoxStyle.OkOnly, _
                    "QUAVOVEX RS232 Device Interface Kit")
            Exit Sub
        End If

        msg = "Are you sure you want to remove loop " & name & " from the server configuration?"
        result = MsgBox(msg, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, _
                        "Remove Loop")

        If result = vbYes Then

            QUAVOVEXCfg.bDirty = True
            btnSave.Enabled = True

            'Determine the controller object from the name
            i = QUAVOVEXCfg.GetControllerByName(name)

            If i IsNot Nothing Then
                i.DevID = "none"
                i.Name = ""
                i.ID = -1
            End If

            UpdateListBox()
        End If
    End Sub

    'Writes out the contents of the memory image of the device configuration to
    'an .XML file.
    Private Function WriteXMLFile(ByVal FileName As String) As Boolean

        Dim path As String
        Dim ppos As Integer
        Dim cpos As Integer

        ' The folder is only created when the file does not exist yet.
        If Not IO.File.Exists(FileName) Then
            path = ""
            ppos = InStr(FileName, "\")
            cpos = 1
            ' This finds the position of the last backslash. For "C:\a\b.xml" it gives 5, and Left
            ' returns "C:\a\".
            While ppos > 0
                cpos = ppos
                ppos = InStr(cpos + 1, FileName, "\")
            End While
            path = Strings.Left(FileName, cpos)
            IO.Directory.CreateDirectory(path)
        End If

        'Create an instance of the XmlTextWriter object.
        Dim writer As XmlTextWriter
        Try
            writer = New XmlTextWriter(FileName, System.Text.Encoding.UTF8)
        Catch ex As Exception
            ' If the file cannot be opened, the exception text is shown, nothing is written and
            ' False is returned.
            MsgBox(ex.ToString)
            Return False
        End Try

        'Begin writing records to the xml file
        writer.Formatting = Formatting.Indented
        writer.WriteStartDocument()
        writer.WriteStartElement("DEVICE_TABLE")

        'Write out the general config section
        WriteSysCfg(writer)
        ' The file order is SYSCONFIG, then DEVICELIST, then for each configured device its
        ' element followed by its RefreshRate element.
        WriteDevList(writer)

        'Write out the specific device configurations - only write to file
        'for devicies that have a driver assigned.
        Dim i As Integer
        For i = 0 To 7
            ' Slots marked "none" write no device section. They appear only as "none" entries in
            ' DEVICELIST.
            If QUAVOVEXCfg.Devices(i).DevID <> "none" Then WriteDevConfig(writer, QUAVOVEXCfg.Devices(i))
        Next i

        writer.WriteEndElement()
        writer.WriteEndDocument()
        writer.Close()
        Return True
    End Function

    'Utility function used to write a key/value pair to the xml stream.
    Private Sub AddXMLItem(ByVal writer As XmlTextWriter, _
                           ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub

    'Writes a comment and the key/value pairs to the file.  Uses the helper
    'function AddXMLItem.
    '
    'All key/value pairs are fixed for this write - but at least they are
    'now in an editable xml file.
    Private Sub WriteSysCfg(ByVal writer As XmlTextWriter)

        writer.WriteStartElement("SYSCONFIG")

        writer.WriteComment("Wizard generated configuration file.")
        ' Now is turned into text using the current culture's date format.
        AddXMLItem(writer, "date", Now)
        AddXMLItem(writer, "version", "1.00")

        writer.WriteComment("debug logger option settings")
        writer.WriteComment("NONE=0,CRITICAL=1,ERR=2,WARNING=4,INFO=8,DEBUG=16,OTHER=32,ALL=255")
        ' By the comment written above, 2 selects the ERR level.
        AddXMLItem(writer, "logoption", "2")

        writer.WriteEndElement()

    End Sub

    'Writes a record to the xml file which defines the list of device 
    'configurations (which really is a list of unique ids) 
    Private Sub WriteDevList(ByVal writer As XmlTextWriter)

        Dim DevCount As Integer = 0
        Dim i As Integer
        Dim DevMax As Integer = 8


        writer.WriteStartElement("DEVICELIST")

        writer.WriteComment("Contains current defined devices")

        writer.WriteComment("Assign name of device configuration data, none if not defined")

        'Determine how many devices are actually configured.
        For i = 0 To 7
            'save count of those devices with a driver assigned
            If QUAVOVEXCfg.Devices(i).DevID <> "none" Then
                DevCount = DevCount + 1
                ' Configured devices are packed into keys 1, 2, ... whatever slot they sit in. For
                ' example, with slots 0 and 3 configured, key 1 and key 2 carry their DevIDs and
                ' keys 3 to 8 are "none".
                AddXMLItem(writer, DevCount, QUAVOVEXCfg.Devices(i).DevID)
            End If
        Next i

        'If fewer devices are configured than the max then fill in the rest of the
        'blanks with "none" so that the driver config so there will be 8 entries
        'in the config file (whether used or nor.  A bit strange from a config appocah
        'pont of view, but because all 8 "slots" are displayed in the user interface
        'it ensures there is a config for each slot.  If this becomes a big issue then we can
        'revist the idea.

        If DevCount < DevMax Then
            ' This writes keys DevCount+1 through 8, so the list always has exactly 8 items.
            For i = DevCount To 7
                AddXMLItem(writer, i + 1, "none")
            Next i
        End If

        writer.WriteComment("Serial communicaion receive timeout")
        AddXMLItem(writer, "comtimeout", "1000")

        writer.WriteComment("Maximum number of devices")
        AddXMLItem(writer, "maxdevices", CType(MAXDEVICES, String))

        writer.WriteEndElement()
    End Sub

    Private Sub WriteDevConfig(ByVal writer As XmlTextWriter, ByVal Device As clsCtrlConfig)

        'Write out the header for this controller element and the key/value elements that
        'define out to communicate with this device.  Create a secondary stanza that lists
        'a polling refresh time for each parameter.
        writer.WriteStartElement(Device.DevID)
        writer.WriteComment("Device definition")
        AddXMLItem(writer, "name", Device.Name)
        AddXMLItem(writer, "id", CType(Device.ID, String))
        AddXMLItem(writer, "port", Device.Port)
        AddXMLItem(writer, "driver", Device.DriverFile)
        AddXMLItem(writer, "driverID", Device.DriverID)
        AddXMLItem(writer, "units", Device.Units)
        ' This value names the sibling element written below, so the two strings must stay
        ' identical.
        AddXMLItem(writer, "readrefresh", Device.DevID & "RefreshRate")

        writer.WriteEndElement()

        writer.WriteStartElement(Device.DevID & "RefreshRate")
        writer.WriteComment("Loop read refresh rate in seconds")
        AddXMLItem(writer, "PV", "1")
        AddXMLItem(writer, "SP", "2")
        AddXMLItem(writer, "OU", "10")
        AddXMLItem(writer, "UNITS", "30")
        AddXMLItem(writer, "MODE", "10")

        writer.WriteEndElement()

    End Sub

    Private Sub UpdateStatus()
        Dim tmp As String

        lblRefresh.Visible = True

        For i As Integer = 0 To 7
            If QUAVOVEXCfg.Devices(i).DevID <> "none" And _
               QUAVOVEXCfg.Devices(i).Port <> "" Then

                ' This takes the port number from the end of the port string, for example "COM3"
                ' gives "3" and "COM12" gives "12". CInt throws if those characters are not
                ' digits.
                If Len(QUAVOVEXCfg.Devices(i).Port) = 4 Then
                    tmp = Strings.Right(QUAVOVEXCfg.Devices(i).Port, 1)
                Else
                    tmp = Strings.Right(QUAVOVEXCfg.Devices(i).Port, 2)
                End If

                lblRefresh.Text = "Updating Status - Device " & i & " - Please Wait..."
                Me.Refresh()

                If SerDev(i) IsNot Nothing Then
                    ' Any device from an earlier poll is closed before a new one is created on the
                    ' same slot.
                    SerDev(i).CloseDevice()
                    SerDev(i) = Nothing
                End If

                SerDev(i) = New clsSerialDevice(QUAVOVEXCfg.RS232CFGPATH & QUAVOVEXCfg.Devices(i).DriverFile, _
                                            QUAVOVEXCfg.Devices(i).ID, CInt(tmp), PortMgr)
                ' This blocks the UI thread for 3 seconds per configured device, which is about 24
                ' seconds with all eight slots in use. The timer cannot tick during that time, and
                ' only the Refresh calls repaint the form.
                Thread.Sleep(3000)

                If SerDev(i).Status = StatusEnum.Good Then
                    QUAVOVEXCfg.Devices(i).Status = "Active"
                Else
                    QUAVOVEXCfg.Devices(i).Status = "InActive"
                End If

                ' SendFlag is cleared at the first configured device that has a port, so the
                ' command goes to that device only. Text that is not numeric is not sent.
                If SendFlag = True Then
                    SendFlag = False
                    If IsNumeric(txtSend.Text) Then SerDev(i).SendCmd(CSng(txtSend.Text))

                End If

            Else
                ' Slots with no driver or no port are always shown as InActive.
                QUAVOVEXCfg.Devices(i).Status = "InActive"
            End If
        Next
        lblRefresh.Visible = False

    End Sub

    'Close the form - 
    Private Function CloseForm() As Boolean
        Dim msg As String
        Dim result As Long
        Dim i As Integer

        If QUAVOVEXCfg.bDirty Then
            msg = "Changes have been made to the configuration - do you wish to save them?"
            result = MsgBox(msg, MsgBoxStyle.YesNoCancel, "Close Server Setup")
            ' Cancel, or Yes with a file that cannot be written, aborts the close. No closes without
            ' writing the file.
            If result = vbCancel Then
                Return True
            ElseIf result = vbYes AndAlso Not WriteXMLFile(QUAVOVEXCfg.RS232CFGFILE) Then
                Return True
            End If
        End If

        btnClose.Enabled = False
        'If the status dialog is up then close it
        If fStat IsNot Nothing Then
            fStat.Close()
            fStat = Nothing
        End If

        Me.Text = Me.Text & "  -- Closing"

        'Close all of the devices and port manager down.
        For i = 0 To 7
            If SerDev(i) IsNot Nothing Then
                SerDev(i).CloseDevice()
                SerDev(i) = Nothing
            End If
        Next i

        ' The port manager is released only after every device that uses it has been closed.
        PortMgr = Nothing

        Return False
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'Guard against Timer execution'
        If InTimer = True Then
            Exit Sub
        End If

        InTimer = True
        ' The list is rebuilt on every tick so the PV and status columns stay current, but the
        ' devices are only re-polled when StatusFlag is set.
        If StatusFlag = True Then
            UpdateStatus()
            StatusFlag = False
        End If
        UpdateListBox()

        InTimer = False

    End Sub


    Private Sub btnSend_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnSend.Click
        'Send a message
        StatusFlag = True
        ' The command is sent during the next status poll, which the flag above triggers.
        SendFlag = True
    End Sub

    Private Sub lstDevices_SelectedIndexChanged(ByVal sender As System.Object, _
                                                ByVal e As System.EventArgs) Handles lstDevices.SelectedIndexChanged
        ' This rebuild redraws the rows in their new selection colours. The InUpdateLB guard stops
        ' the rebuild from re-entering itself.
        UpdateListBox()
    End Sub
End Class
