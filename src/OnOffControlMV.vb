Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' A button on the dashboard: its name, and IsOn as the given binding keeps it.
''' </summary>
Public Class OnOffControlMV
    Inherits DependencyObject

    Public Shared Property dpIsOn As DependencyProperty = DependencyProperty.Register("IsOn", GetType(Boolean), GetType(OnOffControlMV))

    Public ReadOnly Property FriendlyName As String

    Public Property IsOn As Boolean
        Get
            Return GetValue(dpIsOn)
        End Get
        Set(ByVal value As Boolean)
            SetValue(dpIsOn, value)
        End Set
    End Property

    Public Sub New(ByVal friendlyName As String, ByVal isOn As Binding)
        _FriendlyName = friendlyName
        BindingOperations.SetBinding(Me, dpIsOn, isOn)
    End Sub
End Class
