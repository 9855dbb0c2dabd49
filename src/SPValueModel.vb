''' <summary>
''' Logic step that copies the setpoint control's CurrentValue into the linked readout model's
''' ManagedValue. It copies once at construction and again on each Update.
''' </summary>
Public Class SPValueModel
    Implements ILogicComponent

    Dim setpointControl As SPControl
    Dim linkedModel As StandardReadoutModel

    Sub New(ByVal spControl As SPControl, ByVal model As StandardReadoutModel)
        setpointControl = spControl
        linkedModel = model
        linkedModel.ManagedValue = setpointControl.CurrentValue()
    End Sub

    Public Sub Update(Optional param As Object = Nothing) Implements ILogicComponent.Update
        linkedModel.ManagedValue = setpointControl.CurrentValue()
    End Sub

End Class
