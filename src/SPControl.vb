' Simulates one setpoint controller and keeps its slot in the shared status reply current. The
' constructor finds this control's slot among the configured controls, publishes its mode list to
' the config processor, and subscribes to the shared on/off and control-config events. Each change
' to a value the status reply carries (color, current value, hardware setpoint, hardware soak,
' altitude flag) repackages that slot through PackageSystemStatusArgs. Turning on sets this
' control's bit in the shared Controls mask and acquires any exclusive group; turning off clears
' the bit and releases the group.
Imports System.Windows.Data

Public Class SPControl
    Inherits AControlComponent

#Region "Properties"

#Region "Variables"
    Private _colorStatus As SystemStates.COLORSTATES = SystemStates.COLORSTATES.NONE
    Private _cValue As Single = 30
    Private _setpoint As Single = 30
    Private _hSp As Single = 10
    Private _ramp As Single = 0
    Private _soak As TimeSpan = TimeSpan.Zero
    Private _hSoak As TimeSpan = TimeSpan.Zero
    Private _mIndex As UInteger = 0
    Private _altSpecial As Boolean = False

    ''' <summary>
    ''' Shared by all instances: the first control constructed fetches it from the global processors
    ''' and later ones reuse it.
    ''' </summary>
    Public Shared SystemStatusResponse As RP_SystemStatus

    ''' <summary>
    ''' Condition that must be met before the control can turn on. Nothing means the control may
    ''' always turn on.
    ''' </summary>
    Private enabledConditional As ACondition
    ''' <summary>
    ''' Exclusive group found inside the enabled condition, acquired on turn-on and released on
    ''' turn-off. Nothing when there is none.
    ''' </summary>
    Private deviceKeyConditional As ExclusiveGroupCondition

    Private _FriendlyName As String
    Private _NativeUnits As String
    Private _SigFigConverter As IValueConverter
    ''' <summary>
    ''' This control's position among the configured controls, used as the index into the status and
    ''' config argument arrays.
    ''' </summary>
    Private _SystemStatusIndex As UInteger
#End Region

