''' <summary>
''' The PLC's numbering: the tag that heads each group of a reply, and one bit per control, device
''' and gauge, in recipe order. The replies and the slot lookups walk single bits, so every member
''' of a bit enum is one bit.
''' </summary>
Public Module PLCDefinitions

    Public Enum PLCHARDWARETYPE As UInteger
        DEVICES = 3
        GAUGES = 4
        CONTROLS = 5
    End Enum

    Public Enum CONTROLSDEFINITIONS As UInteger
        POWER_ON = &H1
        ROUGH_BUTTON = &H2
        HIGH_VAC_BUTTON = &H4
        VENT_BUTTON = &H8
        PLATEN_COOL_BUTTON = &H10
        CHAMBER_LIGHT_BUTTON = &H20
        VAPOR_TRAP = &H40
        PURGE_BUTTON = &H80
        AUX_1 = &H100
        AUX_2 = &H200
        PRESSURE_CONTROL = &H400
        PLATEN_HEATING_CONTROL = &H800
        CHAMBER_HEATING_CONTROL = &H1000
    End Enum

    ''' <summary>
    ''' Masks over CONTROLSDEFINITIONS, so each name carries the same bit.
    ''' </summary>
    Public Enum CONTROLSCONFIGURATION As UInteger
        ROUGH_BUTTON = CONTROLSDEFINITIONS.ROUGH_BUTTON
        HIGH_VAC_BUTTON = CONTROLSDEFINITIONS.HIGH_VAC_BUTTON
        VENT_BUTTON = CONTROLSDEFINITIONS.VENT_BUTTON
        PURGE_BUTTON = CONTROLSDEFINITIONS.PURGE_BUTTON
        PRESSURE_CONTROL = CONTROLSDEFINITIONS.PRESSURE_CONTROL
        PLATEN_HEATING_CONTROL = CONTROLSDEFINITIONS.PLATEN_HEATING_CONTROL
        CHAMBER_HEATING_CONTROL = CONTROLSDEFINITIONS.CHAMBER_HEATING_CONTROL
    End Enum

    Public Enum DEVICEDEFINITIONS As UInteger
        ROUGH_PUMP = &H1
        VENT_VALVE = &H2
        GATE_VALVE = &H4
        ROUGH_VALVE = &H8
        T_CUBE = &H10
        TURBO_WATER_CHILLER = &H20
        CRYO_PLATEN_PUMP = &H40
        COMPRESSOR = &H80
        TURBO = &H100
        PURGE_VALVE = &H200
        CHAMBER_HEATER = &H400
        PLATEN_HEATER = &H800
        VAPOR_TRAP = &H1000
        DOOR_LATCH = &H2000
    End Enum

    Public Enum GAUGEDEFINITIONS As UInteger
        CABIN_TEMP = &H1
        LED_TEMP = &H2
        CHAMBER_TEMP = &H4
        PLATEN_TEMP = &H8
        MONITOR_TEMP = &H10
        SAMPLE_TEMP = &H20
        ION_GAUGE = &H40
        CONVECTRON_GAUGE = &H80
        TURBO_ROUGH_LINE = &H100
        PRESSURE_TANK = &H200
        AUX_TC2 = &H400
        AUX_TC3 = &H800
        AUX_TC4 = &H1000
    End Enum

    ''' <summary>
    ''' The request types that the client sends, each served by one IResponseProcessor.
    ''' </summary>
    Public Enum PLCREQUESTTYPE As UInteger
        GET_CONFIG = 1
        GET_STATUS = 2
        ON_OFF = 3
        CONTROL_CONFIG = 4
        GET_SERVICE_INFO = 5
        HARDWARE_FACTORY_RESET = 6
        BUZZER = 7
        LOCKOUT = 8
        RESOLVE_SERVICE = 9
        GET_ALARM_CONFIG = 10
    End Enum

End Module
