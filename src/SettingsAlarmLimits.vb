' Stores alarm and warning bounds as four Single attributes and raises a change notification only
' when a value actually changes. On first initialization it records which hardware type and id the
' owning settings object stands for.
Imports System.Xml.Serialization
Public Class SettingsAlarmLimits
    Inherits ASetting
    Private _minAlarmValue As Single
    Private _maxAlarmValue As Single
    Private _minWarningValue As Single
    Private _maxWarningValue As Single

    Sub New()

    End Sub
    <XmlAttribute> Public Property MinAlarm As Single
        Get
            Return _minAlarmValue
        End Get
        Set(value As Single)
            ' Equal values are ignored, so reassigning the current limit raises no PropertyChange;
            ' the other three setters follow the same pattern.
            If _minAlarmValue <> value Then
                _minAlarmValue = value
                PropertyChange("MinAlarm")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property MaxAlarm As Single
        Get
            Return _maxAlarmValue
        End Get
        Set(value As Single)
            If _maxAlarmValue <> value Then
                _maxAlarmValue = value
                PropertyChange("MaxAlarm")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property MinWarning As Single
        Get
            Return _minWarningValue
        End Get
        Set(value As Single)
            If _minWarningValue <> value Then
                _minWarningValue = value
                PropertyChange("MinWarning")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property MaxWarning As Single
        Get
            Return _maxWarningValue
        End Get
        Set(value As Single)
            If _maxWarningValue <> value Then
                _maxWarningValue = value
                PropertyChange("MaxWarning")
            End If
        End Set
    End Property
    Dim controlType As PLCDefinitions.PLCHARDWARETYPE
    Dim bitId As UInteger
    Public Overrides Sub Initialize()
        ' Setup runs only while Intialized is False.
        If Not Intialized Then
            ' The parent decides the hardware type: a controller gives CONTROLS with its
            ' ControllerId, and a readout gives GAUGES with its ReadoutId. Any other parent,
            ' including Nothing, throws before the base initialization runs.
            If TypeOf parent Is GlobalControllerSettings Then
                controlType = PLCDefinitions.PLCHARDWARETYPE.CONTROLS
                bitId = CType(parent, GlobalControllerSettings).ControllerId
            ElseIf TypeOf parent Is GlobalReadoutSettings Then
                controlType = PLCDefinitions.PLCHARDWARETYPE.GAUGES
                bitId = CType(parent, GlobalReadoutSettings).ReadoutId
            Else
                Throw New Exception("Alarm limits require a hardware ID and a PLC unique identifier it's operation.")
            End If
            MyBase.Initialize()

        End If
    End Sub
End Class
