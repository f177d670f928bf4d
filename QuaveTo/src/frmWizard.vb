' Three-panel wizard that edits a controller object supplied through SetCtrlrRef: panel 1 picks a
' serial port, panel 2 a driver file and one of its parameters, panel 3 the controller name and
' units. Load copies the controller's values into working fields, and the Next, Back, list and
' text handlers change only those copies. Nothing is written back to the controller until Finish
' passes its name check, which is also the only place Cancel becomes False. SetCtrlrRef must be
' called before the form loads, and EditStep chooses whether the wizard opens on the port panel or
' on the naming panel.
Partial Class frmWizard
    Private mCtrlr As clsCtrlConfig
    Private mPort As String
    ''' <summary>
    ''' Stays True unless Finish succeeds. Callers read Cancel after the form closes.
    ''' </summary>
    Private mCancel As Boolean = True
    ''' <summary>
    ''' Load handles only 1 and 3; any other value skips the panel setup but still copies the
    ''' controller fields.
    ''' </summary>
    Private mEditStep As Integer = 1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Load reads every working field from this object and Finish writes them back to it, so it
    ''' must be set before the form is shown.
    ''' </summary>
    Public Sub SetCtrlrRef(ByVal Ref As clsCtrlConfig)
        mCtrlr = Ref
    End Sub

    Public ReadOnly Property Cancel() As Boolean
        Get
            Cancel = mCancel
        End Get
    End Property

    Public WriteOnly Property EditStep() As Integer
        Set(ByVal Value As Integer)
            mEditStep = Value
        End Set
    End Property

    Private Sub frmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a controller there is nothing to edit, so the form hides and neither the fields
        ' nor the port timer are set up.
        If mCtrlr Is Nothing Then
            Me.Hide()
            Exit Sub
        End If

        Me.Top = 160
        Me.Left = 180
        ' Step 3 opens straight on the naming panel with Finish enabled, so only name and units
        ' change unless the user goes Back.
        Select Case mEditStep
            Case 1
                Panel1.Visible = True
                Panel2.Visible = False
                Panel3.Visible = False
                cmdBack.Enabled = False
                cmdFinish.Enabled = False
            Case 3
                Panel1.Visible = False
                Panel2.Visible = False
                Panel3.Visible = True
                cmdBack.Enabled = True
                cmdNext.Enabled = False
                cmdFinish.Enabled = True
                Label9.Visible = False
        End Select
        ' Edits go to these copies, so closing with Cancel leaves mCtrlr unchanged.
        mPort = mCtrlr.Port
        mDriverFile = mCtrlr.DriverFile
        mDriverID = mCtrlr.DriverID
        mLpName = mCtrlr.Name
        mParam = mCtrlr.ID
        mUnits = mCtrlr.Units
        txtCtrlName.Text = mCtrlr.Name
        txtUnits.Text = mCtrlr.Units

        cmbPort.Items.Clear()
        ' The port list is filled in Timer1_Tick after Load returns, and that tick hides txtWait
        ' when it is done.
        Timer1.Enabled = True
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        mCancel = True
        Me.Close()
    End Sub

    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        'screen 1
        If Panel1.Visible = True Then
            Dim X As Integer
            Dim PortNum As Integer
            Dim ValidPorts As Integer = 0
            ' Scans all eight device slots, skipping empty ones ("none") and the device being
            ' edited, and counts other devices already on the chosen port. For example, three
            ' other devices on COM3 give ValidPorts = 3 and the wizard goes on; eight would stop
            ' it.
            For X = 0 To 7
                If QUAVOVEXCfg.Devices(X).DevID <> "none" And QUAVOVEXCfg.Devices(X).DevID <> mCtrlr.DevID Then
                    If QUAVOVEXCfg.Devices(X).Port = cmbPort.SelectedItem Then
                        ValidPorts += 1
                    Else
                        ' Takes everything after the first three characters of the port name, so
                        ' "COM12" yields 12.
                        PortNum = CInt(Microsoft.VisualBasic.Right(QUAVOVEXCfg.Devices(X).Port, Len(QUAVOVEXCfg.Devices(X).Port) - 3))
                    End If
                End If
            Next
            If ValidPorts >= 8 Then
                MsgBox(CStr(8) & " devices are already assigned to this port.")
                Exit Sub
            End If

            'check to see that we don't already have 8 ports in use
            Dim numPorts As Integer = 0
            If numPorts >= 8 Then
                MsgBox("A maximum of " & CStr(8) & " COM ports are allowed.", , "RS232 Device Interface Kit")
                Exit Sub
            End If

            ' The chosen port is recorded only after the count check passes.
            mPort = CStr(cmbPort.SelectedItem)

            Panel1.Visible = False
            Panel2.Visible = True
            cmdBack.Enabled = True
            ' Next stays disabled on panel 2 until a parameter is selected in lstParams.
            cmdNext.Enabled = False

            ' Rebuilding the driver list preselects the current driver file, which raises
            ' lstDrivers_SelectedIndexChanged and refills the parameters.
            RefreshDrivers()

            'screen 2
        ElseIf Panel2.Visible = True Then

            Dim X As Integer
            ' Several devices may share a port only if they all use the same driver ID. The edited
            ' device and empty slots are ignored.
            For X = 0 To 7
                If QUAVOVEXCfg.Devices(X).DevID <> mCtrlr.DevID And QUAVOVEXCfg.Devices(X).DevID <> "none" Then
                    If QUAVOVEXCfg.Devices(X).Port = mPort And QUAVOVEXCfg.Devices(X).DriverID <> mDriverID Then
                        MsgBox(mPort & " is already in use with a different device driver.", , "RS232 Device Interface Kit")
                        Exit Sub
                    End If
                End If
            Next

            ' mLpName holds the controller's name or the user's earlier edit, so the textbox shows
            ' that value again.
            txtCtrlName.Text = mLpName
            Panel2.Visible = False
            Panel3.Visible = True
            cmdNext.Enabled = False
            cmdFinish.Enabled = True

        End If
    End Sub

    Private Sub cmdFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFinish.Click
        ' The name is accepted if it is unchanged or if QUAVOVEXCfg.GetControllerByName finds no
        ' controller with it.
        If mLpName = mCtrlr.Name Or QUAVOVEXCfg.GetControllerByName(mLpName) Is Nothing Then
            mCtrlr.ID = mParam
            mCtrlr.DriverID = mDriverID
            mCtrlr.DriverFile = mDriverFile
            mCtrlr.Name = mLpName
            mCtrlr.Port = mPort
            mCtrlr.Units = mUnits
            mCancel = False
            Me.Close()
        Else
            'Name is taken 
            MsgBox("The controller name already exists.  Please enter a unique name.", , "RS232 Device Interface Kit")
        End If
    End Sub

    ''' <summary>
    ''' Panel 1 needs no branch, because Back is disabled there.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        'screen 1
        If Panel2.Visible = True Then
            Panel2.Visible = False
            Panel1.Visible = True
            cmdBack.Enabled = False
        ElseIf Panel3.Visible = True Then
            'screen 2
            Panel3.Visible = False
            Panel2.Visible = True
            cmdNext.Enabled = True
            cmdFinish.Enabled = False

            ' Reselecting the saved driver file refreshes the parameters, and selecting a
            ' parameter turns Next back on.
            RefreshDrivers()
        End If
    End Sub

    Private Sub Label12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label12.Click

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim sPorts As String
        ' Load clears cmbPort before the timer starts, and the timer is disabled on both exits, so
        ' the ports are added once.
        For Each sPorts In My.Computer.Ports.SerialPortNames
            cmbPort.Items.Add(sPorts)
        Next
        ' Defaults to the first port, then the loop below switches to the controller's saved port
        ' if it is present.
        If cmbPort.Items.Count > 0 Then cmbPort.SelectedIndex = 0
        Dim X As Integer
        For X = 0 To cmbPort.Items.Count - 1
            If cmbPort.Items(X) = mPort Then
                cmbPort.SelectedIndex = X
                Timer1.Enabled = False
                txtWait.Visible = False
                Exit Sub
            End If
        Next
        txtWait.Visible = False
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Each driver file adds exactly one entry to lstDrivers (its driver ID or a placeholder), so a
    ''' list index maps directly back to ListItems.
    ''' </summary>
    Private Sub RefreshDrivers()
        Dim CfgMgr As New clsConfigMgr
        Dim DID As String
        Dim CfgFile As String
        Dim X As Integer
        Dim Y As Integer

        CfgMgr.SerialDriverPath = QUAVOVEXCfg.RS232CFGPATH
        ListItems = CfgMgr.FileList

        CfgFile = mDriverFile
        ' Drops everything up to the first backslash until none remain, e.g. "C:\drv\a.cfg"
        ' becomes "drv\a.cfg" and then "a.cfg", so the bare file name is compared with each
        ' ListItems entry.
        Y = InStr(CfgFile, "\")
        Do While Y > 0
            CfgFile = Microsoft.VisualBasic.Right(CfgFile, Len(CfgFile) - Y)
            Y = InStr(CfgFile, "\")
        Loop

        lstDrivers.Items.Clear()
        lstDrivers.SelectedIndex = -1
        If Not ListItems Is Nothing Then
            For X = 0 To UBound(ListItems)
                DID = CfgMgr.GetDriverID(ListItems(X))
                If DID = "" Then
                    lstDrivers.Items.Add("No Driver ID")
                Else
                    lstDrivers.Items.Add(DID)
                End If

                ' Selecting the matching entry raises SelectedIndexChanged, which sets mDriverFile
                ' and mDriverID and fills the parameter list.
                If CfgFile = ListItems(X) Then
                    lstDrivers.SelectedIndex = X
                End If
            Next
        End If
    End Sub
    Private Sub FillParamsList(ByVal CfgFile As String)
        Dim CfgMgr As New clsConfigMgr
        Dim strParams() As String
        Dim X As Integer

        CfgMgr.SerialDriverPath = QUAVOVEXCfg.RS232CFGPATH
        strParams = CfgMgr.GetParamList(CfgFile, 0)

        lstParams.Items.Clear()
        lstParams.SelectedIndex = -1
        If Not strParams Is Nothing Then
            For X = 0 To UBound(strParams)
                If Not strParams(X) = "" Then
                    lstParams.Items.Add(strParams(X))
                    ' Preselects the saved parameter, which raises lstParams_SelectedIndexChanged
                    ' and enables Next.
                    If mParam = X Then lstParams.SelectedIndex = X
                End If
            Next
        End If
    End Sub

    Private Sub lstDrivers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstDrivers.SelectedIndexChanged
        Dim Index As Integer

        Index = lstDrivers.SelectedIndex

        ' The range check ignores the -1 set while the list is cleared. mDriverID takes the
        ' displayed text, which can be the "No Driver ID" placeholder.
        If Index >= 0 And Index <= UBound(ListItems) Then
            mDriverFile = ListItems(Index)
            mDriverID = CStr(lstDrivers.SelectedItem)
            FillParamsList(ListItems(Index))
        End If
    End Sub

    Private Sub lstParams_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstParams.SelectedIndexChanged
        ' Clearing the list sets this to -1, which leaves Next as it was.
        mParam = lstParams.SelectedIndex
        If mParam >= 0 Then cmdNext.Enabled = True
    End Sub
    Private Sub txtCtrlName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCtrlName.TextChanged
        mLpName = txtCtrlName.Text
    End Sub

    ''' <summary>
    ''' Array of driver file names filled by RefreshDrivers, in the same order as the items in
    ''' lstDrivers.
    ''' </summary>
    Private ListItems() As String
    Private mDriverFile As String
    Private mDriverID As String
    Private mParam As Integer
    Private mLpName As String
    Private mUnits As String

    Private Sub txtUnits_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUnits.TextChanged
        mUnits = txtUnits.Text
    End Sub
End Class
