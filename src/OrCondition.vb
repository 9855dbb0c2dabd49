''' <summary>
''' Logical condition which is met if any subcondition add via AddCondition is met.
''' If zero conditions are added to this then this is 'unmet' on start.
''' </summary>
Public Class OrCondition
    Inherits LogicalCondition

    ''' <summary>
    ''' Any MET child gives MET. Otherwise the result is UNMET even when children report TIMEOUT,
    ''' and an empty list is UNMET.
    ''' </summary>
    Protected Overrides Function CheckCompletion() As ConditionsDefinitions.CONDITIONSTATUS
        For Each conditionCheck In valueChecks
            If conditionCheck.ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET Then Return ConditionsDefinitions.CONDITIONSTATUS.MET
        Next

        Return ConditionsDefinitions.CONDITIONSTATUS.UNMET
    End Function
End Class
