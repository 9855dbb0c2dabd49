Imports System.Windows.Data
Imports System.ComponentModel
Imports System.Windows.Threading

#Region "Classes"
''' <summary>
''' Represents a condition that is owned by the step. Not thread safe! Only one thread should be acting on a single step.
''' </summary>
Public MustInherit Class ACondition
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A new condition starts as UNMET until a subclass or a binding evaluates it.
    ''' </summary>
    Protected _conditionReached As CONDITIONSTATUS = CONDITIONSTATUS.UNMET

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Overridable Property ConditionReached As CONDITIONSTATUS
        Get
            Return _conditionReached
        End Get
        Protected Set(value As CONDITIONSTATUS)
            ' Notification is raised only on an actual change, so repeated sets of the same
            ' status stay silent.
            If _conditionReached <> value Then
                _conditionReached = value
                PropertyChange(NameOf(ConditionReached))
            End If
        End Set
    End Property


    Protected Sub PropertyChange(propertyName As String)
        PropertyChange(New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub PropertyChange(propertyArgs As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, propertyArgs)
    End Sub

    Public Overridable Sub OnStart()
    End Sub

    Public Overridable Sub OnStop()
    End Sub

    ''' <summary>
    ''' Returns the current condition, or casts "this" (the condition retrieving the type) to the requested typed object
    ''' </summary>
    ''' <typeparam name="T">The type we are trying to cast.</typeparam>
    ''' <remarks>Override Upon inheritance to return sibling condition rather then default of self</remarks>
    Public Overridable Function GetCondition(Of T)() As T
        ' Returns Me when it is of type T, otherwise Nothing (the default value when T is a
        ' value type).
        If TypeOf Me Is T Then Return CTypeDynamic(Of T)(Me)
        Return Nothing
    End Function

    ''' <summary>
    ''' Retrieves the conditions "baked in" to a condition. 
    ''' </summary>
    ''' <typeparam name="T">The type we are trying to cast.</typeparam>
    Public Overridable Function GetConditions(Of T)() As T()
        ' Never returns Nothing: either a one-element array holding Me, or an empty array.
        If TypeOf Me Is T Then Return New T() {CTypeDynamic(Of T)(Me)}
        Return New T() {}
    End Function

End Class

''' <summary>
''' A class used to deconflict between actors attempting to use resources with limited capacity (IE: analytical ports).
''' The goal is to ensure that if 2 steps attempt to run in parallel, they will not be allowed to acquire the resource
''' at the same time, preventing a clash and the possible failure of one of the steps.
''' </summary>
Public Class ExclusiveGroupConditionFactory
    ''' <summary>
    ''' One key per group id, so every condition built from keys of the same factory and id
    ''' contends for the same reservation.
    ''' </summary>
    Private groupKeys As New Dictionary(Of UInteger, ExclusiveGroupCondition.ExclusiveKey)
    Public Function GetKey(groupId As UInteger) As ExclusiveGroupCondition.ExclusiveKey
        ' The key is created on first request and the same instance is returned on every later
        ' call.
        If Not groupKeys.ContainsKey(groupId) Then groupKeys.Add(groupId, New ExclusiveGroupCondition.ExclusiveKey(groupId))
        Return groupKeys(groupId)
    End Function
End Class

''' <summary>
''' Tracks a concurrency event. If two conditions need to acquire the resource in the same time, the step that owns the condition that has been waiting
''' the longest will be allowed to go first (the first step wins the race)
''' The structure is as follows:
''' -The Factory is used to tie multiple ExclusiveGroupConditions to the same key
''' -The Key is used to mark one of the many conditions using the resource as acquired
''' -The condition generates a thread safe signal (ConditionsDetermineStatus) that will be raised when:
'''     1. The Key is unreserved and this condition owns the key
'''     2. The Key is reserved by another condition
''' </summary>
Public Class ExclusiveGroupCondition
    Inherits ACondition

#Region "Classes"
    Public Class ExclusiveKey
        Implements INotifyPropertyChanged

        Private _isReserved As Boolean = False
        Private owner As Object = Nothing
        Public ReadOnly Property GroupId As UInteger

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Public Property Reserved As Boolean
            Get
                Return _isReserved
            End Get
            Private Set(value As Boolean)
                _isReserved = value
                ' Raises PropertyChanged on every set, even when the value does not change.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Reserved)))
            End Set
        End Property

        ''' <summary>
        ''' A Nothing owner is ignored. Acquiring an already reserved key throws, so callers
        ''' must test Reserved first.
        ''' </summary>
        Public Sub Acquire(obj As Object)
            If obj IsNot Nothing Then
                If Reserved Then Throw New InvalidOperationException("Unexpected Acquire on line 43 in ConditionClassDefinitions. Check the Reserved property before using Acquire")
                owner = obj
                Reserved = True
            End If
        End Sub
        ''' <summary>
        ''' Reference comparison: only the exact object passed to Acquire counts as owner.
        ''' </summary>
        Public Function IsOwner(obj As Object) As Boolean
            Return owner Is obj
        End Function
        ''' <summary>
        ''' Clears the reservation for any non-Nothing caller without checking ownership.
        ''' Callers that must not drop another owner's reservation test IsOwner first, as
        ''' ExclusiveKeyExempt.Release does.
        ''' </summary>
        Public Sub Release(obj As Object)
            If obj IsNot Nothing Then
                Reserved = False
                owner = Nothing
            End If
        End Sub

        Public Sub New(gId As UInteger)
            GroupId = gId
        End Sub

    End Class
#End Region

    Protected ReadOnly Property MyKey As ExclusiveKey
    ''' <summary>
    ''' Status is derived, never stored. It is MET while this condition owns the key. Otherwise
    ''' it is MET only while the key is unreserved, and UNMET while any other owner holds it.
    ''' The setter ignores writes.
    ''' </summary>
    Public Overrides Property ConditionReached As CONDITIONSTATUS
        Get
            If MyKey.IsOwner(Me) Then Return CONDITIONSTATUS.MET Else Return equalsCondition.ConditionReached
        End Get
        Protected Set(value As CONDITIONSTATUS)

        End Set
    End Property

    ''' <summary>
    ''' Tracks whether the key's Reserved property equals False.
    ''' </summary>
    Protected WithEvents equalsCondition As New ValueEqualsCondition(Of Boolean)

    ''' <summary>
    ''' When the KEY changes, we will not receive notifications from the condition. We will need to bubble up
    ''' the status of the key.
    ''' </summary>
    Private Sub bubbleUpFn() Handles equalsCondition.PropertyChanged
        PropertyChange(NameOf(ConditionReached))
    End Sub

    Public Sub New(groupKey As ExclusiveKey)
        MyBase.New()
        _MyKey = groupKey
        ' Set before binding so the first evaluation inside BindValue already compares against
        ' False.
        equalsCondition.CheckedValue = False
        ' BindValue starts the binding itself because delayedBinding is False. The condition
        ' therefore follows the key from construction, and the OnStart call below is a no-op
        ' due to the started flag.
        equalsCondition.BindValue(MyKey, NameOf(ExclusiveKey.Reserved))
        equalsCondition.OnStart()
    End Sub

    ''' <summary>
    ''' Marks the key as owned by the current condition. After acquire is called, the ConditionDetermineStatus property will return MET
    ''' as long as no other Acquire was called between this call and the call to Acquire.
    ''' </summary>
    Public Overridable Sub Acquire()
        ' Throws InvalidOperationException if any owner, including this one, already holds the
        ' key.
        MyKey.Acquire(Me)
    End Sub

    ''' <summary>
    ''' Removes the owner from the Key. After calling release, the ConditionDetermineStatus will return UNMET if
    ''' Acquire was called afterwards
    ''' </summary>
    Public Overridable Sub Release()
        MyKey.Release(Me)
    End Sub

    ''' <summary>
    ''' When the condition is started, we will activate the equalsCondition object that tracks changes to the key.
    ''' </summary>
    Public Overrides Sub OnStart()
        MyBase.OnStart()
        ' Calling this after OnStop subscribes to the key again and re-reads Reserved.
        equalsCondition.OnStart()
    End Sub

    ''' <summary>
    ''' The object calling this function should be leaving control of the equals condition. This instance's work is now done.
    ''' </summary>
    Public Overrides Sub OnStop()
        MyBase.OnStop()
        ' After this, key changes raise no ConditionReached notification here, although the
        ' getter still reads ownership live.
        equalsCondition.OnStop()
    End Sub

    ''' <summary>
    ''' Returns TRUE if this condition is the current owner of the key. Mostly used for internal code, but 
    ''' this can be used in code that utilizes the key.
    ''' </summary>
    Public Overridable Function IsOwner() As Boolean
        Return MyKey.IsOwner(Me)
    End Function
End Class

''' <summary>
''' An Condition that always determines status as MET
''' </summary>
Public Class ExclusiveKeyExempt
    Inherits ExclusiveGroupCondition

    ''' <summary>
    ''' Always MET, whatever the key state, so this condition never waits on the group.
    ''' </summary>
    Public Overrides Property ConditionReached As CONDITIONSTATUS
        Get
            Return CONDITIONSTATUS.MET
        End Get
        Protected Set(value As CONDITIONSTATUS)

        End Set
    End Property

    Public Sub New(groupKey As ExclusiveKey)
        MyBase.New(groupKey)
    End Sub

    Public Overrides Sub Acquire()
        ' Acquires only a free key, so unlike the base class it never throws on a reserved
        ' key.
        If MyKey.Reserved Then Exit Sub 'If the key is reserved by another object, we can't acquired it.
        MyBase.Acquire()
    End Sub

    Public Overrides Sub Release()
        ' Releases only its own reservation, so another owner's hold is never cleared.
        If Not MyKey.IsOwner(Me) Then Exit Sub 'Currently, this object is not releasing it's own ownership. leave the key alone
        MyBase.Release()
    End Sub

End Class

''' <summary>
''' These Key Conditions are always "ready" to be acquired by another condition. They break concurrency.
''' </summary>
Public Class NoPriorityKeyCondition
    Inherits ExclusiveGroupCondition
    Public Sub New(groupKey As ExclusiveKey)
        MyBase.New(groupKey)
    End Sub
    ''' <summary>
    ''' Never reserves the key, so this condition's status is MET only while no other owner
    ''' holds the key.
    ''' </summary>
    Public Overrides Sub Acquire()
        'A NoPriorityKey Condition will not acquire keys.
    End Sub

    Public Overrides Sub Release()
        'A NoPriorityKey Condition will not acquire keys.
    End Sub
End Class

''' <summary>
''' Represents a local timer. Only to be used in single threaded execution environments. 
''' </summary>
Public Class TimeCondition
    Inherits ACondition

    Protected _timeCondition As TimeSpan

    ''' <summary>
    ''' Created with the constructing thread's Dispatcher, so Tick runs on that thread.
    ''' </summary>
    Protected WithEvents threadTimer As New DispatcherTimer

    Public Overridable Property TimeCondition As TimeSpan
        Get
            Return _timeCondition
        End Get
        Set(value As TimeSpan)
            If Not _timeCondition = value Then
                _timeCondition = value
                PropertyChange(NameOf(TimeCondition))
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property ClockRunning As Boolean
        Get
            Return threadTimer.IsEnabled()
        End Get
    End Property

    ''' <summary>
    ''' A DispatcherTimer ticks every Interval until stopped, so stopping first makes this a
    ''' one-shot.
    ''' </summary>
    Protected Overridable Sub OnComplete(sender As Object, e As EventArgs) Handles threadTimer.Tick
        threadTimer.Stop()
        ConditionReached = CONDITIONSTATUS.MET
        PropertyChange(NameOf(ClockRunning))
    End Sub

    Public Overridable Sub StartTimer()
        ' Resetting to UNMET lets a finished condition be re-armed by starting again.
        ConditionReached = CONDITIONSTATUS.UNMET
        ' Interval is copied only here, so a TimeCondition change takes effect at the next
        ' StartTimer. DispatcherTimer rejects a negative interval.
        threadTimer.Interval = Me.TimeCondition
        threadTimer.Start()
        PropertyChange(NameOf(ClockRunning))
    End Sub

    Public Overridable Sub StopTimer()
        threadTimer.Stop()
        ' A manual stop is reported as TIMEOUT, distinct from MET on natural completion.
        ConditionReached = CONDITIONSTATUS.TIMEOUT
        PropertyChange(NameOf(ClockRunning))
    End Sub

    Public Sub New()
        MyBase.New()
        ' A fresh condition therefore starts in TIMEOUT with the clock stopped, not in UNMET.
        StopTimer()
    End Sub

    Public Overrides Sub OnStart()
        MyBase.OnStart()
        StartTimer()
    End Sub
End Class

''' <summary>
''' Uses a caller-supplied timer, so every condition attached to the same timer receives its
''' Tick.
''' </summary>
Public Class ExternalTimeCondition
    Inherits ACondition

    Protected _timeCondition As TimeSpan

    Protected WithEvents threadTimer As DispatcherTimer
    Private callback As New EventHandler(AddressOf OnComplete)
    Protected isRunning As Boolean = False

    Public Overridable Property TimeCondition As TimeSpan
        Get
            Return _timeCondition
        End Get
        Set(value As TimeSpan)
            If Not _timeCondition = value Then
                _timeCondition = value
                PropertyChange(NameOf(TimeCondition))
            End If
        End Set
    End Property

    Public Overridable Property ClockRunning As Boolean
        Get
            Return isRunning
        End Get
        Protected Set(value As Boolean)
            If value <> isRunning Then
                isRunning = value
                PropertyChange(NameOf(ClockRunning))
            End If
        End Set
    End Property

    ''' <summary>
    ''' isRunning is written directly, so no ClockRunning notification is raised here.
    ''' </summary>
    Protected Overridable Sub OnComplete(sender As Object, e As EventArgs) Handles threadTimer.Tick
        ConditionReached = CONDITIONSTATUS.MET
        threadTimer.Stop()
        isRunning = False
    End Sub

    Public Overridable Sub StartTimer()
        ConditionReached = CONDITIONSTATUS.UNMET
        threadTimer.Interval = Me.TimeCondition
        threadTimer.Start()
        isRunning = True
    End Sub

    Public Overridable Sub StopTimer()
        ' Unlike TimeCondition, a manual stop here reports MET.
        ConditionReached = CONDITIONSTATUS.MET
        threadTimer.Stop()
        isRunning = False
    End Sub

    Public Sub New(tTimer As DispatcherTimer)
        MyBase.New
        ' Assigning the WithEvents field attaches OnComplete to this timer's Tick.
        Me.threadTimer = tTimer
    End Sub

    Public Overrides Sub OnStart()
        MyBase.OnStart()
        StartTimer()
    End Sub
End Class

''' <summary>
''' A condition that tracks whether a INotifyPropertyChanged object has a property value that is equals to a static value.
''' This class is not thread safe.
''' </summary>
''' <typeparam name="T">The type of the property we are checking the equality of</typeparam>
Public Class ValueEqualsCondition(Of T)
    Inherits ACondition

    Protected _checkedValue As T

    Protected converter As IValueConverter = Nothing
    Protected converterParam As Object = Nothing
    Protected propertyData As System.Reflection.PropertyInfo
    Protected _sourceObject As INotifyPropertyChanged = Nothing
    Protected _propName As String
    Protected started As Boolean = False

    Public ReadOnly Property SourceObject As INotifyPropertyChanged
        Get
            Return _sourceObject
        End Get
    End Property

    ''' <summary>
    ''' represents the static value we are checking against the property value the ConditionReachedStatus should only 
    ''' be TRUE if _checkedValue = the current property value of _sourceObject
    ''' </summary>
    ''' <remarks>Setting this value will trigger the PropertyChanged notification when _checkedvalue is changed.</remarks>
    Public Property CheckedValue As T
        Get
            Return _checkedValue
        End Get
        Set(ByVal value As T)
            If Not Object.Equals(_checkedValue, value) Then
                _checkedValue = value
                PropertyChange(NameOf(CheckedValue))
            End If
        End Set
    End Property

    Protected Overridable Sub PropertyHandler(obj As Object, args As PropertyChangedEventArgs)
        ' The value is read by reflection from the sender, not taken from the event args.
        Dim tmp = propertyData.GetValue(obj)
        Dim retVal As T

        ' Without a converter, the raw value is converted to T implicitly.
        retVal = If(converter Is Nothing, tmp, converter.Convert(tmp, GetType(T), converterParam, Nothing))

        ' A missing value maps to TIMEOUT. For a value-type T, retVal is never Nothing.
        If retVal Is Nothing Then
            ConditionReached = CONDITIONSTATUS.TIMEOUT
        ElseIf Object.Equals(CheckedValue, retVal) Then
            ConditionReached = CONDITIONSTATUS.MET
        Else
            ConditionReached = CONDITIONSTATUS.UNMET
        End If
    End Sub

    Public Overridable Sub BindValue(obj As INotifyPropertyChanged, propName As String, Optional valueConverter As IValueConverter = Nothing,
                                    Optional parameter As Object = Nothing, Optional delayedBinding As Boolean = False)
        ' Stops any previous binding first, so rebinding detaches the handler from the old
        ' source.
        OnStop()
        _propName = propName
        converter = valueConverter
        converterParam = parameter
        _sourceObject = obj
        ' With delayedBinding, no property lookup or subscription happens until OnStart.
        If Not delayedBinding Then OnStart()
    End Sub

    ''' <summary>
    ''' Remove this condition when the step is completed. If this step/condition is never used again, DO NOT attempt to bind by calling
    ''' bind. Instead, create a new step & condition.
    ''' </summary>
    Protected Overridable Sub DelayedBinding()
        ' GetProperty returns Nothing for an unknown name.
        propertyData = _sourceObject.GetType().GetProperty(_propName)
        ' Evaluates once immediately, so the status matches the current value before any
        ' change event arrives.
        InvalidateValue()
        ' Weak subscription filtered to _propName, so the source does not keep this condition
        ' alive.
        PropertyChangedEventManager.AddHandler(_sourceObject, AddressOf PropertyHandler, _propName)
    End Sub
    ''' <summary>
    ''' When starting the condition, we will enable the delayed binding. There is no need to delay binding otherwise.
    ''' </summary>
    Public Overrides Sub OnStart()
        ' The started flag makes repeated OnStart calls no-ops, preventing duplicate handlers.
        If Not started Then
            MyBase.OnStart()
            started = True
            DelayedBinding()
        End If
    End Sub

    Public Overrides Sub OnStop()
        If started Then
            MyBase.OnStop()
            started = False
            PropertyChangedEventManager.RemoveHandler(_sourceObject, AddressOf PropertyHandler, _propName)
        End If
    End Sub

    Public Overridable Sub InvalidateValue()
        ' Relies on propertyData, so this is valid only after DelayedBinding has run.
        PropertyHandler(_sourceObject, New PropertyChangedEventArgs(propertyData.Name))
    End Sub

End Class

Public Class PropertiesEqualsCondtion(Of T As IEquatable(Of T))
    Inherits ACondition

    Protected sourceConverter As IValueConverter = Nothing
    Protected sourceConverterParam As Object = Nothing
    Protected sourcePropertyData As System.Reflection.PropertyInfo
    Protected sourceObject As Object = Nothing

    Protected targetConverter As IValueConverter = Nothing
    Protected targetConverterParam As Object = Nothing
    Protected targetPropertyData As System.Reflection.PropertyInfo
    Protected targetObject As Object = Nothing

    Protected Overridable Sub PropertyHandler(obj As Object, args As PropertyChangedEventArgs)
        ' Stays TIMEOUT until both the source and the target are bound.
        If sourceObject Is Nothing Or targetObject Is Nothing Then
            ConditionReached = CONDITIONSTATUS.TIMEOUT
            Exit Sub
        End If

        'Get the source value
        Dim sValue = sourcePropertyData.GetValue(sourceObject)
        'Convert the value of the source value from the source converter
        Dim sDest As T = If(sourceConverter Is Nothing, sValue, sourceConverter.Convert(sValue, GetType(T), sourceConverterParam, Nothing))

        'Get the target value
        Dim tValue = targetPropertyData.GetValue(targetObject)
        'Convert the value of the target value from the target converter
        Dim tDest As T = If(targetConverter Is Nothing, tValue, targetConverter.Convert(tValue, GetType(T), targetConverterParam, Nothing))

        ' A Nothing value from either side, raw or converted, gives TIMEOUT.
        If sDest Is Nothing Or tDest Is Nothing Then
            ConditionReached = CONDITIONSTATUS.TIMEOUT
        ElseIf tDest.Equals(sDest) Then
            ConditionReached = CONDITIONSTATUS.MET
        Else
            ConditionReached = CONDITIONSTATUS.UNMET
        End If
    End Sub

    Public Overridable Sub BindSourceValue(obj As INotifyPropertyChanged, propName As String, Optional valueConverter As IValueConverter = Nothing,
                                    Optional parameter As Object = Nothing)
        ' Detaches from the previously bound source, under the name it was bound with, before
        ' rebinding.
        If sourcePropertyData IsNot Nothing Then PropertyChangedEventManager.RemoveHandler(sourceObject, AddressOf PropertyHandler, sourcePropertyData.Name)

        sourceConverter = valueConverter
        sourceConverterParam = parameter
        sourceObject = obj

        sourcePropertyData = obj.GetType().GetProperty(propName)

        ' Evaluates immediately. While no target is bound the result is TIMEOUT.
        InvalidateSourceValue()

        PropertyChangedEventManager.AddHandler(obj, AddressOf PropertyHandler, propName)
    End Sub

    Public Overridable Sub BindTargetValue(obj As INotifyPropertyChanged, propName As String, Optional valueConverter As IValueConverter = Nothing,
                                    Optional parameter As Object = Nothing)
        If targetPropertyData IsNot Nothing Then PropertyChangedEventManager.RemoveHandler(targetObject, AddressOf PropertyHandler, targetPropertyData.Name)

        targetConverter = valueConverter
        targetConverterParam = parameter
        targetObject = obj

        targetPropertyData = obj.GetType().GetProperty(propName)

        InvalidateTargetValue()

        ' The same handler serves both objects, so a change on either side re-evaluates both.
        PropertyChangedEventManager.AddHandler(obj, AddressOf PropertyHandler, propName)

    End Sub

    Public Overridable Sub InvalidateSourceValue()
        PropertyHandler(sourceObject, New PropertyChangedEventArgs(sourcePropertyData.Name))
    End Sub

    Public Overridable Sub InvalidateTargetValue()
        PropertyHandler(targetObject, New PropertyChangedEventArgs(targetPropertyData.Name))
    End Sub
End Class

#End Region

Public Module ConditionsDefinitions
    ''' <summary>
    ''' OperandCondition combines these bitwise, so UNMET is zero and MET is not.
    ''' </summary>
    Public Enum CONDITIONSTATUS As UInteger
        UNMET = 0
        MET = 1
        TIMEOUT = 2
    End Enum
End Module
