''' <summary>
''' Counts how long an on control has stayed exactly at its setpoint and turns it off once its Soak
''' duration has passed. Each Update adds one frame time while CurrentValue equals Setpoint and
''' publishes the time remaining as HardwareSoak. The count resets when the value leaves the
''' setpoint or the control is off, and nothing is counted while Soak is zero.
''' </summary>
Public Class SoakLogic
    Implements ILogicComponent

    Private setpointControl As SPControl

    Private currentSoakTime As TimeSpan

    Public Sub New(ByVal spControl As SPControl)
        setpointControl = spControl
    End Sub

    Public Sub Update(Optional ByVal param As Object = Nothing) Implements ILogicComponent.Update
        If setpointControl.IsOn Then
            If setpointControl.Soak > TimeSpan.Zero Then
                If setpointControl.CurrentValue = setpointControl.Setpoint Then
                    currentSoakTime += GlobalDataManager.DTFrameTime

                    setpointControl.HardwareSoak = If(currentSoakTime > setpointControl.Soak, TimeSpan.Zero, setpointControl.Soak - currentSoakTime)

                    If (setpointControl.HardwareSoak = TimeSpan.Zero) Then
                        setpointControl.IsOn = False
                    End If
                Else
                    currentSoakTime = TimeSpan.Zero
                End If
            End If
        Else
            currentSoakTime = TimeSpan.Zero
        End If

    End Sub
End Class
