' Predicts the value reached after EstimatedTime, starting from StartValue. A caller sets both,
' calls GeneratePrediction, and reads EndValue, which only the models can set. Default models
' predict no change, vent and purge rise linearly up to a cap of 760, roughing and turbo read
' curves, and the setpoint-driven base clamps its estimate at the hardware setpoint.
Namespace PredictiveModels
Public MustInherit Class AValuePredictiveModel
    Implements IPredictiveModel

    Protected _EndValue As Single
    Public MustOverride Sub GeneratePrediction() Implements IPredictiveModel.GeneratePrediction

    Public Overridable Property StartValue As Single Implements IPredictiveModel.StartValue

    Public Overridable Property EstimatedTime As TimeSpan Implements IPredictiveModel.EstimatedTime

    Public Overridable Property EndValue As Single Implements IPredictiveModel.EndValue
        Get
            Return _EndValue
        End Get
        Protected Set(value As Single)
            _EndValue = value
        End Set
    End Property
End Class
Public Class DefaultPressureValueModel
    Inherits AValuePredictiveModel
    Implements APressurePredictiveValueModel

    Public Overrides Sub GeneratePrediction()
        EndValue = StartValue
    End Sub
End Class
Public Class DefaultTemperatureValueModel
    Inherits AValuePredictiveModel
    Implements ATemperaturePredictiveValueModel
    Public Overrides Sub GeneratePrediction()
        EndValue = StartValue
    End Sub
End Class
Public Class VentValuePredictiveModel
    Inherits AValuePredictiveModel
    Implements APressurePredictiveValueModel

    Public Overrides Sub GeneratePrediction()
        ' Rises 10 units per second, capped at 760. For example, from 700 over 10 s the raw 800 is
        ' cut to 760.
        EndValue = System.Math.Min(StartValue + 10 * EstimatedTime.TotalSeconds, 760)
    End Sub
End Class
Public Class PurgeValuePredictiveModel
    Inherits AValuePredictiveModel
    Implements APressurePredictiveValueModel

    Public Overrides Sub GeneratePrediction()
        ' Rises 7 units per second, so starting at 100 for 20 s gives 240.
        EndValue = System.Math.Min(StartValue + 7 * EstimatedTime.TotalSeconds, 760)
    End Sub
End Class
Public Class RoughValuePredictiveModel
    Inherits AValuePredictiveModel
    Implements APressurePredictiveValueModel

    Public Overrides Sub GeneratePrediction()
        EndValue = PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.roughLookupCurve, False, StartValue, EstimatedTime)
    End Sub
End Class
Public Class TurboValuePredictiveModel
    Inherits AValuePredictiveModel
    Implements APressurePredictiveValueModel

    Public Overrides Sub GeneratePrediction()
        EndValue = PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.turboLookupCurve, False, StartValue, EstimatedTime)
    End Sub
End Class
Public MustInherit Class ASetpointValuePredictiveModel
    Inherits AValuePredictiveModel
    Protected shadowSetpoint As SPControl

    ''' <summary>
    ''' Subclasses return their estimate in native units, and it is converted afterwards.
    ''' </summary>
    Protected MustOverride Function GeneratePumpDownEstimate() As Single
    Protected MustOverride Function GeneratePumpUpEstimate() As Single

    Public Sub New(setpoint As SPControl)
        shadowSetpoint = setpoint
    End Sub

    Public Overrides Sub GeneratePrediction()
        Dim start = StartValue
        Dim endEstimate As Single
        Dim conversion As UnitConversionExpression = UnitConversionExpression.GetIdentity

        ' For altitude-special controls, the hardware setpoint is held in altitude feet, so a
        ' conversion from native units is set up. Otherwise the identity conversion leaves values
        ' unchanged.
        If shadowSetpoint.IsAltitudeSpecial Then
            conversion = UnitConverter.GetExpression(shadowSetpoint.NativeUnits, "alt.(ft)")
        End If

        Dim trueSetpoint = conversion.Inverse(shadowSetpoint.HardwareSetpoint)
        ' The direction is chosen in native units, against the setpoint converted back. A start
        ' equal to the setpoint predicts no change.
        If StartValue > trueSetpoint Then
            endEstimate = GeneratePumpDownEstimate()
        ElseIf StartValue < trueSetpoint Then
            endEstimate = GeneratePumpUpEstimate()
        Else
            endEstimate = StartValue
        End If

        endEstimate = conversion.Convert(endEstimate)
        ' The start is compared in converted units; StartValue itself stays in native units.
        start = conversion.Convert(StartValue)

        ' The prediction is clamped at the hardware setpoint so it cannot pass it. For example,
        ' starting at 300 and falling toward a setpoint of 100, an estimate of 50 becomes 100.
        If start > shadowSetpoint.HardwareSetpoint Then
            If shadowSetpoint.Ramp > 0 Then
                EndValue = System.Math.Max(shadowSetpoint.HardwareSetpoint, endEstimate)
            Else
                EndValue = System.Math.Max(endEstimate, shadowSetpoint.HardwareSetpoint)
            End If
        Else
            If shadowSetpoint.Ramp > 0 Then
                EndValue = System.Math.Min(shadowSetpoint.HardwareSetpoint, endEstimate)
            Else
                EndValue = System.Math.Min(endEstimate, shadowSetpoint.HardwareSetpoint)
            End If
        End If

        ' The clamped value is converted back to native units, so EndValue is in the same units as
        ' StartValue.
        EndValue = conversion.Inverse(EndValue)
    End Sub
End Class
End Namespace
