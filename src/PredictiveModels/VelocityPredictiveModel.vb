Imports NorsaRo.PLCDefinitions

Namespace PredictiveModels
''' <summary>
''' Category models take StartValue and EstimatedTime as inputs and fill EndValue from
''' GeneratePrediction. The config properties are bit masks.
''' </summary>
Public MustInherit Class ACategoryModel
    Implements IPredictiveModel

    ''' <summary>
    ''' Mask that each category's GetValueModel ANDs with a button's ControlId or a setpoint's
    ''' ControllerId; a control is considered only when that AND is nonzero.
    ''' </summary>
    Public MustOverride ReadOnly Property ControlConfig As UInteger

    ''' <summary>
    ''' In each category here this equals the mask that a setpoint's masked id must match:
    ''' PRESSURE_CONTROL for pressure, the heating control for platen and chamber.
    ''' </summary>
    Public MustOverride ReadOnly Property SetpointConfig As UInteger

    ''' <summary>
    ''' Pressure returns PRESSURE_CONTROL; the temperature categories return 0, a mask with no bits
    ''' set.
    ''' </summary>
    Public MustOverride ReadOnly Property ReadoutConfig As UInteger

    Public MustOverride ReadOnly Property CategoryName As String

    ''' <summary>
    ''' Value at the start of the horizon, in NativeUnit; the value models read it after
    ''' GeneratePrediction copies it to them.
    ''' </summary>
    Public Property StartValue As Single Implements IPredictiveModel.StartValue

    Public Property EstimatedTime As TimeSpan Implements IPredictiveModel.EstimatedTime

    ''' <summary>
    ''' Only GeneratePrediction writes this, so it stays stale until that is called again after
    ''' StartValue or EstimatedTime change.
    ''' </summary>
    Public Property EndValue As Single Implements IPredictiveModel.EndValue

    ''' <summary>
    ''' Subclasses choose their value model from the global buttons and setpoints at call time, so
    ''' the same inputs can give different results as controls switch on or off.
    ''' </summary>
    Public MustOverride Sub GeneratePrediction() Implements IPredictiveModel.GeneratePrediction

    Public MustOverride ReadOnly Property NativeUnit As String
