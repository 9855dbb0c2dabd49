''' <summary>
''' Writes values to one named property of one object.
''' </summary>
Public Class SetProperty

    Private ReadOnly target As Object
    Private ReadOnly propertyName As String

    Public Sub New(ByVal target As Object, ByVal propertyName As String)
        Me.target = target
        Me.propertyName = propertyName
    End Sub

    Public Sub SetValue(ByVal value As Object)
        CallByName(target, propertyName, CallType.Let, value)
    End Sub
End Class
