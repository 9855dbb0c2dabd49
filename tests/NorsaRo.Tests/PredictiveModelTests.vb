Imports System.Threading
Imports NorsaRo.PredictiveModels
Imports Xunit

''' <summary>
''' Checks the roughing, heating and vent predictions against the loaded curves, and that the curves
''' load the same under a decimal-comma culture.
''' </summary>
Public Class PredictiveModelTests

    <Fact>
    Public Sub RoughingMovesAlongTheRoughingCurve()
        Simulator.Start()
        ' The roughing curve is expected to fall from 760 Torr to 28 Torr in four minutes.
        Dim rough As New RoughValuePredictiveModel With {.StartValue = 760, .EstimatedTime = TimeSpan.FromMinutes(4)}
        rough.GeneratePrediction()
        ' The third argument compares after rounding both values to 3 decimal places.
        Assert.Equal(28, rough.EndValue, 3)

        ' 145 Torr lies at 2 min; 1.5 min on lies halfway between the 3 and 4 minute rows.
        rough = New RoughValuePredictiveModel With {.StartValue = 145, .EstimatedTime = TimeSpan.FromMinutes(1.5)}
        rough.GeneratePrediction()
        Assert.Equal(46, rough.EndValue, 3)

        ' Past the last row the curve's end value holds.
        rough = New RoughValuePredictiveModel With {.StartValue = 0.015, .EstimatedTime = TimeSpan.FromMinutes(10)}
        rough.GeneratePrediction()
        ' Five decimal places are needed because the value itself is 0.01.
        Assert.Equal(0.01, rough.EndValue, 5)
    End Sub

    <Fact>
    Public Sub CurvesReadTheSameUnderADecimalCommaCulture()
        Simulator.Start()
        ' Kept so the Finally block can restore it and later tests do not parse under de-DE.
        Dim culture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Dim loaded As New ManualResetEventSlim()
        ' The tables report completion through OnInitialization, so the test waits on this event
        ' for at most ten seconds.
        Dim onLoaded As PredictivePressureLookupTables.OnInitializationEventHandler = AddressOf loaded.Set
        AddHandler PredictivePressureLookupTables.OnInitialization, onLoaded
        ' DefaultThreadCurrentCulture applies to threads that set no culture of their own, so the
        ' table loading runs under de-DE.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Reloads the tables even though Simulator.Start already loaded them once, this time
            ' under the comma culture.
            PredictivePressureLookupTables.InitializeTables()
            Assert.True(loaded.Wait(10000))
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentCulture = culture
            RemoveHandler PredictivePressureLookupTables.OnInitialization, onLoaded
        End Try
        ' The row "0.5,500" lies half a minute in.
        Assert.Equal(TimeSpan.FromSeconds(30), PredictivePressureLookupTables.roughLookupCurve(1).time)
    End Sub

    <Fact>
    Public Sub RoughingTimeIsUnreachableUpwards()
        Simulator.Start()
        ' Mirrors the first value case: 760 down to 28 should take four minutes.
        Dim rough As New RoughTimePredictiveModel With {.StartValue = 760, .EndValue = 28}
        rough.GeneratePrediction()
        Assert.Equal(TimeSpan.FromMinutes(4), rough.EstimatedTime)

        ' The roughing curve only falls, so a rise from 28 to 760 is expected to give
        ' TimeSpan.MaxValue.
        rough = New RoughTimePredictiveModel With {.StartValue = 28, .EndValue = 760}
        rough.GeneratePrediction()
        Assert.Equal(TimeSpan.MaxValue, rough.EstimatedTime)
    End Sub

    <Fact>
    Public Sub HeatingCurvesAreSearchedRising()
        Simulator.Start()
        ' True searches the curve rising. A value and a TimeSpan return a value (30 plus 2 min
        ' gives 40); two values return a time (28 to 43 gives 4 min).
        Assert.Equal(40, PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.platenHeatingCurve, True, 30, TimeSpan.FromMinutes(2)), 3)
        Assert.Equal(TimeSpan.FromMinutes(4), PredictivePressureLookupTables.PredictiveLookup(PredictivePressureLookupTables.chamberHeatingCurve, True, 28.0F, 43.0F))
    End Sub

    <Fact>
    Public Sub VentRisesTenTorrASecondUpTo760()
        ' Runs without Simulator.Start, since the vent model is expected to use no tables: 100 + 5
        ' s × 10 Torr/s = 150.
        Dim vent As New VentValuePredictiveModel With {.StartValue = 100, .EstimatedTime = TimeSpan.FromSeconds(5)}
        vent.GeneratePrediction()
        Assert.Equal(150, vent.EndValue)

        ' 700 + 10 s × 10 Torr/s would be 800, so the expected 760 shows the cap.
        vent = New VentValuePredictiveModel With {.StartValue = 700, .EstimatedTime = TimeSpan.FromSeconds(10)}
        vent.GeneratePrediction()
        Assert.Equal(760, vent.EndValue)
    End Sub

End Class