#Region "Public Interfaces"
    ''' <summary>
    ''' The unique id is also this control's bit in the shared Controls mask.
    ''' </summary>
    Public ReadOnly Property ControllerId As PLCDefinitions.CONTROLSDEFINITIONS
        Get
            Return UniqueId
        End Get
    End Property

    Public Property CurrentValue As Single
        Get
            Return _cValue
        End Get
        Set(ByVal value As Single)
            If _cValue <> value Then
                _cValue = value
                PackageSystemStatusArgs()
                PropChanged("CurrentValue")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setpoint, Ramp and Soak are not carried in the status reply, so their setters only raise
    ''' change notifications.
    ''' </summary>
    Public Property Setpoint As Single
        Get
            Return _setpoint
        End Get
        Set(ByVal value As Single)
            If value <> _setpoint Then
                _setpoint = value

                PropChanged("Setpoint")
            End If
        End Set
    End Property
    Public Property Ramp As Single
        Get
            Return _ramp
        End Get
        Set(ByVal value As Single)
            If _ramp <> value Then
                _ramp = value

                PropChanged("Ramp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The mode is stored as an index into Modes, and a name not found in Modes is ignored.
    ''' Example: with Modes {"A","B","C"}, setting "C" counts past two names and sets ModeIndex to
    ''' 2.
    ''' </summary>
    Public Property CurrentMode As String
        Get
            Return Modes(ModeIndex)
        End Get
        Set(ByVal value As String)
            If Modes.Contains(value) Then
                Dim mInd As UInteger = 0
                For Each mode In Modes
                    If mode = value Then
                        Exit For
                    Else
                        mInd += 1
                    End If
                Next
                ModeIndex = mInd
            End If
        End Set
    End Property

    Public Property Modes As String()

    Public Property ModeIndex As UInteger
        Get
            Return _mIndex
        End Get
        Set(ByVal value As UInteger)
            If _mIndex <> value Then
                _mIndex = value

                PropChanged("ModeIndex")
                ' CurrentMode is derived from the index, so it is notified as well.
                PropChanged("CurrentMode")
            End If
        End Set
    End Property

    Public Property IsAltitudeSpecial As Boolean
        Get
            Return _altSpecial
        End Get
        Set(ByVal value As Boolean)
            If _altSpecial <> value Then

                _altSpecial = value
                PackageSystemStatusArgs()
                PropChanged("IsAltitudeSpecial")

            End If
        End Set
    End Property

    ''' <summary>
    ''' HardwareSetpoint and HardwareSoak are the values reported in the status reply, kept apart
    ''' from the requested Setpoint and Soak.
    ''' </summary>
    Public Property HardwareSetpoint As Single
        Get
            Return _hSp
        End Get
        Set(ByVal value As Single)
            If _hSp <> value Then
                _hSp = value
                PackageSystemStatusArgs()

                PropChanged("HardwareSetpoint")
            End If
        End Set
    End Property
    Public Property HardwareSoak As TimeSpan
        Get
            Return _hSoak
        End Get
        Set(ByVal value As TimeSpan)
            If Not (_hSoak = value) Then
                _hSoak = value
                PackageSystemStatusArgs()

                PropChanged("HardwareSoak")
            End If
        End Set
    End Property
    Public Property Soak As TimeSpan
        Get
            Return _soak
        End Get
        Set(ByVal value As TimeSpan)
            If Not (_soak = value) Then
                _soak = value

                PropChanged("Soak")
            End If
        End Set
    End Property
    Public ReadOnly Property FriendlyName As String
        Get
            Return _FriendlyName
        End Get
    End Property
    Public ReadOnly Property NativeUnits As String
        Get
            Return _NativeUnits
        End Get
    End Property
    Public ReadOnly Property SigFigConverter As IValueConverter
        Get
            Return _SigFigConverter
        End Get
    End Property

    ''' <summary>
    ''' Changed only by TryToggleState: SOLID_GREEN when on, NONE when off.
    ''' </summary>
    Public Property ColorStatus As SystemStates.COLORSTATES
        Get
            Return _colorStatus
        End Get
        Private Set(value As SystemStates.COLORSTATES)
            If (_colorStatus <> value) Then
                _colorStatus = value
                PackageSystemStatusArgs()
                PropChanged("ColorStatus")
            End If
        End Set
    End Property

#End Region

#Region "Private Properties"
    Private ReadOnly Property CanTurnOn As Boolean
        Get
            Return If(enabledConditional IsNot Nothing, enabledConditional.ConditionReached = ConditionsDefinitions.CONDITIONSTATUS.MET, True)
        End Get
    End Property

    Private ReadOnly Property SystemStatusIndex As UInteger
        Get
            Return _SystemStatusIndex
        End Get
    End Property
#End Region

#End Region

#Region "Constructors"
    Public Sub New(ByVal uniqueId As PLCDefinitions.CONTROLSDEFINITIONS, ByVal fName As String, ByVal nUnit As String, ByVal spModes As String(), ByVal eCondition As ACondition)
        MyBase.New(New HardwareComponentIdentifier(PLCDefinitions.PLCHARDWARETYPE.CONTROLS, uniqueId))

        ' Counts the configured control bits below this id to find its slot. Example: with
        ' ControlsConfig 11 (bits 1, 2 and 8) and uniqueId 8, bits 1 and 2 are set and bit 4 is
        ' not, so the slot is 2. The loop stops only when i reaches uniqueId, so uniqueId must be
        ' a power of two.
        Dim syInd As Integer = 0
        Dim i As Integer = 1
        While i <> CInt(uniqueId)
            If (GlobalDataManager.ControlsConfig And i) <> 0 Then
                syInd += 1
            End If
            i <<= 1
        End While

        _SystemStatusIndex = CType(syInd, UInteger)

        _FriendlyName = fName
        _NativeUnits = nUnit

        Modes = spModes

        enabledConditional = eCondition
        SetupEnabledCondition()

        ' Publishes the mode names as a comma-joined list in this control's config slot, so a mode
        ' name containing a comma would split into two.
        DirectCast(GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.GET_CONFIG), RP_GetConfig).ControllerArgs(SystemStatusIndex) = String.Join(",", Modes)


        If (SystemStatusResponse Is Nothing) Then
            SystemStatusResponse = GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.GET_STATUS)
        End If

        Dim onOff As RP_OnOff = GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.ON_OFF)
        ' Every control subscribes to the same shared events, and each handler filters by id.
        AddHandler onOff.OnEvent, AddressOf OnCommand
        AddHandler onOff.OffEvent, AddressOf OffCommand

        Dim configProc As RP_ControlConfig = GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.CONTROL_CONFIG)
        AddHandler configProc.OnQueryControl, AddressOf OnQuery
        AddHandler configProc.OnSetControl, AddressOf OnSet

        ' Fills this control's status slot right away, so the reply holds an entry before any
        ' value changes.
        PackageSystemStatusArgs()

    End Sub

#End Region

#Region "Methods"

    '==============Conditions Setup====================
#Region "Conditions Setup"
    Protected Overridable Sub SetupEnabledCondition()

        If (enabledConditional IsNot Nothing) Then
            deviceKeyConditional = enabledConditional.GetCondition(Of ExclusiveGroupCondition)()
        End If

    End Sub
#End Region

#Region "Toggle Methods"

    ''' <summary>
    ''' Turning on returns False, and changes nothing, when the enabled condition is not met.
    ''' Turning off always succeeds.
    ''' </summary>
    Protected Overrides Function TryToggleState(ByVal val As Boolean) As Boolean
        If val Then
            If CanTurnOn Then

                deviceKeyConditional?.Acquire()
                ColorStatus = SystemStates.COLORSTATES.SOLID_GREEN

                ' Sets only this control's bit. The turn-off branch clears only that bit and
                ' leaves the other controls' bits as they are.
                SystemStatusResponse.Controls = SystemStatusResponse.Controls Or ControllerId

                Return True
            Else
                Return False
            End If
        Else
            ColorStatus = SystemStates.COLORSTATES.NONE
            SystemStatusResponse.Controls = SystemStatusResponse.Controls And Not ControllerId

            deviceKeyConditional?.Release()

            Return True

        End If
    End Function

#End Region

#Region "Response Construction Methods"

    ''' <summary>
    ''' Writes 'color,current,hardwareSetpoint,soakSeconds' into this control's status slot. In
    ''' altitude mode the current value and setpoint go through the expression's Inverse, the same
    ''' form OnQuery reports. The soak is rounded to whole seconds, so 89.6 s is sent as 90.
    ''' </summary>
    Private Sub PackageSystemStatusArgs()
        Dim col As UInteger = ColorStatus
        Dim soak As UInteger = CType(HardwareSoak.TotalSeconds, UInteger)
        Dim CurVal As Single = CurrentValue
        Dim SpVal As Single = HardwareSetpoint

        If IsAltitudeSpecial Then
            Dim expr As UnitConversionExpression = UnitConverter.GetExpression(NativeUnits, "alt.(ft)")
            CurVal = expr.Inverse(CurVal)
            SpVal = expr.Inverse(SpVal)
        End If

        ' Numbers use the invariant culture, so a decimal comma never adds a field to the
        ' comma-joined list.
        SystemStatusResponse.ControlsValues(SystemStatusIndex) = String.Join(",", {col.ToString, CurVal.ToString(Globalization.CultureInfo.InvariantCulture), SpVal.ToString(Globalization.CultureInfo.InvariantCulture), soak.ToString})
    End Sub

