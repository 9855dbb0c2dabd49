''' <summary>
''' Each frame while the control is on, moves its hardware setpoint toward the requested setpoint by
''' at most Ramp units per minute of frame time. A Ramp of 0 makes it jump there at once.
''' </summary>
Public Class HardwareSetpointFudger
    Implements ILogicComponent

    Private setpointControl As SPControl
    Public Sub New(spControl As SPControl)
        setpointControl = spControl
    End Sub

    Public Sub Update(Optional param As Object = Nothing) Implements ILogicComponent.Update
        If setpointControl.IsOn Then
            'Emulates pid controls by automatically increasing or decreasing setpoint according to ramp rates.
            If setpointControl.Ramp = 0 Then
                setpointControl.HardwareSetpoint = setpointControl.Setpoint
            Else
                If setpointControl.Setpoint > setpointControl.HardwareSetpoint Then
                    ' The step is Ramp times the frame time in minutes, clamped so it never passes
                    ' the setpoint. For example, Ramp 6 over a 0.5 s frame gives a step of 0.05.
                    Dim delta = CSng(setpointControl.Ramp * GlobalDataManager.DTFrameTime.TotalMinutes)
                    setpointControl.HardwareSetpoint = Math.Min(setpointControl.HardwareSetpoint + delta, setpointControl.Setpoint)
                ElseIf setpointControl.Setpoint < setpointControl.HardwareSetpoint Then
                    Dim delta = CSng(setpointControl.Ramp * GlobalDataManager.DTFrameTime.TotalMinutes)
                    setpointControl.HardwareSetpoint = Math.Max(setpointControl.HardwareSetpoint - delta, setpointControl.Setpoint)
                End If
            End If
        End If
    End Sub
End Class
