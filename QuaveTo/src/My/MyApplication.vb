Namespace My
  Partial Friend Class MyApplication
    ''' <summary>
    ''' Makes frmConfig the main form the application opens at startup.
    ''' </summary>
    Protected Overrides Sub OnCreateMainForm()
      Me.MainForm = New frmConfig
    End Sub
  End Class
End Namespace
