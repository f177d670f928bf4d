''' <summary>
''' Shows a small status window for a serial device server and owns its notification-area icon.
''' Other code pushes the latest value, quality, timestamp and device status in as strings through
''' the four properties. A timer, switched on when the form is activated, copies them and a refresh
''' counter into the text box while the form is visible. The constructor creates the tray icon,
''' whose only menu entry reopens the form; OK just hides it, and closing the form disposes the
''' icon.
''' </summary>
Public NotInheritable Class frmStatus
    Private PVStr As String
    Private SDStat As String
    Private Qual As String
    Private TStamp As String
    Dim TrayIcon As NotifyIcon
    ''' <summary>
    ''' Declared with upper bound 0, so it holds exactly one menu item.
    ''' </summary>
    Dim MenuItems(0) As MenuItem


    Public Property PV() As String
        Get
            Return PVStr
        End Get
        Set(ByVal value As String)
            PVStr = value
        End Set
    End Property
    Public Property SerDevStatus() As String
        Get
            Return SDStat
        End Get
        Set(ByVal STATUS As String)
            SDStat = STATUS
        End Set
    End Property
    Public Property Quality() As String
        Get
            Return Qual
        End Get
        Set(ByVal value As String)
            Qual = value
        End Set
    End Property
    Public Property TimeStamp() As String
        Get
            Return TStamp
        End Get
        Set(ByVal value As String)
            TStamp = value
        End Set
    End Property

    Private Sub frmStatus_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' The shown code never turns the timer off, so it keeps ticking after the form is hidden.
        Timer1.Enabled = True
    End Sub

    Private Sub frmStatus_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RemoveIcon()
    End Sub
    Public Sub RemoveIcon()

        Try
            If Not (TrayIcon Is Nothing) Then
                ' The icon is shown and then hidden so the hide always counts as a change before
                ' the icon is disposed.
                Me.TrayIcon.Visible = True
                Me.TrayIcon.Visible = False
                Me.TrayIcon.Dispose()
                ' Clearing the field makes any later call do nothing.
                TrayIcon = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        ' The form is hidden rather than closed, so the tray icon stays and ShowStatus can bring
        ' the form back.
        Me.Visible = False

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' While the form is hidden, ticks leave the text unchanged.
        If (Me.Visible) Then
            ' The first line replaces the old text, and the later lines append, each ending with a
            ' carriage return and line feed.
            TextBoxDescription.Text = "Refresh Counter = " & QUAVOVEXCfg.RefreshCount & Chr(13) + Chr(10)
            TextBoxDescription.Text += "PV: " & PVStr & Chr(13) + Chr(10)
            TextBoxDescription.Text += "Quality: " & Qual & Chr(13) + Chr(10)
            TextBoxDescription.Text += "TimeStamp: " & TStamp & Chr(13) + Chr(10)
            TextBoxDescription.Text += "Dev Stat: " & SDStat & Chr(13) + Chr(10)
            Me.Refresh()
        End If
    End Sub
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeTrayIcon()
    End Sub
    Private Sub InitializeTrayIcon()

        Me.TrayIcon = New NotifyIcon
        Me.TrayIcon.Icon = Me.Icon
        Me.TrayIcon.Text = "QUAVOVEX RS232 Device Interface Kit Opc Server"
        Me.TrayIcon.Visible = True
        Me.MenuItems(0) = New MenuItem("Server Status", New EventHandler(AddressOf Me.ShowStatus))
        Dim mnu As New ContextMenu(MenuItems)
        Me.TrayIcon.ContextMenu = mnu
    End Sub

    Public Sub ShowStatus(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Show()
    End Sub


End Class
