Imports System.ComponentModel

''' <summary>
''' This is an intermediate abstract class for representing conditions by comparing two or more values.
''' It is specific to weighting or importance of values.
''' Derived classes use the condition values ConditionMet.MET, ConditionMet.UNMET and ConditionMet.TIMEOUT
''' and how they handle their sub conditions to determine this values. 
''' </summary>
Public MustInherit Class LogicalCondition
    Inherits ACondition
    ''' <summary>
    ''' The child conditions that CheckCompletion in derived classes evaluates.
    ''' </summary>
    Protected valueChecks As New List(Of ACondition)
    ''' <summary>
    ''' Kept in a field so the same delegate is passed to AddHandler and RemoveHandler.
    ''' PropertyChangedEventManager subscribes weakly, so a child does not keep this parent alive.
    ''' </summary>
    Private ReadOnly completionHandler As EventHandler(Of PropertyChangedEventArgs) = AddressOf CompletionChanged

    Protected MustOverride Function CheckCompletion() As ConditionsDefinitions.CONDITIONSTATUS

    ''' <summary>
    ''' Any child TIMEOUT makes the whole condition TIMEOUT without looking at the other children.
    ''' Only MET or UNMET triggers a full re-evaluation.
    ''' </summary>
    Protected Overridable Sub CompletionChanged(obj As ACondition, unused As PropertyChangedEventArgs)
        If obj.ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET Or obj.ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.UNMET Then
            ConditionReached = CheckCompletion()
        Else
            ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.TIMEOUT
        End If
    End Sub

    Public Sub New()
        ' Starts as MET until children are added.
        ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
    End Sub

    Public Overridable Sub AddCondition(condition As ACondition)
        valueChecks.Add(condition)
        ' Listens only for ConditionReached changes. The status is recomputed at once so it
        ' reflects the new child.
        PropertyChangedEventManager.AddHandler(condition, completionHandler, NameOf(ConditionReached))
        ConditionReached = CheckCompletion()
    End Sub

    Public Overridable Sub RemoveCondition(condition As ACondition)
        ' A null or unknown child is ignored.
        If condition Is Nothing Then Exit Sub
        If valueChecks.Contains(condition) Then
            valueChecks.Remove(condition)
            PropertyChangedEventManager.RemoveHandler(condition, completionHandler, NameOf(ConditionReached))
            ConditionReached = CheckCompletion()
        End If
    End Sub

    ''' <summary>
    ''' Starts itself before its children. OnStop uses the same order.
    ''' </summary>
    Public Overrides Sub OnStart()
        MyBase.OnStart()
        For Each conditionCheck In valueChecks
            conditionCheck.OnStart()
        Next
    End Sub

    Public Overrides Sub OnStop()
        MyBase.OnStop()
        For Each conditionCheck In valueChecks
            conditionCheck.OnStop()
        Next
    End Sub

    ''' <summary>
    ''' Depth-first search: this condition first, then each child's subtree in the order they were
    ''' added. The first match wins, and Nothing is returned when there is no match.
    ''' </summary>
    Public Overrides Function GetCondition(Of T)() As T
        'basically searches all child conditions to find this type. 
        'It then searches them for them and so forth.
        Dim res = MyBase.GetCondition(Of T)()
        If res IsNot Nothing Then
            Return res
        End If
        For Each condition In valueChecks
            res = condition.GetCondition(Of T)()
            If res IsNot Nothing Then
                Return res
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects every match, with this condition's own first and then each child's subtree in
    ''' order.
    ''' </summary>
    Public Overrides Function GetConditions(Of T)() As T()
        'basically searches all child conditions to find this type. 
        'It then searches them for them and so forth.
        Dim myList = MyBase.GetConditions(Of T)()
        Dim resList As New List(Of T)
        If myList.Count > 0 Then
            resList.AddRange(myList)
        End If
        For Each condition In valueChecks
            resList.AddRange(condition.GetConditions(Of T)())
        Next

        Return resList.ToArray
    End Function

End Class
