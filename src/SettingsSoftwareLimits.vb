' Stores the software min and max limits as XML attributes and keeps them inside the warning range
' of the sibling SettingsAlarmLimits setting from the parent. Initialize subscribes to changes of
' that setting's MinWarning and MaxWarning and clamps once right away. It then hands over to the
' base initialization. When the instance is already initialized, Initialize returns at once, so
' the subscription is made only once.
Imports System.Xml.Serialization
Imports System.ComponentModel

Public Class SettingsSoftwareLimits
    Inherits ASetting

    Private _minValue As Single
    Private _maxValue As Single

    ''' <summary>
    ''' The LOWER Industry-norm value you can assign to the instrument.
    ''' </summary>
    <XmlAttribute>
    Public Property MinValue As Single
        Get
            Return _minValue
        End Get
        Set(value As Single)
            If _minValue <> value Then
                _minValue = value
                PropertyChange(NameOf(MinValue))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The HIGHER Industry-norm value you can assign to the instrument.
    ''' </summary>
    <XmlAttribute>
    Public Property MaxValue As Single
        Get
            Return _maxValue
        End Get
        Set(value As Single)
            If _maxValue <> value Then
                _maxValue = value
                PropertyChange(NameOf(MaxValue))
            End If
        End Set
    End Property

    Public Sub HandleWarningLimitChange(obj As SettingsAlarmLimits, args As PropertyChangedEventArgs)
        ' Clamping only narrows the range. With MinValue 5 and MinWarning 10, MinValue becomes 10.
        ' With MinValue 12, it stays 12. The args parameter is never read, which lets Initialize
        ' pass Nothing.
        If MinValue < obj.MinWarning Then MinValue = obj.MinWarning
        If MaxValue > obj.MaxWarning Then MaxValue = obj.MaxWarning
    End Sub

    Public Overrides Sub Initialize()
        If Intialized Then Return
        Dim warningLimits = parent.GetSetting(Of SettingsAlarmLimits)()
        If warningLimits IsNot Nothing Then
            ' Uses the weak event manager, filtered by property name, so only changes to these two
            ' warning properties trigger a clamp.
            PropertyChangedEventManager.AddHandler(warningLimits, AddressOf HandleWarningLimitChange, NameOf(warningLimits.MinWarning))
            PropertyChangedEventManager.AddHandler(warningLimits, AddressOf HandleWarningLimitChange, NameOf(warningLimits.MaxWarning))
            ' Applies the clamp once at once, so limits loaded from XML already respect the
            ' current warning range before any change arrives.
            HandleWarningLimitChange(warningLimits, Nothing)
        End If
        MyBase.Initialize()
    End Sub
End Class
