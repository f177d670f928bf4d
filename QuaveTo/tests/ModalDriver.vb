Imports System.Reflection

''' <summary>
''' Works the program's modal windows from inside their own message loop. Each step waits until a
''' visible window of the named type is open (MessageBoxForm for MsgBox) and then acts on it. The
''' text of every message box answered is kept in Messages.
''' </summary>
Friend Class ModalDriver
    Implements IDisposable

    Private ReadOnly Steps As New List(Of KeyValuePair(Of String, Func(Of Form, Boolean)))
    Private Pending As Boolean
    Private WithEvents Ticker As New Timer With {.Interval = 50}
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        Ticker.Start()
    End Sub

    ''' <summary>Queues an action on the next window of that type; it returns False to be called again.</summary>
    Public Sub OnForm(ByVal TypeName As String, ByVal Action As Func(Of Form, Boolean))
        Steps.Add(New KeyValuePair(Of String, Func(Of Form, Boolean))(TypeName, Action))
    End Sub

    ''' <summary>Queues the answer to the next message box.</summary>
    Public Sub Answer(ByVal Result As DialogResult)
        OnForm("MessageBoxForm", Function(box)
                                     Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                     box.DialogResult = Result
                                     Return True
                                 End Function)
    End Sub

    Public ReadOnly Property Done As Boolean
        Get
            Return Steps.Count = 0 And Not Pending
        End Get
    End Property

    ''' <summary>
    ''' The action is posted rather than run in the tick, so a window it opens is worked by the
    ''' next step while the action waits for it.
    ''' </summary>
    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        If Pending OrElse Steps.Count = 0 Then Return
        For Each f As Form In Application.OpenForms
            If f.Visible AndAlso f.GetType().Name = Steps(0).Key Then
                Dim s As KeyValuePair(Of String, Func(Of Form, Boolean)) = Steps(0)
                Steps.RemoveAt(0)
                Pending = True
                f.BeginInvoke(New MethodInvoker(Sub()
                                                    Pending = False
                                                    If Not s.Value(f) Then Steps.Insert(0, s)
                                                End Sub))
                Return
            End If
        Next
    End Sub

    ''' <summary>Lets the message loop run for the given time.</summary>
    Public Shared Sub Pump(ByVal Milliseconds As Integer)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(Milliseconds)
        Do While DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
