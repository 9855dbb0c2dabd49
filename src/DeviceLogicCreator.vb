' Switches vacuum and thermal devices on or off from shared setpoint controls and buttons. Each
' toggle class has a shared GenerateCreator that tests the global controls configuration and
' returns either a DeviceLogicCreator for that class or Nothing. Once the creator's Device is set,
' Create builds a new toggle whose Target is that device. The toggle constructors fetch their
' controls and buttons from GlobalDataManager once, and each Update reads them to set Target.IsOn,
' so a device follows its controls only as often as Update is called.
Imports NorsaRo.PLCDefinitions

Public Class PurgeToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Private vButton As ButtonControl
    ''' <summary>
    ''' The configuration is ANDed with both flags and the result is tested as a Boolean, so a
    ''' creator is returned when either the purge button or pressure control is configured, and
    ''' Nothing when neither is.
    ''' </summary>
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If((GlobalDataManager.ControlsConfig And
        (CONTROLSCONFIGURATION.PURGE_BUTTON Or CONTROLSCONFIGURATION.PRESSURE_CONTROL)), New DeviceLogicCreator(Of PurgeToggle)(), Nothing)
    End Function
    Public Sub New()
        ' Each field is filled only when its feature flag is set. An unconfigured field stays
        ' Nothing, and the null-conditional reads in Update treat it as off.
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.PRESSURE_CONTROL) Then pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PRESSURE_CONTROL)
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.PURGE_BUTTON) Then vButton = GlobalDataManager.GlobalButtons(CONTROLSDEFINITIONS.PURGE_BUTTON)
    End Sub
    ''' <summary>
    ''' Pressure control takes priority over the button. When it is on in purge mode, the device
    ''' stays on while the hardware setpoint is above the reading: setpoint 760 against a reading of
    ''' 500 turns it on, and 760 against 760 turns it off. When control is on in any other mode,
    ''' Target.IsOn keeps its previous state.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If pControl?.IsOn Then
            If pControl.Modes.Length > 0 And pControl.CurrentMode = "purge" Then
                If pControl.HardwareSetpoint > pControl.CurrentValue Then
                    Target.IsOn = True
                Else
                    Target.IsOn = False
                End If
            End If
        Else
            ' This branch runs when pressure control is absent or off. The purge button then
            ' drives the device directly, and a missing button reads as off.
            If vButton?.IsOn Then
                Target.IsOn = True
            Else
                Target.IsOn = False
            End If
        End If
    End Sub
End Class
Public Class GateValveToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Private vButton As ButtonControl
    ''' <summary>
    ''' The whole configuration value is tested as a Boolean, so a creator is returned whenever any
    ''' configuration flag is set.
    ''' </summary>
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If(GlobalDataManager.ControlsConfig,
        New DeviceLogicCreator(Of GateValveToggle)(), Nothing)
    End Function
    Public Sub New()
        pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PRESSURE_CONTROL)
        vButton = GlobalDataManager.GlobalButtons(CONTROLSDEFINITIONS.HIGH_VAC_BUTTON)
    End Sub
    ''' <summary>
    ''' The device is on only while the high-vacuum button is on and the pressure reading is at or
    ''' below 2. With the button on, a reading of 1.5 opens it and 2.5 closes it.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If vButton.IsOn And pControl.CurrentValue <= 2 Then
            Target.IsOn = True
        Else
            Target.IsOn = False
        End If
    End Sub
End Class
Public Class RoughValveToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Private vButton As ButtonControl

    Public Shared Function GenerateCreator() As DLogicCreator
        Return If((GlobalDataManager.ControlsConfig And
            (CONTROLSCONFIGURATION.PRESSURE_CONTROL Or CONTROLSCONFIGURATION.ROUGH_BUTTON)),
        New DeviceLogicCreator(Of RoughValveToggle)(), Nothing)
    End Function
    Public Sub New()
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.PRESSURE_CONTROL) Then pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PRESSURE_CONTROL)
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.ROUGH_BUTTON) Then vButton = GlobalDataManager.GlobalButtons(CONTROLSDEFINITIONS.ROUGH_BUTTON)
    End Sub
    ''' <summary>
    ''' With pressure control on, the device runs while the reading is above the hardware setpoint,
    ''' that is, while pressure still has to come down: setpoint 100 against a reading of 300 turns
    ''' it on. Otherwise the rough button decides.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If pControl?.IsOn Then
            If pControl.HardwareSetpoint < pControl.CurrentValue Then
                Target.IsOn = True
            Else
                Target.IsOn = False
            End If
        Else
            If vButton?.IsOn Then
                Target.IsOn = True
            Else
                Target.IsOn = False
            End If
        End If
    End Sub
End Class
Public Class RoughPumpToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Private vButton As ButtonControl
    Private tButton As ButtonControl

    ''' <summary>
    ''' A creator is returned when any of pressure control, the rough button or the high-vacuum
    ''' button is configured.
    ''' </summary>
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If((GlobalDataManager.ControlsConfig And
            (CONTROLSCONFIGURATION.PRESSURE_CONTROL Or CONTROLSCONFIGURATION.ROUGH_BUTTON Or CONTROLSCONFIGURATION.HIGH_VAC_BUTTON)),
        New DeviceLogicCreator(Of RoughPumpToggle)(), Nothing)
    End Function
    Public Sub New()
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.PRESSURE_CONTROL) Then pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PRESSURE_CONTROL)
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.ROUGH_BUTTON) Then vButton = GlobalDataManager.GlobalButtons(CONTROLSDEFINITIONS.ROUGH_BUTTON)
        If (GlobalDataManager.ControlsConfig And CONTROLSCONFIGURATION.HIGH_VAC_BUTTON) Then tButton = GlobalDataManager.GlobalButtons(CONTROLSDEFINITIONS.HIGH_VAC_BUTTON)
    End Sub
    ''' <summary>
    ''' Priority is pressure control, then the rough button, then the high-vacuum button. Once
    ''' pressure control is on, both buttons are ignored. Otherwise either button alone keeps the
    ''' pump running.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If pControl?.IsOn Then
            If pControl.HardwareSetpoint < pControl.CurrentValue Then
                Target.IsOn = True
            Else
                Target.IsOn = False
            End If
        ElseIf vButton?.IsOn Then
            Target.IsOn = True
        ElseIf tButton?.IsOn Then
            Target.IsOn = True
        Else
            Target.IsOn = False
        End If
    End Sub
End Class
''' <summary>
''' Uses the gate valve's constructor and Update unchanged. Only the shared factory is shadowed, so
''' the creator builds TurboToggle instances.
''' </summary>
Public Class TurboToggle
    Inherits GateValveToggle
    Public Shared Shadows Function GenerateCreator() As DLogicCreator
        Return If(GlobalDataManager.ControlsConfig,
        New DeviceLogicCreator(Of TurboToggle)(), Nothing)
    End Function
End Class
Public Class ChillerPumpToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If((GlobalDataManager.ControlsConfig And
        CONTROLSCONFIGURATION.PLATEN_HEATING_CONTROL), New DeviceLogicCreator(Of ChillerPumpToggle)(), Nothing)
    End Function
    Public Sub New()
        pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PLATEN_HEATING_CONTROL)
    End Sub
    ''' <summary>
    ''' Runs only while the platen control is on, the reading is above the hardware setpoint, and
    ''' the reading is at most 60. With setpoint 20, a reading of 45 runs it and a reading of 70
    ''' stops it.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If pControl.IsOn Then
            If pControl.HardwareSetpoint < pControl.CurrentValue And pControl.CurrentValue <= 60 Then
                Target.IsOn = True
            Else
                Target.IsOn = False
            End If
        Else
            Target.IsOn = False
        End If
    End Sub
End Class
Public Class ChamberHeaterToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If((GlobalDataManager.ControlsConfig And
            CONTROLSCONFIGURATION.CHAMBER_HEATING_CONTROL), New DeviceLogicCreator(Of ChamberHeaterToggle)(), Nothing)
    End Function
    Public Sub New()
        pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.CHAMBER_HEATING_CONTROL)
    End Sub
    ''' <summary>
    ''' Heats while the chamber control is on and the reading is below the hardware setpoint.
    ''' Reaching or passing the setpoint turns it off.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)

        If pControl.IsOn And pControl.HardwareSetpoint > pControl.CurrentValue Then
            Target.IsOn = True
        Else
            Target.IsOn = False
        End If
    End Sub