#End Region

#End Region

#Region "Events"
    Private Sub OnCommand(ByVal cId As PLCDefinitions.CONTROLSDEFINITIONS)

        If cId = ComponentIdentifer.UniqueID Then
            IsOn = True
        End If

    End Sub

    Private Sub OffCommand(ByVal cId As PLCDefinitions.CONTROLSDEFINITIONS)
        ' An off command carrying the POWER_ON id turns every control off, not just the one with
        ' the matching id.
        If cId = ComponentIdentifer.UniqueID Or cId = PLCDefinitions.CONTROLSDEFINITIONS.POWER_ON Then
            IsOn = False
        End If
    End Sub

    ''' <summary>
    ''' Any other id leaves controlResponse untouched, so only the matching control answers.
    ''' </summary>
    Private Sub OnQuery(ByVal controlId As PLCDefinitions.CONTROLSDEFINITIONS, ByRef controlResponse As String)
        If controlId = ControllerId Then

            Dim spVal As Single = Setpoint

            If IsAltitudeSpecial Then
                spVal = UnitConverter.GetExpression(NativeUnits, "alt.(ft)").Inverse(spVal)
            End If

            ' The field order here matches the order OnSet parses. The soak is given in
            ' seconds and may be fractional. Numbers use the invariant culture, so a decimal comma
            ' never adds a field.
            controlResponse = String.Join(",", {spVal.ToString(Globalization.CultureInfo.InvariantCulture), ModeIndex.ToString, Ramp.ToString(Globalization.CultureInfo.InvariantCulture), Soak.TotalSeconds.ToString(Globalization.CultureInfo.InvariantCulture), If(IsAltitudeSpecial, "1", "0")})
        End If

    End Sub

    ''' <summary>
    ''' Reads the fields by position: setpoint, mode index, ramp, soak seconds, altitude flag, and
    ''' an optional hardware setpoint. A field that cannot be parsed keeps its current value. With
    ''' fewer than five fields, reading the altitude flag throws before anything changes, and the
    ''' Catch discards the error.
    ''' </summary>
    Private Sub OnSet(ByVal controlId As PLCDefinitions.CONTROLSDEFINITIONS, ByRef controlResponse As String)
        If controlId = ControllerId Then
            Try
                Dim csArgs() As String = controlResponse.Split(",")
                'Update Altitude Status
                Dim nAlt As Boolean = IsAltitudeSpecial
                Dim tmpIndex As UInteger = nAlt
                ' Any nonzero value turns altitude mode on. An unreadable field keeps the current
                ' flag.
                If Not UInteger.TryParse(csArgs(4), tmpIndex) Then tmpIndex = nAlt
                nAlt = tmpIndex <> 0
                'This condition will manage the need to change the displayed native value when changing the altitude special state
                If (nAlt <> IsAltitudeSpecial) Then
                    If (nAlt) Then
                        ' The stored current value is re-expressed in the form that matches the
                        ' new flag, so it keeps its meaning across the switch.
                        CurrentValue = UnitConverter.GetExpression(NativeUnits, "alt.(ft)").Convert(CurrentValue)
                    Else
                        CurrentValue = UnitConverter.GetExpression(NativeUnits, "alt.(ft)").Inverse(CurrentValue)
                    End If
                End If
                IsAltitudeSpecial = nAlt
                'Convert from presentation value to native value
                Dim nSetpoint As Single = Setpoint
                If Not Single.TryParse(csArgs(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, nSetpoint) Then
                    ' TryParse writes 0 on failure, so an unreadable field keeps the setpoint.
                    nSetpoint = Setpoint
                ElseIf IsAltitudeSpecial Then
                    ' In altitude mode the incoming setpoint arrives in the Inverse form that
                    ' OnQuery sends, so Convert brings it back to the stored form.
                    nSetpoint = UnitConverter.GetExpression(NativeUnits, "alt.(ft)").Convert(nSetpoint)
                End If

                Setpoint = nSetpoint

                tmpIndex = ModeIndex
                ' An index past the end of Modes is rejected. Example: with three modes, an index
                ' of 3 keeps the current mode.
                If Not UInteger.TryParse(csArgs(1), tmpIndex) OrElse tmpIndex >= Modes.Length Then tmpIndex = ModeIndex
                ModeIndex = tmpIndex
                Dim tmpVal As Single = Ramp
                If Not Single.TryParse(csArgs(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tmpVal) Then tmpVal = Ramp
                Ramp = tmpVal
                Dim tmp As Single
                ' An unreadable soak leaves Soak unchanged. A fractional number of seconds is
                ' kept.
                If Single.TryParse(csArgs(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tmp) Then
                    Soak = TimeSpan.FromSeconds(tmp)
                End If

                'Under normal circumstances setting the current tracked setpoint
                'will be automatically handled by the conditional model simulation
                'Manually setting the current simulated setpoint will only happen on 
                'factory reset condition
                If csArgs.Length > 5 Then
                    tmpVal = HardwareSetpoint
                    ' The sixth field is used as given, with no altitude conversion.
                    If Not Single.TryParse(csArgs(5), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tmpVal) Then tmpVal = HardwareSetpoint
                    HardwareSetpoint = tmpVal
                Else
                    ' Without a sixth field, the hardware setpoint snaps to the current value.
                    HardwareSetpoint = CurrentValue
                End If

            Catch ex As Exception

            End Try

            ' Rewrites controlResponse from the resulting state, so the reply shows what was
            ' actually applied, even after a caught error.
            OnQuery(controlId, controlResponse)
        End If

    End Sub



#End Region
End Class
