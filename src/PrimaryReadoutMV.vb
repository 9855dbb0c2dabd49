Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' An editable readout. The given bindings set Value and IsAltitude; a Value that the operator
''' enters goes through the SetProperty, so the simulation goes on from it.
''' </summary>
Public Class PrimaryReadoutMV
    Inherits DependencyObject

    ''' <summary>
    ''' Registered without metadata, so Value starts at the Single default of 0 until the binding
    ''' supplies a value; every change of it passes through OnPropertyChanged below.
    ''' </summary>
    Public Shared Property dpValue As DependencyProperty = DependencyProperty.Register("Value", GetType(Single), GetType(PrimaryReadoutMV))
    Public Shared Property dpIsAltitude As DependencyProperty = DependencyProperty.Register("IsAltitude", GetType(Boolean), GetType(PrimaryReadoutMV))
    ''' <summary>
    ''' Only CheckAlarm sets this; the IsAlarm property has no setter, so its value always follows
    ''' from Value and AlarmLimits.
    ''' </summary>
    Public Shared Property dpIsAlarm As DependencyProperty = DependencyProperty.Register("IsAlarm", GetType(Boolean), GetType(PrimaryReadoutMV))

    ''' <summary>
    ''' Receives every new Value, so the simulated object carries on from it.
    ''' </summary>
    Private ReadOnly setter As SetProperty

    Public ReadOnly Property FriendlyName As String
    Public ReadOnly Property NativeUnits As String
    Public ReadOnly Property AlarmLimits As SettingsAlarmLimits

    Public Property Value As Single
        Get
            Return GetValue(dpValue)
        End Get
        Set(ByVal value As Single)
            SetValue(dpValue, value)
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

    ''' <summary>
    ''' True while Value lies outside MinAlarm..MaxAlarm.
    ''' </summary>
    Public ReadOnly Property IsAlarm As Boolean
        Get
            Return GetValue(dpIsAlarm)
        End Get
    End Property

    Public Sub New(ByVal friendlyName As String, ByVal nativeUnits As String, ByVal setter As SetProperty, ByVal currentValue As Binding, ByVal isAltitude As Binding, ByVal alarmLimits As SettingsAlarmLimits)
        _FriendlyName = friendlyName
        _NativeUnits = nativeUnits
        _AlarmLimits = alarmLimits
        Me.setter = setter
        ' CheckAlarm takes no arguments; VB's relaxed delegates let it handle PropertyChanged, so
        ' changing a limit recomputes IsAlarm at once.
        AddHandler alarmLimits.PropertyChanged, AddressOf CheckAlarm
        ' Any value the binding delivers that differs from the current one runs OnPropertyChanged,
        ' so the setter also gets values that come in through the binding, not only values the
        ' operator types.
        BindingOperations.SetBinding(Me, dpValue, currentValue)
        BindingOperations.SetBinding(Me, dpIsAltitude, isAltitude)
        ' Covers a bound value that equals the default 0 and so raises no change. With limits
        ' 10..50 that start gives IsAlarm True.
        CheckAlarm()
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal args As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(args)
        ' IsAltitude and IsAlarm changes pass through here too but are skipped, so CheckAlarm
        ' setting dpIsAlarm does not call itself again.
        If args.Property Is dpValue Then
            setter.SetValue(Value)
            CheckAlarm()
        End If
    End Sub

    Private Sub CheckAlarm()
        ' Both bounds are exclusive: with limits 10..50, 10 and 50 raise no alarm, while 9.9 and
        ' 50.1 do; a NaN Value fails both comparisons and raises none.
        SetValue(dpIsAlarm, Value < AlarmLimits.MinAlarm OrElse Value > AlarmLimits.MaxAlarm)
    End Sub
End Class
