''' <summary>
''' Logical condition which evaluates the result of each subcondition using the selected
''' operand. This can be expressed as the statement:
''' (op1 AND c1 OR op2 AND c2 OR op3 AND c3 )
''' where the op are binary boolean/logical operands used on the preceeding sub-condition
''' and on the previous result of the condition evaluated so far. It is these boolean operators
''' which a user can select from the gui.
''' E.g If op1 is OR and op2 is AND then it would be evaluated as:
''' ((false OR c1) AND c2 ) OR c3.
''' This means that if either c1 or c2 is met then the result of that should be fed into the
''' next operand with c3, and if c3 is met, then the condition is 'met', else it is 'unmet'.
''' </summary>
Public Class OperandCondition
    Inherits LogicalCondition
    ''' <summary>
    ''' Holds one operand per child, at the same index as valueChecks. AddCondition and
    ''' RemoveCondition keep the two lists aligned.
    ''' </summary>
    Private operands As New List(Of OperandDefinitions.Operands)

    Protected Overrides Function CheckCompletion() As ConditionsDefinitions.CONDITIONSTATUS
        ' An empty list is MET here, unlike OrCondition.
        If valueChecks.Count = 0 Then Return ConditionsDefinitions.CONDITIONSTATUS.MET

        ' CONDITIONSTATUS values are combined with a bitwise And and turned into Boolean by CBool,
        ' so the outcome depends on their numeric values.
        Dim currentStatus = valueChecks(0).ConditionReached
        Dim i As Integer = 0
        Dim subCheckResult As New List(Of Boolean) 'List filled with ongoing status after each value if combined with the other checks using the appropriate operator
        While i < valueChecks.Count
            ' O_AND folds child i into the running group. O_OR folds child i, closes the group and
            ' seeds the next group with child i+1. O_END folds child i and closes the group. A
            ' group that is never closed is not counted.
            Select Case operands(i)
                Case OperandDefinitions.Operands.O_OR
                    subCheckResult.Add(CBool(currentStatus And valueChecks(i).ConditionReached)) 'Store result of first sub range

                    If (i + 1) < valueChecks.Count Then
                        'Get status of next condition as start for comparing with next set of conditions
                        currentStatus = valueChecks(i + 1).ConditionReached
                    End If
                Case OperandDefinitions.Operands.O_AND
                    currentStatus = currentStatus And valueChecks(i).ConditionReached
                Case OperandDefinitions.Operands.O_END
                    currentStatus = currentStatus And valueChecks(i).ConditionReached
                    subCheckResult.Add(CBool(currentStatus))
            End Select
            i += 1
        End While

        ' MET if any closed group evaluated true.
        For Each result In subCheckResult
            If result Then Return ConditionsDefinitions.CONDITIONSTATUS.MET Else Continue For
        Next

        Return ConditionsDefinitions.CONDITIONSTATUS.UNMET
    End Function

    Public Overloads Sub AddCondition(condition As ACondition, operand As OperandDefinitions.Operands)
        operands.Add(operand)
        MyBase.AddCondition(condition)
    End Sub

    ''' <summary>
    ''' The index must be read before the base class removes the child, or the operand list falls
    ''' out of step with valueChecks.
    ''' </summary>
    Public Overloads Sub RemoveCondition(condition As ACondition)
        Dim i = valueChecks.IndexOf(condition)
        operands.RemoveAt(i)
        MyBase.RemoveCondition(condition)
    End Sub
End Class
