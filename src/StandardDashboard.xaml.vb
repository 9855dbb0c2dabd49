' Dashboard window code-behind that turns buttons and setpoints announced by the global data
' manager into view-model entries for three item panels. Each announced button adds an on/off
' entry that follows its IsOn. Each setpoint adds a setpoint entry with a unit converter, plus a
' readout entry carrying its alarm limits. The debug button pushes the request text and outlines
' the request box red when the push fails.
Imports System.Collections.ObjectModel
Imports System.Windows


Public Class StandardDashboard
    Private buttonPanelModelViews As ObservableCollection(Of OnOffControlMV) = New ObservableCollection(Of OnOffControlMV)()

    Private spPanelModelViews As ObservableCollection(Of SPModelView) = New ObservableCollection(Of SPModelView)()
    Private interactiveReadoutModelViews As ObservableCollection(Of PrimaryReadoutMV) = New ObservableCollection(Of PrimaryReadoutMV)()

    Private Sub OnNewButton(ByVal button As ButtonControl)
        'perform some gui work here to make a button display
        buttonPanelModelViews.Add(New OnOffControlMV(button.FriendlyName, New System.Windows.Data.Binding("IsOn") With {.Source = button, .Mode = System.Windows.Data.BindingMode.OneWay}))

    End Sub

    Private Sub OnNewSetpoint(ByVal sp As SPControl)
        'perform some gui work here to make a setpoint display

        Dim converter As ComponentBasedConverter
        ' Only the exact unit text Torr selects the pressure converter; every other unit gets the
        ' heating converter.
        If sp.NativeUnits = "Torr" Then
            converter = New PressureConverter()
        Else
            converter = New HeatingConverter()
        End If

        spPanelModelViews.Add(New SPModelView(sp, converter))

        interactiveReadoutModelViews.Add(New PrimaryReadoutMV(
                                         sp.FriendlyName, sp.NativeUnits, New SetProperty(sp, "CurrentValue"),
                                         New System.Windows.Data.Binding("CurrentValue") With {.Source = sp, .Mode = System.Windows.Data.BindingMode.OneTime},
                                         New System.Windows.Data.Binding("IsAltitudeSpecial") With {.Source = sp, .Mode = System.Windows.Data.BindingMode.OneWay},
                                         GlobalControllerSettings.GetControllerSetting(sp.ControllerId).AlarmLimits))
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        AddHandler GlobalDataManager.OnButtonAdded, AddressOf OnNewButton

        AddHandler GlobalDataManager.OnSetpointAdded, AddressOf OnNewSetpoint

        ' The collections are attached once here. Items added later by the handlers still appear
        ' because ObservableCollection raises change notifications.
        ButtonPanel.ItemsSource = buttonPanelModelViews
        SPPanel.ItemsSource = spPanelModelViews
        ReadoutControlPanel.ItemsSource = interactiveReadoutModelViews

        'do things for setpoint and button panels.
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        If DemoServerManager.PushDebugRequest(requestBlock.Text, responseBlock.Text) Then
            requestBlock.BorderBrush = System.Windows.Media.Brushes.Transparent
        Else
            requestBlock.BorderBrush = System.Windows.Media.Brushes.Red
        End If

    End Sub
End Class