End Class
Public Class PressureCategory
    Inherits ACategoryModel
    ''' <summary>
    ''' Every pressure-related button plus pressure control. GetValueModel masks control ids against
    ''' this to find which active control drives the prediction.
    ''' </summary>
    Private Const cConfig = CONTROLSCONFIGURATION.HIGH_VAC_BUTTON Or CONTROLSCONFIGURATION.PRESSURE_CONTROL Or CONTROLSCONFIGURATION.PURGE_BUTTON Or
        CONTROLSCONFIGURATION.ROUGH_BUTTON Or CONTROLSCONFIGURATION.VENT_BUTTON
    ''' <summary>
    ''' PRESSURE_CONTROL alone: returned as both SetpointConfig and ReadoutConfig, and used as the
    ''' only setpoint case in GetValueModel.
    ''' </summary>
    Private Const rConfig = CONTROLSCONFIGURATION.PRESSURE_CONTROL

    Public Overrides ReadOnly Property CategoryName As String
        Get
            Return "Pressure:"
        End Get
    End Property

    Public Overrides ReadOnly Property SetpointConfig As UInteger
        Get
            Return rConfig
        End Get
    End Property

    Public Overrides ReadOnly Property ControlConfig As UInteger
        Get
            Return cConfig
        End Get
    End Property

    Public Overrides ReadOnly Property ReadoutConfig As UInteger
        Get
            Return rConfig
        End Get
    End Property

    Public Overrides ReadOnly Property NativeUnit As String
        Get
            Return "Torr"
        End Get
    End Property

    ''' <summary>
    ''' Active buttons are checked before setpoints, so any active pressure button overrides
    ''' pressure control. The first match in dictionary order wins. A masked id that matches no case
    ''' is skipped.
    ''' </summary>
    Private Function GetValueModel() As APressurePredictiveValueModel
        For Each b In GlobalDataManager.GlobalButtons.Values
            ' The masked id counts as true when nonzero, so a button sharing no bit with cConfig
            ' is skipped even when it is on.
            If b.IsOn AndAlso (b.ControlId And ControlConfig) Then
                ' The masked value must equal one case constant exactly; a button whose masked id
                ' holds more than one case's bits falls through and the loop moves on.
                Select Case CUInt(b.ControlId And ControlConfig)
                    Case CONTROLSDEFINITIONS.VENT_BUTTON
                        Return New VentValuePredictiveModel
                    Case CONTROLSDEFINITIONS.PURGE_BUTTON
                        Return New PurgeValuePredictiveModel
                    Case CONTROLSDEFINITIONS.HIGH_VAC_BUTTON
                        Return New TurboValuePredictiveModel
                    Case CONTROLSDEFINITIONS.ROUGH_BUTTON
                        Return New RoughValuePredictiveModel
                End Select
            End If
        Next
        ' Reached only when no active button matched a case, which is how buttons take priority
        ' over the setpoint.
        For Each setpoint In GlobalDataManager.GlobalSetpoints.Values
            If setpoint.IsOn AndAlso (setpoint.ControllerId And ControlConfig) Then
                ' The mask still includes the button bits, so a setpoint whose id carries a button
                ' bit as well as PRESSURE_CONTROL will not equal rConfig.
                Dim setpointId As UInteger = setpoint.ControllerId And ControlConfig
                Select Case setpointId
                    Case rConfig
                        ' The matching setpoint object is handed to the value model, which can
                        ' then read its state.
                        Return New SetpointValuePressurePredictiveModel(setpoint)
                End Select
            End If
        Next
        ' With nothing active, pressure is predicted to stay where it is.
        Return New DefaultPressureValueModel
    End Function

    Public Overrides Sub GeneratePrediction()
        ' StartValue and EstimatedTime must be copied to the value model before
        ' GeneratePrediction, because it reads both.
        Dim valueModel As APressurePredictiveValueModel = GetValueModel()

        If valueModel Is Nothing Then
            EndValue = StartValue
            Return
        End If

        ' With StartValue 2.5 and no control active, the default model receives 2.5 and EndValue
        ' comes back as 2.5.
        valueModel.StartValue = StartValue
        valueModel.EstimatedTime = EstimatedTime
        valueModel.GeneratePrediction()

        ' A fresh value model is built on every call and dropped here, so no state is kept between
        ' predictions.
        EndValue = valueModel.EndValue
    End Sub
End Class
''' <summary>
''' Temperature category for the platen; only setpoints are consulted, never buttons.
''' </summary>
Public Class PlatenCategory
    Inherits ACategoryModel

    Public Overrides ReadOnly Property CategoryName As String
        Get
            Return "Platen:"
        End Get
    End Property

    Public Overrides ReadOnly Property ControlConfig As UInteger
        Get
            ' Same single bit as SetpointConfig, so masking a setpoint id leaves either this bit
            ' or zero.
            Return CONTROLSCONFIGURATION.PLATEN_HEATING_CONTROL
        End Get
    End Property

    Public Overrides ReadOnly Property SetpointConfig As UInteger
        Get
            Return CONTROLSCONFIGURATION.PLATEN_HEATING_CONTROL
        End Get
    End Property

    Public Overrides ReadOnly Property ReadoutConfig As UInteger
        Get
            ' No readout bits are set for this category.
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property NativeUnit As String
        Get
            Return "°C"
        End Get
    End Property

    ''' <summary>
    ''' Only an active platen setpoint gives a moving prediction. Otherwise the temperature is held
    ''' at StartValue.
    ''' </summary>
    Private Function GetValueModel() As ATemperaturePredictiveValueModel
        For Each setpoint In GlobalDataManager.GlobalSetpoints.Values
            ' The first active setpoint whose id has the platen heating bit is the one used.
            If setpoint.IsOn AndAlso (setpoint.ControllerId And ControlConfig) Then
                Dim setpointId As UInteger = setpoint.ControllerId And ControlConfig
                Select Case setpointId
                    ' Because the mask is a single bit, any nonzero masked id equals this case.
                    Case CONTROLSCONFIGURATION.PLATEN_HEATING_CONTROL
                        Return New SetpointValuePlatenPredictiveModel(setpoint)
                End Select
            End If
        Next
        ' Without an active platen setpoint, the result is held at StartValue.
        Return New DefaultTemperatureValueModel
    End Function

    Public Overrides Sub GeneratePrediction()
        ' Same flow as the pressure category: pick a model, copy the inputs, predict, then copy
        ' EndValue back.
        Dim valueModel As ATemperaturePredictiveValueModel = GetValueModel()

        If valueModel Is Nothing Then
            EndValue = StartValue
            Return
        End If

        valueModel.StartValue = StartValue
        valueModel.EstimatedTime = EstimatedTime
        valueModel.GeneratePrediction()

        EndValue = valueModel.EndValue
    End Sub
