' Stand-in for My.Computer.Ports.SerialPortNames, compiled only off Windows. Mono's SerialPort opens
' COMn as the file of that name in the working folder, where the stand-in instrument links COM1 to
' COM8; Mono's Microsoft.VisualBasic lists /dev devices instead, so the COM ports are listed here.
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Ports As SerialPortsInFolder
            Get
                Return New SerialPortsInFolder
            End Get
        End Property
    End Class

    Friend Class SerialPortsInFolder
        ''' <summary>The names of the COM* entries of the current folder, sorted.</summary>
        Public ReadOnly Property SerialPortNames As String()
            Get
                Dim Names() As String = System.IO.Directory.GetFileSystemEntries(".", "COM*")
                For X As Integer = 0 To Names.Length - 1
                    Names(X) = System.IO.Path.GetFileName(Names(X))
                Next
                Array.Sort(Names)
                Return Names
            End Get
        End Property
    End Class
End Namespace
