' The module holds shared application state: a system on/off flag with transition events, four
' registries keyed by PLC definition enums for buttons, setpoints, devices and response
' processors, frame-timing values, and three unsigned configuration words. Registration goes
' through the Add methods, which insert into the matching dictionary and then raise the matching
' event so listeners learn of each new entry. GraphingLineSettings is a WPF DependencyObject
' describing how one plotted line is drawn. Its CLR properties wrap registered dependency
' properties, and each dependency property change is re-raised through its own PropertyChanged
' event.
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Module GlobalDataManager

    ' This module is responsible for dishing out global resources

#Region " Events "
    ''' <summary>
    ''' Raised by the Add methods only after the dictionary insert succeeds, so a handler can
    ''' already look the new entry up in its registry.
    ''' </summary>
    Public Event OnButtonAdded(button As ButtonControl)
    Public Event OnSetpointAdded(sp As SPControl)
    Public Event OnDeviceAdded(dev As Device)
    Public Event OnProcessorAdded(proc As IResponseProcessor)
#End Region

#Region " Status "
    ''' <summary>
    ''' Starts off and is changed through SystemOn, so listeners see every on/off transition.
    ''' </summary>
    Private _systemOn As Boolean = False

    Public Event OnSystemOn()
    Public Event OnSystemOff()

    Public Property SystemOn() As Boolean
        Get
            Return _systemOn
        End Get
        Set(value As Boolean)
            ' Equal values return early, so setting True twice raises OnSystemOn once; events fire
            ' only on real transitions.
            If value = _systemOn Then Return
            _systemOn = value
            If value Then
                RaiseEvent OnSystemOn()
            Else
                RaiseEvent OnSystemOff()
            End If
        End Set
    End Property
#End Region


#Region " Factory "
    ''' <summary>
    ''' Created once at module initialization and exposed directly. The read-only properties stop
    ''' the dictionary from being replaced, but not from being mutated, so entries added straight to
    ''' it skip the Added events.
    ''' </summary>
    Private _GlobalButtons As New Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, ButtonControl)
    Public ReadOnly Property GlobalButtons() As Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, ButtonControl)
        Get
            Return _GlobalButtons
        End Get
    End Property
    Private _GlobalSetpoints As New Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, SPControl)
    Public ReadOnly Property GlobalSetpoints() As Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, SPControl)
        Get
            Return _GlobalSetpoints
        End Get
    End Property

    Private _GlobalDevices As New Dictionary(Of PLCDefinitions.DEVICEDEFINITIONS, Device)
    Public ReadOnly Property GlobalDevices() As Dictionary(Of PLCDefinitions.DEVICEDEFINITIONS, Device)
        Get
            Return _GlobalDevices
        End Get
    End Property
    Private _GlobalProcessors As New Dictionary(Of PLCDefinitions.PLCREQUESTTYPE, IResponseProcessor)
    Public ReadOnly Property GlobalProcessors() As Dictionary(Of PLCDefinitions.PLCREQUESTTYPE, IResponseProcessor)
        Get
            Return _GlobalProcessors
        End Get
    End Property
#End Region

