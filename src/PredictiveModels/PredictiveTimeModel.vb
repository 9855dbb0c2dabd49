' Estimates how long a pressure or temperature takes to go from StartValue to EndValue. A caller
' sets both, calls GeneratePrediction, then reads EstimatedTime, which only the models can set.
' TimeSpan.MaxValue marks a target that will not be reached. Venting and purging use fixed rates,
' pumping uses lookup curves, and the setpoint-driven models pick a direction, delegate to a
' pump-down or pump-up estimate, then apply the setpoint's ramp limit.
Namespace PredictiveModels
Public MustInherit Class ATimePredictiveModel
    Implements IPredictiveModel

    Protected _EstimatedTime As TimeSpan

    Public MustOverride Sub GeneratePrediction() Implements IPredictiveModel.GeneratePrediction

    Public Overridable Property StartValue As Single Implements IPredictiveModel.StartValue

    Public Overridable Property EstimatedTime As TimeSpan Implements IPredictiveModel.EstimatedTime
        Get
            Return _EstimatedTime
        End Get
        Protected Set(value As TimeSpan)
            _EstimatedTime = value
        End Set
    End Property

    Public Overridable Property EndValue As Single Implements IPredictiveModel.EndValue
End Class
Public Class DefaultPressureTimeModel
    Inherits ATimePredictiveModel
    Implements APressurePredictiveTimeModel

    ''' <summary>
    ''' With no known process driving the value, the target is treated as never reached.
    ''' </summary>
    Public Overrides Sub GeneratePrediction()
        EstimatedTime = TimeSpan.MaxValue
    End Sub
End Class
Public Class DefaultTemperatureTimeModel
    Inherits ATimePredictiveModel
    Implements ATemperaturePredictiveTimeModel

    Public Overrides Sub GeneratePrediction()
        EstimatedTime = TimeSpan.MaxValue
    End Sub
End Class
Public Class VentTimePredictiveModel
    Inherits ATimePredictiveModel
    Implements APressurePredictiveTimeModel

    ''' <summary>
    ''' Venting is modelled as a linear rise of 10 units per second, and a falling target is
    ''' unreachable. For example, going from 100 to 760 gives 66 s.
    ''' </summary>
    Public Overrides Sub GeneratePrediction()
        If StartValue > EndValue Then
            EstimatedTime = TimeSpan.MaxValue
        Else
            EstimatedTime = TimeSpan.FromSeconds(System.Math.Max((EndValue - StartValue) / 10, 0))
        End If
    End Sub
End Class
Public Class PurgeTimePredictiveModel
    Inherits ATimePredictiveModel
    Implements APressurePredictiveTimeModel

    ''' <summary>
    ''' Uses the same linear model at 7 units per second, so going from 60 to 760 takes 100 s.
    ''' </summary>
    Public Overrides Sub GeneratePrediction()
        If StartValue > EndValue Then
            EstimatedTime = TimeSpan.MaxValue
        Else
            EstimatedTime = TimeSpan.FromSeconds(System.Math.Max((EndValue - StartValue) / 7, 0))
        End If
    End Sub
End Class
Public Class RoughTimePredictiveModel
    Inherits ATimePredictiveModel
    Implements APressurePredictiveTimeModel

    ''' <summary>
    ''' Reads the time from the rough curve. The turbo model below differs only in the curve it
    ''' uses.
    ''' </summary>
    Public Overrides Sub GeneratePrediction()
        EstimatedTime = PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.roughLookupCurve, False, StartValue, EndValue)
    End Sub
End Class
Public Class TurboTimePredictiveModel
    Inherits ATimePredictiveModel
    Implements APressurePredictiveTimeModel

    Public Overrides Sub GeneratePrediction()
        EstimatedTime = PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.turboLookupCurve, False, StartValue, EndValue)
    End Sub
