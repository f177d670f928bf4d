''' <summary>
''' Passes each host call for adding items, writing values, reading properties and shutdown to one
''' adapter, which the constructor creates and gives a reference to this plug-in; each call checks
''' for a missing adapter first.
''' </summary>
Public Class AppPlugin
    Inherits GenericServer

    Private Adapter As clsQUAVOVEXGenAdapter

    ' Used to add server items
    Public Function CreateServerItems(ByVal pszParams As String) As Integer

        If Adapter Is Nothing Then
            ' Nothing in an Integer function yields 0, the same value as S_OK, so the caller gets
            ' S_OK's value when no adapter exists.
            Return Nothing
        Else
            Return Adapter.CreateServerItems(pszParams)
        End If
    End Function

    ' Handler for any clean shutdown requirements
    Public Sub ShutdownSignal()
        If Not Adapter Is Nothing Then Adapter.ShutdownSignal()
    End Sub

    Public Function WriteItems(ByVal values As DeviceItemValue(), ByRef errors() As Integer) As Integer

        If Adapter Is Nothing Then
            Return Nothing
        Else
            ' The adapter fills the ByRef errors array, and its result is returned as is.
            Return Adapter.WriteItems(values, errors)
        End If

    End Function

    ' Return list of known properties on a device
    Public Function QueryProperties(ByVal ItemHandle As Integer, ByRef numProp As Integer, ByRef IDs() As Integer, ByRef Names() As String, ByRef Descriptions() As String, ByRef Values() As Object) As Integer

        If Adapter Is Nothing Then
            Return Nothing
        Else
            Return Adapter.QueryProperties(ItemHandle, numProp, IDs, Names, Descriptions, Values)
        End If

    End Function

    ' Get a single property value from the device 
    Public Function GetPropertyValue(ByVal ItemHandle As Integer, ByVal pID As Integer, ByRef Value As Object) As Integer

        If Adapter Is Nothing Then
            Return Nothing
        Else
            Return Adapter.GetPropertyValue(ItemHandle, pID, Value)
        End If

    End Function

    Public Sub New()
        MyBase.New()
        ' Created after the base constructor has run, and given Me so the adapter works with this
        ' instance.
        Adapter = New clsQUAVOVEXGenAdapter(Me)
    End Sub


End Class
