' Models a control button whose on/off state is mirrored into a shared status response. Turning on
' is gated by an optional enabling condition. Each accepted change updates the shared controls
' bitmask, the button's color slot and, when present, an exclusive-group condition. The
' constructor works out the button's slot from the configured controls mask. It then subscribes to
' on and off commands from the on/off request processor, which set IsOn and so reach
' TryToggleState through the base setter.
Imports System.ComponentModel

Public Class ButtonControl
    Inherits AControlComponent

    Public ReadOnly Property ControlId As PLCDefinitions.CONTROLSDEFINITIONS
        Get
            Return UniqueId
        End Get
    End Property

    Public ReadOnly Property FriendlyName As String
        Get
            Return _FriendlyName
        End Get
    End Property
    Private _colorStatus As SystemStates.COLORSTATES = SystemStates.COLORSTATES.NONE
    Public Property ColorStatus As SystemStates.COLORSTATES
        Get
            Return _colorStatus
        End Get
        Private Set(value As SystemStates.COLORSTATES)

            ' Only a real change writes the status slot and raises the notification, so repeated
            ' sets with the same color are silent.
            If _colorStatus <> value Then
                _colorStatus = value
                PackageSystemStatusArgs()
                PropChanged("ColorStatus")

            End If
        End Set
    End Property

    ''' <summary>
    ''' Set in constructor, static response
    ''' </summary>
    '''
    Dim enabledConditional As ACondition
    ''' <summary>
    ''' Stays Nothing when no enabling condition was given, and then the null-conditional Acquire
    ''' and Release calls below do nothing.
    ''' </summary>
    Dim deviceKeyConditional As ExclusiveGroupCondition

    Protected Overridable Sub SetupEnabledCondition()
        If enabledConditional IsNot Nothing Then
            deviceKeyConditional = enabledConditional.GetCondition(Of ExclusiveGroupCondition)()
        End If

    End Sub

    Private Sub PackageSystemStatusArgs()
        ' The color enum is widened to an unsigned integer and stored as decimal text in this
        ' button's slot of the controls values.
        Dim output As UInt32 = ColorStatus
        SystemStatusResponse.ControlsValues(SystemStatusIndex) = output.ToString()
    End Sub

    Protected Overrides Function TryToggleState(ByVal val As Boolean) As Boolean
        If val Then
            If CanTurnOn Then
                ' Turning POWER_ON on also sets the global system-on flag, and the off branch
                ' clears it again.
                If ControlId = PLCDefinitions.CONTROLSDEFINITIONS.POWER_ON Then
                    GlobalDataManager.SystemOn = True
                End If
                ColorStatus = SystemStates.COLORSTATES.SOLID_GREEN
                ' ControlId is used as a bit flag, so Or here and And Not below touch only this
                ' button's bit in the shared mask.
                SystemStatusResponse.Controls = SystemStatusResponse.Controls Or ControlId
                deviceKeyConditional?.Acquire()
                Return True
            Else
                Return False
            End If
        Else
            If ControlId = PLCDefinitions.CONTROLSDEFINITIONS.POWER_ON Then
                GlobalDataManager.SystemOn = False
            End If
            ColorStatus = SystemStates.COLORSTATES.NONE
            SystemStatusResponse.Controls = SystemStatusResponse.Controls And Not ControlId
            deviceKeyConditional?.Release()
            Return True
        End If
    End Function


    Private ReadOnly Property CanTurnOn As Boolean
        Get
            If (enabledConditional IsNot Nothing) Then
                ' With a condition, only the MET status allows turning on. Without one, turning on
                ' is always allowed.
                Return enabledConditional.ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Adaptor that prepares information for GET_STATUS form
    ''' </summary>
    '''
    Public Shared SystemStatusResponse As RP_SystemStatus

    Private ReadOnly Property SystemStatusIndex As UInt32
        Get
            Return _SystemStatusIndex
        End Get
    End Property

    Private _SystemStatusIndex As UInt32

    Dim _FriendlyName As String
    Public Sub New(ByVal uniqueId As PLCDefinitions.CONTROLSDEFINITIONS, ByVal fName As String, ByVal enabledCondition As ACondition)
        MyBase.New(New HardwareComponentIdentifier(PLCDefinitions.PLCHARDWARETYPE.CONTROLS, uniqueId))

        Dim bValIndex As Integer = 0
        Dim bFlagIndex As Integer = 1
        ' Counts the enabled controls whose bit is lower than this one. For a config mask of
        ' binary 1011 and uniqueId 8, bits 1 and 2 are counted, giving index 2. The loop ends only
        ' when the shifted flag equals uniqueId, so the id must be a single bit.
        While bFlagIndex <> CType(uniqueId, Int32)
            If (GlobalDataManager.ControlsConfig And bFlagIndex) Then
                bValIndex += 1
            End If
            bFlagIndex = bFlagIndex << 1
        End While
        _SystemStatusIndex = bValIndex

        _FriendlyName = fName
        enabledConditional = enabledCondition
        SetupEnabledCondition()
        ' The shared status response is fetched by the first button built and reused by every
        ' later one.
        If SystemStatusResponse Is Nothing Then
            SystemStatusResponse = CType(GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.GET_STATUS), RP_SystemStatus)
        End If
        With CType(GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.ON_OFF), RP_OnOff)
            AddHandler .OnEvent, AddressOf OnCommand
            AddHandler .OffEvent, AddressOf OffCommand
        End With
    End Sub

    Private Sub OnCommand(ByVal cId As PLCDefinitions.CONTROLSDEFINITIONS)
        If cId = ComponentIdentifer.UniqueID Then
            IsOn = True
        End If
    End Sub

    Private Sub OffCommand(ByVal cId As PLCDefinitions.CONTROLSDEFINITIONS)
        ' An off command for POWER_ON turns off every button, not just the power button.
        If cId = ComponentIdentifer.UniqueID Or
                cId = PLCDefinitions.CONTROLSDEFINITIONS.POWER_ON Then
            IsOn = False
        End If
    End Sub
End Class