End Class
''' <summary>
''' Base for values driven by a setpoint control. Subclasses supply the raw time to fall or rise,
''' and this class decides reachability and applies the ramp limit.
''' </summary>
Public MustInherit Class ASetpointTimePredictiveModel
    Inherits ATimePredictiveModel
    Protected shadowSetpoint As SPControl

    Protected MustOverride Function GeneratePumpDownEstimate() As TimeSpan
    Protected MustOverride Function GeneratePumpUpEstimate() As TimeSpan

    Public Sub New(setpoint As SPControl)
        shadowSetpoint = setpoint
    End Sub

    Public Overrides Sub GeneratePrediction()
        Dim targetValue = EndValue

        If StartValue = targetValue Then
            EstimatedTime = TimeSpan.Zero
            Return
        ElseIf (StartValue - shadowSetpoint.Setpoint) * (StartValue - targetValue) < 0 Then
            EstimatedTime = TimeSpan.MaxValue
            Return
        End If

        Dim baseEstimatedTime As TimeSpan
        If StartValue > targetValue Then
            baseEstimatedTime = GeneratePumpDownEstimate()
        Else
            baseEstimatedTime = GeneratePumpUpEstimate()
        End If

        ' A ramp of 0 means no ramp limit. Otherwise the result is the slower of the physical
        ' estimate and |target - start| / Ramp minutes. Example: a 30 change at 10 per minute
        ' takes 3 min, so a 5 min base estimate stays 5 min. When the base estimate is
        ' unreachable, no ramp makes it reachable.
        If shadowSetpoint.Ramp = 0 Then
            EstimatedTime = baseEstimatedTime
        Else
            If baseEstimatedTime = TimeSpan.MaxValue Then
                EstimatedTime = baseEstimatedTime
            Else
                EstimatedTime = TimeSpan.FromMinutes(System.Math.Max(baseEstimatedTime.TotalMinutes, System.Math.Abs((targetValue - StartValue) / shadowSetpoint.Ramp)))
            End If
        End If
    End Sub
End Class
Public Class SetpointTimePressurePredictiveModel
    Inherits ASetpointTimePredictiveModel
    Implements APressurePredictiveTimeModel

    Public Sub New(setpoint As SPControl)
        MyBase.New(setpoint)
    End Sub

    ''' <summary>
    ''' Falling pressure is estimated by running the rough model on the same endpoints.
    ''' </summary>
    Protected Overrides Function GeneratePumpDownEstimate() As TimeSpan
        Dim roughEstimate As New RoughTimePredictiveModel With {.StartValue = StartValue,
        .EndValue = EndValue}
        roughEstimate.GeneratePrediction()
        Return roughEstimate.EstimatedTime
    End Function
    ''' <summary>
    ''' The rise time depends on the control's mode: vent rises at 10 per second, purge or actprg at
    ''' 7 per second, and any other mode never reaches the target.
    ''' </summary>
    Protected Overrides Function GeneratePumpUpEstimate() As TimeSpan
        Dim estimate As APressurePredictiveTimeModel
        Select Case shadowSetpoint.CurrentMode
            Case "vent"
                estimate = New VentTimePredictiveModel
            Case "purge", "actprg"
                estimate = New PurgeTimePredictiveModel
            Case Else
                estimate = New DefaultPressureTimeModel
        End Select
        estimate.StartValue = StartValue
        estimate.EndValue = EndValue
        estimate.GeneratePrediction()
        Return estimate.EstimatedTime
    End Function
End Class
Public Class SetpointTimePlatenPredictiveModel
    Inherits ASetpointTimePredictiveModel
    Implements ATemperaturePredictiveTimeModel

    Public Sub New(setpoint As SPControl)
        MyBase.New(setpoint)
    End Sub

    ''' <summary>
    ''' Cooling uses the platen chilling curve with the flag False. Heating below uses the heating
    ''' curve with True, the same pattern as the chamber model.
    ''' </summary>
    Protected Overrides Function GeneratePumpDownEstimate() As TimeSpan
        Return PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.platenChillingCurve, False, StartValue, EndValue)
    End Function
    Protected Overrides Function GeneratePumpUpEstimate() As TimeSpan
        Return PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.platenHeatingCurve, True, StartValue, EndValue)
    End Function
End Class
Public Class SetpointTimeChamberPredictiveModel
    Inherits ASetpointTimePredictiveModel
    Implements ATemperaturePredictiveTimeModel

    Public Sub New(setpoint As SPControl)
        MyBase.New(setpoint)
    End Sub

    Protected Overrides Function GeneratePumpDownEstimate() As TimeSpan
        Return PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.chamberChillingCurve, False, StartValue, EndValue)
    End Function

    Protected Overrides Function GeneratePumpUpEstimate() As TimeSpan
        Return PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.chamberHeatingCurve, True, StartValue, EndValue)
    End Function
End Class
End Namespace