End Class
''' <summary>
''' Temperature category for the chamber; it differs from the platen category only in its control
''' bit, label and setpoint model.
''' </summary>
Public Class ChamberCategory
    Inherits ACategoryModel

    Public Overrides ReadOnly Property CategoryName As String
        Get
            Return "Chamber:"
        End Get
    End Property

    Public Overrides ReadOnly Property ControlConfig As UInteger
        Get
            ' Same single bit as SetpointConfig, so masking a setpoint id leaves either this bit
            ' or zero.
            Return CONTROLSCONFIGURATION.CHAMBER_HEATING_CONTROL
        End Get
    End Property

    Public Overrides ReadOnly Property SetpointConfig As UInteger
        Get
            Return CONTROLSCONFIGURATION.CHAMBER_HEATING_CONTROL
        End Get
    End Property

    Public Overrides ReadOnly Property ReadoutConfig As UInteger
        Get
            ' No readout bits are set for this category.
            Return 0
        End Get
    End Property
    Public Overrides ReadOnly Property NativeUnit As String
        Get
            Return "°C"
        End Get
    End Property

    ''' <summary>
    ''' Only an active chamber setpoint gives a moving prediction. Otherwise the temperature is held
    ''' at StartValue.
    ''' </summary>
    Private Function GetValueModel() As ATemperaturePredictiveValueModel
        ' The first active setpoint whose id has the chamber heating bit is the one used.
        For Each setpoint In GlobalDataManager.GlobalSetpoints.Values
            If setpoint.IsOn AndAlso (setpoint.ControllerId And ControlConfig) Then
                Dim setpointId As UInteger = setpoint.ControllerId And ControlConfig
                Select Case setpointId
                    ' Because the mask is a single bit, any nonzero masked id equals this case.
                    Case CONTROLSCONFIGURATION.CHAMBER_HEATING_CONTROL
                        Return New SetpointValueChamberPredictiveModel(setpoint)
                End Select
            End If
        Next
        ' Without an active chamber setpoint, the result is held at StartValue.
        Return New DefaultTemperatureValueModel
    End Function

    Public Overrides Sub GeneratePrediction()
        ' Same flow as the pressure category: pick a model, copy the inputs, predict, then copy
        ' EndValue back.
        Dim valueModel As ATemperaturePredictiveValueModel = GetValueModel()

        If valueModel Is Nothing Then
            EndValue = StartValue
            Return
        End If

        ' Both inputs must be copied before the prediction runs, because the value model reads
        ' them.
        valueModel.StartValue = StartValue
        valueModel.EstimatedTime = EstimatedTime
        valueModel.GeneratePrediction()

        EndValue = valueModel.EndValue
    End Sub
End Class
End Namespace
