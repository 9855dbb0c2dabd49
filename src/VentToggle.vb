''' <summary>
''' Per-frame logic that drives a target device's on/off state from the pressure setpoint and the
''' vent button. When the pressure setpoint is on, the decision is made only in vent mode or when
''' there are no modes. Otherwise the vent button's state is copied to the target. GenerateCreator
''' returns a creator when either control is configured.
''' </summary>
Public Class VentToggle
    Inherits ATogglableDevice
    Shared Function GenerateCreator() As DLogicCreator
        If (GlobalDataManager.ControlsConfig And PLCDefinitions.CONTROLSDEFINITIONS.PRESSURE_CONTROL + PLCDefinitions.CONTROLSDEFINITIONS.VENT_BUTTON) Then
            Return New DeviceLogicCreator(Of VentToggle)()
        Else

            Return Nothing
        End If
    End Function


    Private pControl As SPControl
    Private vButton As ButtonControl

    Public Sub New()
        If (GlobalDataManager.ControlsConfig And PLCDefinitions.CONTROLSDEFINITIONS.PRESSURE_CONTROL) Then
            pControl = GlobalDataManager.GlobalSetpoints(PLCDefinitions.CONTROLSDEFINITIONS.PRESSURE_CONTROL)
        End If

        If (GlobalDataManager.ControlsConfig And PLCDefinitions.CONTROLSDEFINITIONS.VENT_BUTTON) Then
            vButton = GlobalDataManager.GlobalButtons(PLCDefinitions.CONTROLSDEFINITIONS.VENT_BUTTON)
        End If
    End Sub
    Public Overrides Sub Update(Optional param As Object = Nothing)
        ' A missing setpoint makes the null-conditional yield Nothing, which the If treats as
        ' False, so control falls through to the vent button.
        If pControl?.IsOn Then
            ''check to see if it is 0, or vent mode
            If pControl.Modes.Length = 0 OrElse pControl.CurrentMode = "vent" Then
                ' The target is on while the setpoint exceeds the current value. In any other mode
                ' the target is left as it was.
                If pControl.HardwareSetpoint > pControl.CurrentValue Then
                    Target.IsOn = True
                Else
                    Target.IsOn = False
                End If
            End If

            Return

        ElseIf vButton?.IsOn Then
            Target.IsOn = True
        Else
            Target.IsOn = False
        End If

    End Sub
End Class