#Region "Time Management"
    ''' <summary>
    ''' LastFrameTime and CurrentFrameTime both start at the module's initialization time and
    ''' DTFrameTime at zero. These are plain storage; nothing here derives DTFrameTime from the two
    ''' times, so callers must keep the three consistent.
    ''' </summary>
    Private _LastFrameTime As DateTime = Now
    Public Property LastFrameTime As DateTime
        Get
            Return _LastFrameTime
        End Get
        Set(value As DateTime)
            _LastFrameTime = value
        End Set
    End Property

    Private _CurrentFrameTime As DateTime = Now
    Public Property CurrentFrameTime As DateTime
        Get
            Return _CurrentFrameTime
        End Get
        Set(value As DateTime)
            _CurrentFrameTime = value
        End Set
    End Property

    Private _DTFrameTime As TimeSpan = TimeSpan.Zero
    Public Property DTFrameTime As TimeSpan
        Get
            Return _DTFrameTime
        End Get
        Set(value As TimeSpan)
            _DTFrameTime = value
        End Set
    End Property
#End Region

#Region "PLC Communication"
    ''' <summary>
    ''' The three configuration words start at 0 and are stored exactly as set, with no range
    ''' checks.
    ''' </summary>
    Private _ControlsConfig As UInteger = 0UI
    Public Property ControlsConfig As UInteger
        Get
            Return _ControlsConfig
        End Get
        Set(value As UInteger)
            _ControlsConfig = value
        End Set
    End Property
    Private _DeviceConfig As UInteger = 0UI
    Public Property DeviceConfig As UInteger
        Get
            Return _DeviceConfig
        End Get
        Set(value As UInteger)
            _DeviceConfig = value
        End Set
    End Property
    Private _ReadoutConfig As UInteger = 0UI
    Public Property ReadoutConfig As UInteger
        Get
            Return _ReadoutConfig
        End Get
        Set(value As UInteger)
            _ReadoutConfig = value
        End Set
    End Property

#End Region

#Region " Definitions "
    ''' <summary>
    ''' Dictionary.Add throws ArgumentException for a key already present, so registering the same
    ''' uId twice fails before the event is raised and keeps the first control.
    ''' </summary>
    Public Sub AddButton(uId As PLCDefinitions.CONTROLSDEFINITIONS, button As ButtonControl)
        GlobalButtons.Add(uId, button)

        RaiseEvent OnButtonAdded(button)
    End Sub

    Public Sub AddSetpoint(uId As PLCDefinitions.CONTROLSDEFINITIONS, sp As SPControl)
        GlobalSetpoints.Add(uId, sp)
        RaiseEvent OnSetpointAdded(sp)
    End Sub

    Public Sub AddDevice(uId As PLCDefinitions.DEVICEDEFINITIONS, dev As Device)
        GlobalDevices.Add(uId, dev)
        RaiseEvent OnDeviceAdded(dev)
    End Sub

    ''' <summary>
    ''' Same pattern as the other Add methods: at most one processor per request type, and a
    ''' duplicate type throws before OnProcessorAdded is raised.
    ''' </summary>
    Public Sub AddProccessor(type As PLCDefinitions.PLCREQUESTTYPE, proc As IResponseProcessor)
        GlobalProcessors.Add(type, proc)
        RaiseEvent OnProcessorAdded(proc)
    End Sub
#End Region

End Module

''' <summary>
''' Per-line graph settings held as dependency properties, so they can be data-bound and observed
''' through one change event.
''' </summary>
Public Class GraphingLineSettings
    Inherits DependencyObject

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The base call runs first so WPF's own property handling completes before subscribers get the
    ''' args, which carry the changed property and its old and new values.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(args As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(args)
        RaiseEvent PropertyChanged(Me, args)
    End Sub


    Public Event PropertyChanged(obj As GraphingLineSettings, args As DependencyPropertyChangedEventArgs)

    ''' <summary>
    ''' Registered without metadata, so AxisMin, AxisMax and MajorUnits default to 0 and the string
    ''' properties default to Nothing.
    ''' </summary>
    Public Shared ReadOnly Property dpAxisMin = DependencyProperty.Register("AxisMin", GetType(Single), GetType(GraphingLineSettings))
    Public Shared ReadOnly Property dpAxisMax = DependencyProperty.Register("AxisMax", GetType(Single), GetType(GraphingLineSettings))
    Public Shared ReadOnly Property dpUnitConversion = DependencyProperty.Register("UnitConversion", GetType(String), GetType(GraphingLineSettings))
    'Color
    Public Shared ReadOnly Property dpColor = DependencyProperty.Register("Color", GetType(Color), GetType(GraphingLineSettings), New PropertyMetadata(Colors.Red))
    ''' <summary>
    ''' Registered without metadata, so MajorUnits defaults to 0.
    ''' </summary>
    Public Shared ReadOnly Property dpMajorUnits = DependencyProperty.Register("MajorUnits", GetType(Single), GetType(GraphingLineSettings))
    ''' <summary>
    ''' Visibility defaults to True and LogScale and IsShown to False. Color, registered just above,
    ''' defaults to Colors.Red.
    ''' </summary>
    Public Shared ReadOnly Property dpVisibility = DependencyProperty.Register("Visibility", GetType(Boolean), GetType(GraphingLineSettings), New PropertyMetadata(True))
    Public Shared ReadOnly Property dpFriendlyName = DependencyProperty.Register("FriendlyName", GetType(String), GetType(GraphingLineSettings))
    Public Shared ReadOnly Property dpNativeUnits = DependencyProperty.Register("NativeUnits", GetType(String), GetType(GraphingLineSettings), New PropertyMetadata())
    Public Shared ReadOnly Property dpLogScale = DependencyProperty.Register("LogScale", GetType(Boolean), GetType(GraphingLineSettings), New PropertyMetadata(False))
    Public Shared ReadOnly Property dpIsShown = DependencyProperty.Register("IsShown", GetType(Boolean), GetType(GraphingLineSettings), New PropertyMetadata(False))
    ''' <summary>
    ''' HardwareId and BitId are ordinary auto-properties, not dependency properties, so changing
    ''' them raises no PropertyChanged.
    ''' </summary>
    Public Property HardwareId As PLCDefinitions.PLCHARDWARETYPE
    Public Property BitId As UInteger

    Public Property NativeUnits As String
        Get
            ' GetValue returns Object, and the Return converts it implicitly to the property type;
            ' the same applies to every getter below.
            Return GetValue(dpNativeUnits)
        End Get
        Set
            SetValue(dpNativeUnits, Value)
        End Set
    End Property

    Public Property FriendlyName As String
        Get
            Return Me.GetValue(dpFriendlyName)
        End Get
        Set(value As String)
            Me.SetValue(dpFriendlyName, value)
        End Set
    End Property

    Public Property AxisMin As Single
        Get
            Return GetValue(dpAxisMin)
        End Get
        Set(value As Single)
            SetValue(dpAxisMin, value)
        End Set
    End Property

    Public Property AxisMax As Single
        Get
            Return GetValue(dpAxisMax)
        End Get
        Set(value As Single)
            SetValue(dpAxisMax, value)
        End Set
    End Property

    Public Property UnitConversion As String
        Get
            Return GetValue(dpUnitConversion)
        End Get
        Set(value As String)
            SetValue(dpUnitConversion, value)
        End Set
    End Property

    Public Property MajorUnits As Single
        Get
            Return GetValue(dpMajorUnits)
        End Get
        Set(value As Single)
            SetValue(dpMajorUnits, value)
        End Set
    End Property

    Public Property LogScale As Boolean
        Get
            Return Me.GetValue(dpLogScale)
        End Get
        Set(value As Boolean)
            Me.SetValue(dpLogScale, value)
        End Set
    End Property

    Public Property Color As Color
        Get
            ' Because dpColor's default is Colors.Red, an unset Color reads red. Returning Nothing
            ' from a Color property yields the default structure, with all channels zero.
            Dim obj = GetValue(dpColor)
            If obj Is Nothing Then Return Nothing
            Return obj
        End Get
        Set(value As Color)
            SetValue(dpColor, value)
        End Set
    End Property

    ''' <summary>
    ''' Spelled Visiblity here, while the backing dependency property is registered as "Visibility";
    ''' bindings by name must use the registered name.
    ''' </summary>
    Public Property Visiblity As Boolean
        Get
            Return GetValue(dpVisibility)
        End Get
        Set(value As Boolean)
            SetValue(dpVisibility, value)
        End Set
    End Property

    ''' <summary>
    ''' IsShown is separate from Visiblity, each with its own default: False here, True for
    ''' Visiblity.
    ''' </summary>
    Public Property IsShown As Boolean
        Get
            Return GetValue(dpIsShown)
        End Get
        Set(value As Boolean)
            SetValue(dpIsShown, value)
        End Set
    End Property
End Class
