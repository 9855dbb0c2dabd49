Namespace PredictiveModels
''' <summary>
''' A prediction from StartValue over EstimatedTime to EndValue; a value model fills EndValue, a
''' time model fills EstimatedTime.
''' </summary>
Public Interface IPredictiveModel
    Property StartValue As Single
    Property EstimatedTime As TimeSpan
    Property EndValue As Single
    Sub GeneratePrediction()
End Interface
Public Interface APressurePredictiveValueModel
    Inherits IPredictiveModel
End Interface
Public Interface ATemperaturePredictiveValueModel
    Inherits IPredictiveModel
End Interface
Public Interface APressurePredictiveTimeModel
    Inherits IPredictiveModel
End Interface
Public Interface ATemperaturePredictiveTimeModel
    Inherits IPredictiveModel
End Interface
End Namespace
