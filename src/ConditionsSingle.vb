' Conditions on Single values that recompute ConditionReached in PropertyHandler whenever a
' watched property changes. Each handler reads the property through its property data, passes it
' through the optional converter with target type Single, and then compares the result. A missing
' object or a value that is Nothing after conversion gives TIMEOUT rather than UNMET, and
' LogicalCondition parents pass TIMEOUT on instead of re-evaluating. One class compares two
' objects' properties; the others compare one property against CheckedValue.
Imports System.ComponentModel

Public Class PropertySingleEqualsCondition
    Inherits PropertiesEqualsCondtion(Of Single)

    Protected Overrides Sub PropertyHandler(obj As Object, args As PropertyChangedEventArgs)
        ' Without both objects no comparison is possible, so the status is TIMEOUT rather than
        ' UNMET.
        If sourceObject Is Nothing Or targetObject Is Nothing Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.TIMEOUT
            Exit Sub
        End If

        Dim tempVal = sourcePropertyData.GetValue(sourceObject)
        ' The converter gets a Nothing culture, and a Nothing result leaves sourceVal without a
        ' value.
        Dim sourceVal As Single? = If(sourceConverter Is Nothing, tempVal, sourceConverter.Convert(tempVal, GetType(Single), sourceConverterParam, Nothing))
        tempVal = targetPropertyData.GetValue(targetObject)
        Dim targetVal As Single? = If(targetConverter Is Nothing, tempVal, targetConverter.Convert(tempVal, GetType(Single), targetConverterParam, Nothing))
        If Not sourceVal.HasValue Or Not targetVal.HasValue Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.TIMEOUT
            Exit Sub
        End If

        ' The tolerance is 0.1% of the target. With target 200 and source 199.9, the difference
        ' 0.1 is below 0.2, so MET. With source 199.7 the result is UNMET. When the target is 0
        ' the bound is 0 and the strict comparison cannot hold.
        If Math.Abs(targetVal.Value - sourceVal.Value) < Math.Abs((targetVal.Value) * 0.001) Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
        Else
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.UNMET
        End If
    End Sub
End Class

Public Class ValueSingleDeviationCondition
    Inherits ValueEqualsCondition(Of Single)

    ''' <summary>
    ''' The defaults are ABSOLUTE with a deviation of 0, so an exact match is required until
    ''' SetDeviation is called.
    ''' </summary>
    Protected _deviation As Single = 0
    Public Enum DType
        PERCENTAGE = 0
        ABSOLUTE = 1
    End Enum
    Private _type As DType = DType.ABSOLUTE
    Public ReadOnly Property DeviationType As DType
        Get
            Return _type
        End Get
    End Property
    Public ReadOnly Property Deviation As Single
        Get
            Return _deviation
        End Get
    End Property

    ''' <summary>
    ''' Adjust the condition's tolerance based on the type, eg percentage on absolute
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="type"></param>
    Public Sub SetDeviation(value As Single, type As DType)
        ' The absolute value is stored, so a negative tolerance acts like a positive one.
        ' ConditionReached is not recomputed here; the new tolerance applies at the next property
        ' change.
        _type = type
        _deviation = Math.Abs(value)
        PropertyChange(NameOf(DeviationType))
        PropertyChange(NameOf(Deviation))
    End Sub

    Protected Overrides Sub PropertyHandler(obj As Object, args As PropertyChangedEventArgs)
        ' The value is read from the event sender obj, not from a stored source object.
        Dim sensorValue = propertyData.GetValue(obj)
        Dim value As Single? = If(converter Is Nothing, sensorValue, converter.Convert(sensorValue, GetType(Single), converterParam, Nothing))
        If Not value.HasValue Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.TIMEOUT
            Exit Sub
        End If
        Dim newVal As Single = value

        If DeviationType = DType.PERCENTAGE Then
            Dim absDev As Single = Math.Abs(CheckedValue - newVal)
            ' Deviation is a fraction of the new reading. With CheckedValue 100, reading 98 and
            ' Deviation 0.05, the bound is 4.9 and the difference is 2, so MET. The minimum bound
            ' keeps a tiny nonzero tolerance when the reading is zero.
            If absDev <= Math.Max(Math.Abs(Deviation * newVal), 2.0E-11F) Then
                ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
            Else
                ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.UNMET
            End If
        Else
            ' The boundary is inclusive. With CheckedValue 10 and Deviation 0.5, a reading of 10.5
            ' is MET.
            If Math.Abs(CheckedValue - newVal) <= Deviation Then
                ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
            Else
                ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.UNMET
            End If
        End If

    End Sub
End Class

Public Class ValueLessThanCondition
    Inherits ValueEqualsCondition(Of Single)

    Protected Overrides Sub PropertyHandler(obj As Object, args As PropertyChangedEventArgs)
        Dim sensorValue = propertyData.GetValue(obj)
        Dim value As Single? = If(converter Is Nothing, sensorValue, converter.Convert(sensorValue, GetType(Single), converterParam, Nothing))
        If Not value.HasValue Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.TIMEOUT
            Exit Sub
        End If
        Dim newValue = value
        ' The comparison is strict, so a reading equal to CheckedValue is UNMET.
        If newValue < CheckedValue Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
        Else
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.UNMET
        End If
    End Sub

End Class

Public Class ValueGreaterThanCondition
    Inherits ValueEqualsCondition(Of Single)

    Protected Overrides Sub PropertyHandler(obj As Object, args As PropertyChangedEventArgs)
        Dim sensorValue = propertyData.GetValue(obj)
        Dim value As Single? = If(converter Is Nothing, sensorValue, converter.Convert(sensorValue, GetType(Single), converterParam, Nothing))
        If Not value.HasValue Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.TIMEOUT
            Exit Sub
        End If
        Dim newValue = value
        ' The comparison is strict, so a reading equal to CheckedValue is UNMET.
        If newValue > CheckedValue Then
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
        Else
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.UNMET
        End If
    End Sub

End Class
