Class MainWindow

    Public Sub New()
        ' Builds the dashboard first, so its OnButtonAdded and OnSetpointAdded handlers are
        ' attached before the recipes add any component.
        InitializeComponent()
        StartupConfiguration.InitializationProcess(Nothing)
        StartupConfiguration.StartLoop()
    End Sub

End Class
