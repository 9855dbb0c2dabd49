''' <summary>
''' Logical condition which requires all subconditions add via AddCondition to be met.
''' If zero conditions are added to this then this is 'met' on start.
''' </summary>
Public Class AndCondition
    Inherits LogicalCondition

    ''' <summary>
    ''' Returns the first non-MET status in the order the children were added, so an earlier UNMET
    ''' hides a later TIMEOUT. An empty list gives MET.
    ''' </summary>
    Protected Overrides Function CheckCompletion() As ConditionsDefinitions.CONDITIONSTATUS
        'if an subcondition is not met, return that status, which should either be ConditionMet.UNMET or TIMEOUT
        For Each conditionCheck In valueChecks
            If conditionCheck.ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET Then
                Continue For
            Else
                Return conditionCheck.ConditionReached
            End If
        Next

        Return ConditionsDefinitions.CONDITIONSTATUS.MET
    End Function
End Class
