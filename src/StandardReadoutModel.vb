' Advances a simulated readout value by one frame through a predictive category model. Update
' hands ManagedValue to the model as its start value, with one frame time as the horizon, and
' writes the predicted end value back. When IsAltitude is set, the value goes through the altitude
' expression's Inverse before prediction and through its Convert afterward, so the model always
' works on Inverse-form values. ManagedValue and IsAltitude are WPF dependency properties, so
' bindings see each new value.
Imports System.Windows
Public Class StandardReadoutModel
    Inherits DependencyObject
    Implements ILogicComponent


    Private _ValuePrediction As PredictiveModels.ACategoryModel
    Public Shared Property dpManagedValue As DependencyProperty = DependencyProperty.Register("ManagedValue", GetType(Single), GetType(StandardReadoutModel))
    Public Shared Property dpIsAltitude As DependencyProperty = DependencyProperty.Register("IsAltitude", GetType(Boolean), GetType(StandardReadoutModel))

    Public Property ManagedValue As Single
        Get
            Return GetValue(dpManagedValue)
        End Get
        Set(ByVal value As Single)
            SetValue(dpManagedValue, value)
        End Set
    End Property

    Public Property IsAltitude As Boolean
        Get
            Return GetValue(dpIsAltitude)
        End Get
        Set(ByVal value As Boolean)
            SetValue(dpIsAltitude, value)
        End Set
    End Property

    Public ReadOnly Property NativeUnits As String
        Get
            ' Read from the predictive model, so ValuePrediction must be set before NativeUnits or
            ' Update is used.
            Return ValuePrediction.NativeUnit
        End Get
    End Property
    Public Property ValuePrediction As PredictiveModels.ACategoryModel
        Get
            Return _ValuePrediction
        End Get
        Set(ByVal value As PredictiveModels.ACategoryModel)
            _ValuePrediction = value
        End Set
    End Property
    Public Sub New(ByVal predictiveModel As PredictiveModels.ACategoryModel)
        ValuePrediction = predictiveModel

    End Sub

    Public Overridable Sub Update(Optional ByVal param As Object = Nothing) Implements ILogicComponent.Update
        Dim nValue As Single = ManagedValue
        If IsAltitude Then
            nValue = UnitConverter.GetExpression(NativeUnits, "alt.(ft)").Inverse(nValue)
        End If

        ValuePrediction.StartValue = nValue
        ' The horizon is one frame, so each Update moves the value by a single frame's step rather
        ' than straight to the target.
        ValuePrediction.EstimatedTime = GlobalDataManager.DTFrameTime
        ValuePrediction.GeneratePrediction()

        nValue = ValuePrediction.EndValue

        If IsAltitude Then
            nValue = UnitConverter.GetExpression(NativeUnits, "alt.(ft)").Convert(nValue)
        End If

        ManagedValue = nValue

    End Sub
End Class
