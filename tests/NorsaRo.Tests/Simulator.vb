Imports System.Threading
Imports NorsaRo.PLCDefinitions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The modules keep their state for the whole run, so the processors are registered once, as
''' InitializationProcess registers them, before any button or device exists.
''' </summary>
Public Module Simulator

    ''' <summary>
    ''' &amp;H1FDF sets bits 0 to 12 except &amp;H20, so CHAMBER_LIGHT_BUTTON is the one control
    ''' left out.
    ''' </summary>
    Public Const ControlsConfig As UInteger = &H1FDFUI
    ''' <summary>
    ''' &amp;H3FE7 sets bits 0 to 13 except &amp;H8 and &amp;H10, leaving out ROUGH_VALVE and
    ''' T_CUBE; COMPRESSOR (&amp;H80) has five configured bits below it.
    ''' </summary>
    Public Const DeviceConfig As UInteger = &H3FE7UI

    ''' <summary>
    ''' Dictionary.Add in RegisterProcess throws on a repeated key, so a second registration would
    ''' fail; this flag makes every later Start a no-op.
    ''' </summary>
    Private started As Boolean = False

    Public Sub Start()
        If started Then Return
        started = True
        ' Both configuration words are set before any processor is built.
        GlobalDataManager.ControlsConfig = ControlsConfig
        GlobalDataManager.DeviceConfig = DeviceConfig
        NorsaRo.PredictiveModels.PredictivePressureLookupTables.InitializeTables()
        ' One empty slot per configured bit: both words set twelve, and no gauge is configured.
        Register(PLCREQUESTTYPE.GET_CONFIG, New RP_GetConfig(DeviceConfig, New String(11) {}, 0UI, ControlsConfig, New String(11) {}))
        ' The status arrays also get twelve slots each; GaugeValues is empty because no gauge bit
        ' is configured.
        Register(PLCREQUESTTYPE.GET_STATUS, New RP_SystemStatus() With {.DevicePropertyValues = New String(11) {},
                 .GaugeValues = {}, .ControlsValues = New String(11) {}})
        Register(PLCREQUESTTYPE.ON_OFF, New RP_OnOff)
        Register(PLCREQUESTTYPE.CONTROL_CONFIG, New RP_ControlConfig)
        Register(PLCREQUESTTYPE.GET_SERVICE_INFO, New RP_GetService)
        Register(PLCREQUESTTYPE.HARDWARE_FACTORY_RESET, New RP_FactoryReset)
        Register(PLCREQUESTTYPE.BUZZER, New RP_Buzzer)
        Register(PLCREQUESTTYPE.LOCKOUT, New RP_Lockout)
        Register(PLCREQUESTTYPE.RESOLVE_SERVICE, New RP_ResetService)
        Register(PLCREQUESTTYPE.GET_ALARM_CONFIG, New RP_AlarmsResponse)
        ' Fails the run if the tables are not loaded within ten seconds, so no test reads a
        ' half-filled curve.
        Assert.True(SpinWait.SpinUntil(Function() NorsaRo.PredictiveModels.PredictivePressureLookupTables.IsInitialized, 10000))
    End Sub

    ''' <summary>
    ''' Each processor instance goes into both registries: Request reaches it through
    ''' GlobalDataManager, network and debug requests through DemoServerManager, so both paths share
    ''' its state.
    ''' </summary>
    Private Sub Register(type As PLCREQUESTTYPE, processor As IResponseProcessor)
        GlobalDataManager.AddProccessor(type, processor)
        DemoServerManager.RegisterProcess(type, processor)
    End Sub

    ''' <summary>
    ''' Calls the processor directly, skipping the server's queue and line parsing; an omitted
    ''' payload is an empty string.
    ''' </summary>
    Public Function Request(type As PLCREQUESTTYPE, Optional payload As String = "") As String
        Return GlobalDataManager.GlobalProcessors(type).ProcessDataString(payload)
    End Function

    Public Function AddButton(id As CONTROLSDEFINITIONS, name As String) As ButtonControl
        Dim button As New ButtonControl(id, name, Nothing)
        GlobalDataManager.AddButton(id, button)
        Return button
    End Function

End Module
