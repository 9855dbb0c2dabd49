''' <summary>
''' Builds the list of logic components that run every frame, in this order: readout models for
''' enabled categories, then a fudger and soak logic per setpoint, then device logic from the
''' registered creators. Update calls each component's Update with Nothing in the order it was
''' added. GenerateLogicUpdaters binds setpoints to the entries of LogicModels, so
''' GenerateStandardReadoutModels must run first or no bindings are made.
''' </summary>
Module CoreModelLogicManager
    ''' <summary>
    ''' All the core models, generated at application startup
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property LogicModels As List(Of StandardReadoutModel) = New List(Of StandardReadoutModel)

    Private Property PerFrameLogicUpdates As List(Of ILogicComponent) = New List(Of ILogicComponent)

    Public Property DeviceLogicCreators As List(Of DLogicCreator) = New List(Of DLogicCreator)

    Public Sub GenerateStandardReadoutModels()

        Dim models() As NorsaRo.PredictiveModels.ACategoryModel = {
                                                                        New NorsaRo.PredictiveModels.PressureCategory(),
                                                                        New NorsaRo.PredictiveModels.PlatenCategory(),
                                                                        New NorsaRo.PredictiveModels.ChamberCategory()}

        For Each cModel In models
            ' A category is kept when its control bits overlap the enabled controls, since a
            ' nonzero And result converts to True.
            If (cModel.ControlConfig And GlobalDataManager.ControlsConfig) Then
                Dim cLogic = New StandardReadoutModel(cModel)
                LogicModels.Add(cLogic)

                PerFrameLogicUpdates.Add(cLogic)
            End If

        Next

    End Sub

    Public Sub GenerateLogicUpdaters()
        Dim POWER As ButtonControl = GlobalDataManager.GlobalButtons(PLCDefinitions.CONTROLSDEFINITIONS.POWER_ON)
        ' The weak-event manager keeps the global system-on flag equal to the power button's IsOn
        ' on every IsOn change, without the button holding a strong reference to this lambda.
        System.ComponentModel.PropertyChangedEventManager.AddHandler(POWER, Sub()
                                                                                GlobalDataManager.SystemOn = POWER.IsOn
                                                                            End Sub, "IsOn")
        For Each setPt In GlobalDataManager.GlobalSetpoints.Values
            'For each SP, bind the appropriate models to the setpoint (e.g. create the bindings between HardwareSetpoint
            'and the model
            For Each model In LogicModels
                ' Only the first model whose control bits include the setpoint's id gets bound.
                ' Exit For stops the search, so a setpoint is never bound to two models.
                If (model.ValuePrediction.ControlConfig And setPt.UniqueId) Then
                    UtilityFunctions.BuildAndSetBinding_NoDep(setPt, "CurrentValue", model, StandardReadoutModel.dpManagedValue, System.Windows.Data.BindingMode.TwoWay, Nothing, 0)
                    UtilityFunctions.BuildAndSetBinding_NoDep(setPt, "IsAltitudeSpecial", model, StandardReadoutModel.dpIsAltitude, System.Windows.Data.BindingMode.OneWay, Nothing, 0)
                    Exit For
                End If
            Next
            'For each SP, build a new hardware setpoint injestor.
            PerFrameLogicUpdates.Add(New HardwareSetpointFudger(setPt))

            '' For the setpoints, create soak controllers
            PerFrameLogicUpdates.Add(New SoakLogic(setPt))
        Next

    End Sub

    Public Sub GenerateDeviceLogic()
        For Each deviceLogicFactory In DeviceLogicCreators
            ' Device logic is added after all setpoint logic, so it runs later in each Update
            ' pass.
            PerFrameLogicUpdates.Add(deviceLogicFactory.Create())
        Next
    End Sub

    Public Sub Update()
        For Each logic In PerFrameLogicUpdates
            logic.Update(Nothing)
        Next
    End Sub
End Module
