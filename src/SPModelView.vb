''' <summary>
''' A setpoint controller on the dashboard. Its template binds the control's members and formats
''' each number through Converter.
''' </summary>
Public Class SPModelView

    Public ReadOnly Property Control As SPControl
    Public ReadOnly Property Converter As ComponentBasedConverter

    Public Sub New(ByVal sp As SPControl, ByVal converter As ComponentBasedConverter)
        _Control = sp
        _Converter = converter
    End Sub
End Class