End Class
Public Class PlatenHeaterToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If((GlobalDataManager.ControlsConfig And
            CONTROLSCONFIGURATION.PLATEN_HEATING_CONTROL), New DeviceLogicCreator(Of PlatenHeaterToggle)(), Nothing)
    End Function
    Public Sub New()
        pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PLATEN_HEATING_CONTROL)
    End Sub
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If pControl.IsOn And pControl.HardwareSetpoint > pControl.CurrentValue Then
            Target.IsOn = True
        Else
            Target.IsOn = False
        End If
    End Sub
End Class
Public Class PrechillToggle
    Inherits ATogglableDevice

    Private pControl As SPControl
    Private vButton As ButtonControl
    Public Shared Function GenerateCreator() As DLogicCreator
        Return If(GlobalDataManager.ControlsConfig,
        New DeviceLogicCreator(Of PrechillToggle)(), Nothing)
    End Function
    Public Sub New()
        pControl = GlobalDataManager.GlobalSetpoints(CONTROLSDEFINITIONS.PLATEN_HEATING_CONTROL)
        vButton = GlobalDataManager.GlobalButtons(CONTROLSDEFINITIONS.VAPOR_TRAP)
    End Sub
    ''' <summary>
    ''' With the platen control on, runs while the reading is above the hardware setpoint. Otherwise
    ''' the vapor trap button drives it.
    ''' </summary>
    Public Overrides Sub Update(Optional param As Object = Nothing)
        If pControl.IsOn Then
            If pControl.HardwareSetpoint < pControl.CurrentValue Then
                Target.IsOn = True
            Else
                Target.IsOn = False
            End If
        ElseIf vButton.IsOn Then
            Target.IsOn = True
        Else
            Target.IsOn = False
        End If
    End Sub
End Class
''' <summary>
''' Generic creator returned by the GenerateCreator methods. The New constraint lets Create
''' construct T directly.
''' </summary>
Public Class DeviceLogicCreator(Of T As {New, ATogglableDevice})
    Implements DLogicCreator

    Private _Target As Device

    Public Property Device As Device Implements DLogicCreator.Device
        Get
            Return _Target
        End Get
        Set(value As Device)
            _Target = value
        End Set
    End Property

    ''' <summary>
    ''' Each call builds a separate toggle bound to whatever Device holds at that moment. If Device
    ''' was never set, the new toggle's Target is Nothing.
    ''' </summary>
    Public Function Create() As ATogglableDevice Implements DLogicCreator.Create
        Dim logic = New T
        logic.Target = Device
        Return logic
    End Function
End Class
