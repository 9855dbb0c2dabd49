' Sets up a simulated PLC server and launches the client program against it. InitializationProcess
' stores hardcoded device and control bitmasks in GlobalDataManager and registers request
' processors with both GlobalDataManager and DemoServerManager. It then builds device and control
' recipes filtered by those masks, generates the model logic, starts the TCP server on loopback
' and spawns the client with the server address and port as arguments. StartLoop then drives a 10
' ms dispatcher timer. Each tick records frame timing, asks the server to update and advances the
' model logic. When either the client or this application exits, the server connection is ended.
Imports NorsaRo.PLCDefinitions
Imports System.Windows
Imports System.Windows.Data

Module StartupConfiguration

	''' <summary>
	''' Each set bit enables one control or device definition. The recipe builders skip any
	''' definition whose bit is clear in these masks.
	''' </summary>
	Private HardcodedStartupControlConfig As UInteger = &H1FDFUI 'CONTROLS configuration bitflag
	Private HardcodedStartupDeviceConfig As UInteger = &H3FE7UI 'DEVICES bitflag

	''' <summary>
	''' A device is only created when its definition overlaps DeviceConfig. The logic creator is
	''' bound to the new device before it is queued in CoreModelLogicManager, so every queued
	''' creator already has its device when GenerateDeviceLogic runs. Names and defaults are
	''' parallel arrays: default i belongs to name i.
	''' </summary>
	Private Sub BuildDeviceRecipe(bitId As DEVICEDEFINITIONS, friendlyName As String, devicePropertyNames As String(), devicePropertyDefaults As String(), Optional deviceLogic As DLogicCreator = Nothing)
		' Bitwise And of the definition value and the mask. A nonzero result converts to True.
		If bitId And GlobalDataManager.DeviceConfig Then
			Dim rpDevice As New Device(bitId, friendlyName, devicePropertyNames, devicePropertyDefaults)
			GlobalDataManager.AddDevice(bitId, rpDevice)
			If deviceLogic IsNot Nothing Then
				deviceLogic.Device = rpDevice
				CoreModelLogicManager.DeviceLogicCreators.Add(deviceLogic)
			End If
		End If
	End Sub

	''' <summary>
	''' Valves follow exactly the device path, including the DeviceConfig filter.
	''' </summary>
	Private Sub BuildValveRecipe(bitId As DEVICEDEFINITIONS, friendlyName As String, devicePropertynames As String(), devicePropertyDefauts As String(), Optional deviceLogic As DLogicCreator = Nothing)
		Call BuildDeviceRecipe(bitId, friendlyName, devicePropertynames, devicePropertyDefauts, deviceLogic)
	End Sub

	Private Sub BuildReadoutRecipe(bitId As GAUGEDEFINITIONS, friendlyName As String, nativeUnits As String, sigFigsConverter As IValueConverter)
	End Sub

	Private Sub BuildAuxReadoutRecipe(bitId As GAUGEDEFINITIONS, friendlyName As String, nativeUnits As String, sigFigsConverter As IValueConverter)
	End Sub

	''' <summary>
	''' The button is created only when its bit is set in ControlsConfig. Without an
	''' enabledCondition, Nothing is passed on to ButtonControl.
	''' </summary>
	Private Sub BuildButtonRecipe(bitId As CONTROLSDEFINITIONS, friendlyName As String, Optional enabledCondition As ACondition = Nothing)
		If bitId And GlobalDataManager.ControlsConfig Then
			Dim rpControl As New ButtonControl(bitId, friendlyName, enabledCondition)
			GlobalDataManager.AddButton(bitId, rpControl)
		End If
	End Sub

	''' <summary>
	''' Filtered by ControlsConfig like buttons. The modes array is handed to SPControl unchanged.
	''' </summary>
	Private Sub BuildSetpointControllerRecipe(bitId As CONTROLSDEFINITIONS, friendlyName As String, nativeUnit As String, sigFigsConverter As IValueConverter, modes As String(), Optional enabledCondition As ACondition = Nothing)
		If bitId And GlobalDataManager.ControlsConfig Then
			Dim rpControl As New SPControl(bitId, friendlyName, nativeUnit, modes, enabledCondition)
			GlobalDataManager.AddSetpoint(bitId, rpControl)
		End If
	End Sub

	''' <summary>
	''' Must run after ControlsConfig and DeviceConfig are assigned, since every builder filters by
	''' them. InitializationProcess calls it before generating the model logic that consumes the
	''' registered devices and creators.
	''' </summary>
	Public Sub PrepareConfigurationRecipes()

		'This code is much closer to laying out server implementation logic than it is for setting up the GUI
		'make sure this is not protected to let the Server library add more items

		Dim ionGaugePowerCondition As New ExclusiveGroupConditionFactory
		' Both keys come from one factory, so they belong to the same exclusive group. Key 1
		' guards the rough, high vac, vent and purge buttons and the pressure setpoint. Key 2
		' backs the platen heating setpoint and the prechill conditions.
		Dim ignoreMutexKey As ExclusiveGroupCondition.ExclusiveKey = ionGaugePowerCondition.GetKey(1UI)
		Dim pressureMutexKey As ExclusiveGroupCondition.ExclusiveKey = ionGaugePowerCondition.GetKey(2UI)
		Dim pressureNoPriorityCondition As New NoPriorityKeyCondition(pressureMutexKey)
		Dim pressureMutexCond As New ExclusiveGroupCondition(pressureMutexKey)
		Dim prechillEncapsulator As New OrCondition()
		Dim ionPressureCondition As New AndCondition()
		Dim prechillCondition As New AndCondition()

		' The same no-priority condition instance goes into both And groups, and the prechill
		' button enables when either group holds.
		ionPressureCondition.AddCondition(pressureNoPriorityCondition)
		prechillCondition.AddCondition(pressureNoPriorityCondition)
		prechillEncapsulator.AddCondition(ionPressureCondition)
		prechillEncapsulator.AddCondition(prechillCondition)

		' Name and default arrays must match in length and order. The rough pump has 10 of each,
		' e.g. "Pump Temp(~C)" defaults to "22.0".
		BuildDeviceRecipe(DEVICEDEFINITIONS.ROUGH_PUMP, "ROUGH PUMP",
						  New String() {"Pump Speed (Hz)", "Pump Temp(~C)", "Pump Controller (~C)", "Pump Warning Reg", "Pump Fault Reg",
											"Current (Amps)", "Voltage (Vp)", "Tip Seal Life (Hr)", "Bearing Life (Hr)", "Rough Line (Torr)"},
						  New String() {"0", "22.0", "17.0", "0000", "0000", "0.0", "293.1", "19616", "41516", "5.00e2"},
						  RoughPumpToggle.GenerateCreator)
		BuildValveRecipe(DEVICEDEFINITIONS.VENT_VALVE, "VENT VALVE",
						 New String() {"Valve Angle (~)"},
						 New String() {"0"}, VentToggle.GenerateCreator)
		' One entry holds two comma-separated names, and its single default likewise holds two
		' comma-separated values.
		BuildValveRecipe(DEVICEDEFINITIONS.GATE_VALVE, "GATE VALVE",
						 New String() {"Closed Reed Switch,Open Reed Switch"},
						 New String() {"Off, Off"}, GateValveToggle.GenerateCreator)
		BuildValveRecipe(DEVICEDEFINITIONS.ROUGH_VALVE, "ROUGH VALVE",
						 New String() {"Valve Angle (~)"},
						 New String() {"0"}, RoughValveToggle.GenerateCreator())
		' Empty arrays register a device with no properties and no logic creator.
		BuildDeviceRecipe(DEVICEDEFINITIONS.T_CUBE, "CHILLER PUMP", {}, {})
		BuildDeviceRecipe(DEVICEDEFINITIONS.TURBO_WATER_CHILLER, "T. WATER CHILLER", {}, {})
		BuildDeviceRecipe(DEVICEDEFINITIONS.CRYO_PLATEN_PUMP, "CHILLER PUMP",
						  New String() {"*High Level Switch", "*Low Level Switch"},
						  New String() {"1", "1"}, ChillerPumpToggle.GenerateCreator)
		BuildDeviceRecipe(DEVICEDEFINITIONS.COMPRESSOR, "COMPRESSOR", {"Tank Pressure (psi)"}, {"125"})
		BuildDeviceRecipe(DEVICEDEFINITIONS.TURBO, "TURBO",
							New String() {"Foreline Valve", "Foreline Valve Cycles", "Turbo Cooler", "Turbo Rough Pressure (Torr)", "Pump Speed (Hz)", "Motor Temp (~C)",
											"Varying Temp (~C)", "Controller Temp (~C)", "Motor Status", "Current Draw (Amps)", "Pump Op Hours", "Service Date", "Error Code"},
						  New String() {"Closed", "0", "Off", "2.53e3", "0", "0", "0", "0", "0", "0.00", "0", "11/2025", "0"},
						  TurboToggle.GenerateCreator())
		BuildValveRecipe(DEVICEDEFINITIONS.PURGE_VALVE, "PURGE VALVE",
						 New String() {"Valve Angle (~)"},
						 New String() {"0"}, PurgeToggle.GenerateCreator())
		BuildDeviceRecipe(DEVICEDEFINITIONS.CHAMBER_HEATER, "CHAMBER HEATER",
								New String() {"Power (%)", "Over Temp Switch"},
								New String() {"0", "Off"}, ChamberHeaterToggle.GenerateCreator())
		BuildDeviceRecipe(DEVICEDEFINITIONS.PLATEN_HEATER, "PLATEN HEATER",
								New String() {"Power (%)"},
								New String() {"0"}, PlatenHeaterToggle.GenerateCreator)
		BuildDeviceRecipe(DEVICEDEFINITIONS.VAPOR_TRAP, "PRECHILL",
							New String() {"Bath Temp (~C)"},
							New String() {"-72"}, PrechillToggle.GenerateCreator)
		' No logic creator is passed, so this entry gets a device but adds nothing to
		' DeviceLogicCreators.
		BuildValveRecipe(DEVICEDEFINITIONS.DOOR_LATCH, "CHAMBER SYSTEM",
							New String() {"System Current (Amps)", "Cabinet Temp (~C)", "Chamber Pressure (psi)", "Ion Gauge"},
							New String() {"0.5", "15.6", "0.0", "Off"})
		BuildReadoutRecipe(GAUGEDEFINITIONS.CABIN_TEMP, "CABIN TEMP", "°C", New HeatingConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.LED_TEMP, "LED TEMP", "°C", New HeatingConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.CHAMBER_TEMP, "CHAMBER TEMP", "°C", New HeatingConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.PLATEN_TEMP, "PLATEN TEMP", "°C", New HeatingConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.MONITOR_TEMP, "CHILLER BATH TEMP", "°C", New HeatingConverter())
		BuildAuxReadoutRecipe(GAUGEDEFINITIONS.SAMPLE_TEMP, "SAMPLE 1", "°C", New HeatingConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.ION_GAUGE, "ION GAUGE", "Torr", New PressureConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.CONVECTRON_GAUGE, "PRESSURE", "Torr", New PressureConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.TURBO_ROUGH_LINE, "TURBO ROUGH", "Torr", New PressureConverter())
		BuildReadoutRecipe(GAUGEDEFINITIONS.PRESSURE_TANK, "PRESSURE", "psi", New PressureConverter())
		BuildAuxReadoutRecipe(GAUGEDEFINITIONS.AUX_TC2, "SAMPLE 2", "°C", New HeatingConverter())
		BuildAuxReadoutRecipe(GAUGEDEFINITIONS.AUX_TC3, "SAMPLE 3", "°C", New HeatingConverter())
		BuildAuxReadoutRecipe(GAUGEDEFINITIONS.AUX_TC4, "SAMPLE 4", "°C", New HeatingConverter())
		' POWER has no enabling condition, unlike the key-1 buttons below.
		BuildButtonRecipe(CONTROLSDEFINITIONS.POWER_ON, "POWER")
		BuildButtonRecipe(CONTROLSDEFINITIONS.ROUGH_BUTTON, "ROUGH", New ExclusiveGroupCondition(ignoreMutexKey))
		BuildButtonRecipe(CONTROLSDEFINITIONS.HIGH_VAC_BUTTON, "HIGH VAC", New ExclusiveGroupCondition(ignoreMutexKey))
		BuildButtonRecipe(CONTROLSDEFINITIONS.VENT_BUTTON, "VENT", New ExclusiveGroupCondition(ignoreMutexKey))
		BuildButtonRecipe(CONTROLSDEFINITIONS.PLATEN_COOL_BUTTON, "PLATEN COOL")
		BuildButtonRecipe(CONTROLSDEFINITIONS.CHAMBER_LIGHT_BUTTON, "LIGHT")
		' Uses the Or of the two And groups built at the top of this method.
		BuildButtonRecipe(CONTROLSDEFINITIONS.VAPOR_TRAP, "PRECHILL", prechillEncapsulator)
		BuildButtonRecipe(CONTROLSDEFINITIONS.PURGE_BUTTON, "PURGE", New ExclusiveGroupCondition(ignoreMutexKey))
		BuildButtonRecipe(CONTROLSDEFINITIONS.AUX_1, "AUX 1")
		BuildButtonRecipe(CONTROLSDEFINITIONS.AUX_2, "AUX 2")
		BuildSetpointControllerRecipe(CONTROLSDEFINITIONS.PRESSURE_CONTROL, "PRESSURE", "Torr", New PressureConverter, {"vent", "purge"}, New ExclusiveGroupCondition(ignoreMutexKey))
		' A single empty mode is passed, where the pressure controller passes two named modes.
		BuildSetpointControllerRecipe(CONTROLSDEFINITIONS.PLATEN_HEATING_CONTROL, "PLATEN TEMP", "°C", New HeatingConverter, {""}, pressureMutexCond)
		BuildSetpointControllerRecipe(CONTROLSDEFINITIONS.CHAMBER_HEATING_CONTROL, "CHAMBER TEMP", "°C", New HeatingConverter, {""})

	End Sub

	''' <summary>
	''' The same processor instance is registered with both managers for the request type.
	''' </summary>
	Private Sub RegisterResponse(requestType As PLCREQUESTTYPE, rProcessor As IResponseProcessor)
		GlobalDataManager.AddProccessor(requestType, rProcessor)
		DemoServerManager.RegisterProcess(requestType, rProcessor)
	End Sub

	''' <summary>
	''' Counts set bits by shifting a one-bit probe through all 32 positions. The loop stops once
	''' the probe shifts out and becomes zero. Example: &amp;H5 has bits 0 and 2 set, so the count
	''' is 2. New String(1) {} then yields two empty (Nothing) slots, because VB takes the upper
	''' bound, not the length.
	''' </summary>
	Private Function GetDefaultArray(configValue As UInteger) As String()
		Dim flagExchange As UInteger = 1UI
		Dim totalCount As UInteger = 0UI
		While flagExchange
			If flagExchange And configValue Then
				totalCount += 1UI
			End If
			flagExchange = flagExchange << 1
		End While
		Return New String(totalCount - 1) {}
	End Function

	''' <summary>
	''' Cleared by both OnExit and the Exited handler, so whichever runs first owns the cleanup.
	''' </summary>
	Private childProcess As Process = Nothing

	Private Sub OnExit()
		' Copying and clearing the field first makes the Exited handler's Nothing check skip its
		' own teardown.
		Dim tmpProc As Process = childProcess
		childProcess = Nothing
		If tmpProc IsNot Nothing Then
			' CloseMainWindow returns False when the close request can't be sent, for example if
			' there is no main window. In that case the process is killed.
			If Not tmpProc.CloseMainWindow() Then
				tmpProc.Kill()
			End If
			DemoServerManager.EndConnection()
			tmpProc.Dispose()
		End If
	End Sub

	''' <summary>
	''' Ticks run on the dispatcher every 10 ms but only begin after StartLoop.
	''' </summary>
	Private WithEvents MainLoopTimer As New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Normal) With {.Interval = TimeSpan.FromMilliseconds(10)} '100 frame rate for main update loop

	Private Sub CoreManagementLoop() Handles MainLoopTimer.Tick
		' Shifting the old current time into LastFrameTime makes DTFrameTime the gap since the
		' previous tick. Ticks at 0.000 s and 0.012 s give 12 ms.
		GlobalDataManager.LastFrameTime = GlobalDataManager.CurrentFrameTime
		GlobalDataManager.CurrentFrameTime = Now
		GlobalDataManager.DTFrameTime = GlobalDataManager.CurrentFrameTime - GlobalDataManager.LastFrameTime
		' The server update runs before the model logic update on each tick.
		DemoServerManager.RequestUpdate()
		CoreModelLogicManager.Update()
	End Sub

	Public Sub InitializationProcess(config As Object)

		' Must precede the GetDefaultArray calls and PrepareConfigurationRecipes, which all read
		' these masks.
		GlobalDataManager.ControlsConfig = HardcodedStartupControlConfig
		GlobalDataManager.DeviceConfig = HardcodedStartupDeviceConfig
		Call PredictiveModels.PredictivePressureLookupTables.InitializeTables()
		Dim defaultTcpConfig As New DemoServerManager.TCPConfig() With {.IPAddress = Net.IPAddress.Loopback,
																		.Port = 0}
		' The config response gets one default slot per enabled device bit and per enabled control
		' bit.
		RegisterResponse(PLCREQUESTTYPE.GET_CONFIG, New RP_GetConfig(GlobalDataManager.DeviceConfig, GetDefaultArray(GlobalDataManager.DeviceConfig),
																	 GlobalDataManager.ReadoutConfig, GlobalDataManager.ControlsConfig, GetDefaultArray(GlobalDataManager.ControlsConfig)))
		' Status starts with every counter at zero and with value arrays sized by the bit counts
		' of each mask.
		RegisterResponse(PLCREQUESTTYPE.GET_STATUS, New RP_SystemStatus() With {.Warnings = 0US, .Failures = 0US, .Controls = 0US,
											.Gauges = 0US, .Devices = 0US, .DevicePropertyValues = GetDefaultArray(GlobalDataManager.DeviceConfig),
											.GaugeValues = GetDefaultArray(GlobalDataManager.ReadoutConfig), .ControlsValues = GetDefaultArray(GlobalDataManager.ControlsConfig)})
		RegisterResponse(PLCREQUESTTYPE.ON_OFF, New RP_OnOff)
		RegisterResponse(PLCREQUESTTYPE.CONTROL_CONFIG, New RP_ControlConfig)
		RegisterResponse(PLCREQUESTTYPE.GET_SERVICE_INFO, New RP_GetService)
		RegisterResponse(PLCREQUESTTYPE.HARDWARE_FACTORY_RESET, New RP_FactoryReset)
		RegisterResponse(PLCREQUESTTYPE.BUZZER, New RP_Buzzer)
		RegisterResponse(PLCREQUESTTYPE.LOCKOUT, New RP_Lockout)
		RegisterResponse(PLCREQUESTTYPE.RESOLVE_SERVICE, New RP_ResetService)
		RegisterResponse(PLCREQUESTTYPE.GET_ALARM_CONFIG, New RP_AlarmsResponse)
		' Recipes come first so the logic generators find the registered devices and the queued
		' creators.
		PrepareConfigurationRecipes()
		CoreModelLogicManager.GenerateStandardReadoutModels()
		CoreModelLogicManager.GenerateLogicUpdaters()
		CoreModelLogicManager.GenerateDeviceLogic()
		' The server is started before the client is launched, and all processors are registered
		' by this point.
		DemoServerManager.StartConnection(defaultTcpConfig)
		' Relative paths are resolved against the current directory. The client receives the
		' address and port fields of defaultTcpConfig as arguments.
		Dim appLaunchInfo As New ProcessStartInfo() With {.FileName = IO.Path.GetFullPath(ClientTarget),
															.WorkingDirectory = IO.Path.GetFullPath(ClientWorkingDirectory),
															.Arguments = $"-d {defaultTcpConfig.IPAddress} {defaultTcpConfig.Port}"}
		Try
			childProcess = New Process()
			childProcess.StartInfo = appLaunchInfo
			' Closing the client ends the server connection and shuts this application down with
			' exit code 0.
			AddHandler childProcess.Exited, Sub()
												If childProcess IsNot Nothing Then
													Console.WriteLine("ElviTro exited with exit code: " & childProcess.ExitCode)
													childProcess.Close()
													childProcess.Dispose()
													childProcess = Nothing
													DemoServerManager.EndConnection()
													Environment.Exit(0)
												End If
											End Sub
			' Without this flag the Exited event is never raised.
			childProcess.EnableRaisingEvents = True
			childProcess.Start()
		Catch exc As Exception
			MessageBox.Show($"Could not locate ElviTro client software at path ""{appLaunchInfo.FileName}"" or an unknown error occurred. Shutting down.")
			Environment.Exit(-1)
		End Try
		' Reached only after a successful launch, since a failure has already exited above.
		AddHandler My.Application.Exit, AddressOf OnExit
	End Sub

	Private Const ClientTarget As String = "ElviTroClient/ElviTro.exe"
	Private Const ClientWorkingDirectory As String = "ElviTroClient/"

	Public Sub StartLoop()
		MainLoopTimer.Start()
		' Seeding the current time gives the first tick a real reference for its delta.
		GlobalDataManager.CurrentFrameTime = Now
	End Sub

End Module
