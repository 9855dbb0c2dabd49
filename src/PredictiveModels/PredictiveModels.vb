' Loads six time/value curves from CSV files and answers predictive questions against them: which
' value a curve reaches after some time, and how long it takes to move between two values.
' InitializeTables fills the shared module arrays in parallel, then sets IsInitialized and raises
' OnInitialization. The lookups index into those arrays, so they can be used only after that
' point. Each lookup binary-searches with a custom comparer, interpolates linearly between
' neighbouring rows and clamps to the first or last row outside the curve. The setpoint model
' classes each pick a curve and a direction and delegate to PredictiveLookup.
Imports System.IO
Namespace PredictiveModels
Friend Module PredictivePressureLookupTables
    ''' <summary>
    ''' One curve point; the first CSV column is read as minutes, so 2.5 becomes 2 min 30 s.
    ''' </summary>
    Public Structure LookupChartTimeValue
        Dim time As TimeSpan
        Dim val As Single

        Public Sub New(t As Single, p As Single)
            time = TimeSpan.FromMinutes(t)
            val = p
        End Sub
    End Structure

    ''' <summary>
    ''' Array.BinarySearch passes the array element first and the target second, so the target must
    ''' be a TimeSpan and the table must be sorted by ascending time.
    ''' </summary>
    Private Class TimeLookup
        Implements IComparer

        Public Function Compare(_x As Object, _y As Object) As Integer Implements IComparer.Compare
            Dim x As LookupChartTimeValue = _x
            Dim y As TimeSpan = _y
            Return x.time.CompareTo(y)
        End Function
    End Class

    Private Class ValueLookup
        Implements IComparer

        Public Function Compare(_x As Object, _y As Object) As Integer Implements IComparer.Compare
            Dim x As LookupChartTimeValue = _x

            Dim y As Single = _y
            Return x.val.CompareTo(y)
        End Function
    End Class

    Private Class ReverserTimeLookup
        Implements IComparer

        Public Function Compare(_x As Object, _y As Object) As Integer Implements IComparer.Compare
            Dim x As LookupChartTimeValue = _x
            Dim y As Single = _y
            Return y.CompareTo(x.time)
        End Function
    End Class

    ''' <summary>
    ''' Flips the value comparison so that binary search works on tables whose values fall over
    ''' time.
    ''' </summary>
    Private Class ReverserValueLookup
        Implements IComparer

        Public Function Compare(_x As Object, _y As Object) As Integer Implements IComparer.Compare
            Dim x As LookupChartTimeValue = _x
            Dim y As Single = _y
            Return y.CompareTo(x.val)
        End Function
    End Class

    ''' <summary>
    ''' Each curve stays Nothing until its task in InitializeTables finishes; the lookups do not
    ''' check for this.
    ''' </summary>
    Public roughLookupCurve As LookupChartTimeValue()
    Public turboLookupCurve As LookupChartTimeValue()
    Public platenChillingCurve As LookupChartTimeValue()
    Public platenHeatingCurve As LookupChartTimeValue()
    Public chamberChillingCurve As LookupChartTimeValue()
    Public chamberHeatingCurve As LookupChartTimeValue()
    Private _IsInitialized As Boolean = False
    Public ReadOnly Property IsInitialized As Boolean
        Get
            Return _IsInitialized
        End Get
    End Property

    Private Function BuildTable(filePath As String) As LookupChartTimeValue()

        ' Rows without exactly two comma-separated fields, or that fail to parse, are skipped.
        ' Rows keep file order, and the lookups need them sorted by time and by value in one
        ' direction. Numbers are read in the invariant culture, whatever the machine's.
        Dim lookupStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim lookupReader As New StreamReader(lookupStream)
        Dim outputList As New List(Of LookupChartTimeValue)

        Do While Not lookupReader.EndOfStream
            Dim textline As String() = lookupReader.ReadLine.Split(",")
            If textline.Length = 2 Then
                Try
                    outputList.Add(New LookupChartTimeValue(Single.Parse(textline(0), Globalization.CultureInfo.InvariantCulture), Single.Parse(textline(1), Globalization.CultureInfo.InvariantCulture)))
                Catch ex As Exception

                End Try
            End If
        Loop
        lookupReader.Close()

        Return outputList.ToArray
    End Function
    ''' <summary>
    ''' Each task writes only its own field, so the six loads share no state. Relative paths resolve
    ''' against the process's current directory. If any load throws, Await rethrows it, the flag
    ''' stays False and OnInitialization is not raised.
    ''' </summary>
    Public Async Sub InitializeTables()
        Dim path = "Resources/DataTables/"
        Await Task.WhenAll(New List(Of Task) From {
            Task.Run(
                Sub()
                    roughLookupCurve = BuildTable(path & "roughingCurve.csv")
                End Sub
            ),
            Task.Run(
                Sub()
                    turboLookupCurve = BuildTable(path & "turboCurve.csv")
                End Sub
            ),
            Task.Run(
                Sub()
                    platenHeatingCurve = BuildTable(path & "platenHeatingCurve.csv")
                End Sub
            ),
            Task.Run(
                Sub()
                    platenChillingCurve = BuildTable(path & "platenCoolingCurve.csv")
                End Sub
            ),
            Task.Run(
                Sub()
                    chamberHeatingCurve = BuildTable(path & "chamberHeatingCurve.csv")
                End Sub
            ),
            Task.Run(
                Sub()
                    chamberChillingCurve = BuildTable(path & "chamberCoolingCurve.csv")
                End Sub
            )
        })
        _IsInitialized = True
        RaiseEvent OnInitialization()
    End Sub

    Public Event OnInitialization()

    ''' <summary>
    ''' Returns the index of the row nearest in time to dt, with ties going to the later row. With
    ''' times 0, 1 and 2 min and dt = 1.4 min, the insertion point is 2 and the distances are 0.4
    ''' and 0.6 min, so 1 is returned. The table must not be empty.
    ''' </summary>
    Public Function LookupTime(model As LookupChartTimeValue(), dt As TimeSpan) As Integer
        Dim ind = Array.BinarySearch(model, dt, New TimeLookup)
        If (ind < 0) Then
            ind = (Not ind)
        End If
        ' Before the first row or after the last one, clamping makes both candidates the same end
        ' row.
        Dim indMinusOne = Math.Max(ind - 1, 0)
        Dim indPlusOne = Math.Min(ind, model.Length - 1)
        If Math.Abs((dt - model(indMinusOne).time).Ticks) < Math.Abs((dt - model(indPlusOne).time).Ticks) Then
            Return indMinusOne
        Else
            Return indPlusOne
        End If
    End Function

    ''' <summary>
    ''' Interpolates linearly between the rows around the given time; outside the curve it returns
    ''' the end value. For rows (1 min, 10) and (3 min, 30) at 2 min, dx = 60 / 120 = 0.5, which
    ''' gives 20.
    ''' </summary>
    Public Function LookupParametricValueAtTime(model As LookupChartTimeValue(), time As TimeSpan) As Single

        Dim ind = Array.BinarySearch(model, time, New TimeLookup)
        If ind < 0 Then
            ind = (Not ind)

            Dim indMinusOne = Math.Max(ind - 1, 0)
            Dim indPlusOne = Math.Min(ind, model.Length - 1)
            ' Equal indexes occur only outside the curve, so the division below never has a zero
            ' time span.
            If indMinusOne = indPlusOne Then
                Return model(indMinusOne).val
            Else

                Dim minVal = model(indMinusOne)
                Dim maxVal = model(indPlusOne)

                Dim dx As Single = (time.TotalSeconds - minVal.time.TotalSeconds) / (maxVal.time.TotalSeconds - minVal.time.TotalSeconds)
                Return minVal.val + dx * (maxVal.val - minVal.val)
            End If
        End If
        Return model(ind).val
    End Function

    ''' <summary>
    ''' Returns the index of the nearest value; IsAscending must match the table's order for the
    ''' search to hold. Because of how the labels are assigned, a tie picks the row at ind when
    ''' ascending and the row at ind - 1 when descending.
    ''' </summary>
    Public Function LookupValue(model As LookupChartTimeValue(), dt As Single, IsAscending As Boolean) As Integer
        Dim comparer As IComparer
        If Not IsAscending Then
            comparer = New ReverserValueLookup
        Else
            comparer = New ValueLookup
        End If
        Dim ind = Array.BinarySearch(model, dt, comparer)
        If (ind < 0) Then
            ind = (Not ind)
        End If

        Dim indMinusOne As Integer
        Dim indPlusOne As Integer
        If IsAscending Then
            indPlusOne = Math.Max(ind - 1, 0)
            indMinusOne = Math.Min(ind, model.Length - 1)

        Else
            indMinusOne = Math.Max(ind - 1, 0)
            indPlusOne = Math.Min(ind, model.Length - 1)
        End If

        If Math.Abs(dt - model(indPlusOne).val) < Math.Abs(dt - model(indMinusOne).val) Then
            Return indPlusOne
        Else
            Return indMinusOne
        End If
    End Function

    ''' <summary>
    ''' Finds the time at which the curve reaches val. On a falling curve with rows (0 min, 100) and
    ''' (2 min, 50), val 75 has insertion point 1, dx = 25 / 50 = 0.5, and the result is 120 + 0.5 ×
    ''' (0 - 120) = 60 s.
    ''' </summary>
    Public Function LookupParametricTimeAtValue(model As LookupChartTimeValue(), val As Single, IsAscending As Boolean) As TimeSpan
        Dim comparer As IComparer
        If Not IsAscending Then
            comparer = New ReverserValueLookup
        Else
            comparer = New ValueLookup
        End If
        Dim ind = Array.BinarySearch(model, val, comparer)
        If ind < 0 Then
            ind = (Not ind)
            Dim indMinusOne As Integer
            Dim indPlusOne As Integer
            ' The swap only relabels the endpoints; linear interpolation gives the same time
            ' whichever row is called min.
            If IsAscending Then
                indMinusOne = Math.Max(ind - 1, 0)
                indPlusOne = Math.Min(ind, model.Length - 1)

            Else
                indPlusOne = Math.Max(ind - 1, 0)
                indMinusOne = Math.Min(ind, model.Length - 1)
            End If
            If indMinusOne = indPlusOne Then
                Return model(indMinusOne).time
            Else

                Dim minVal = model(indMinusOne)
                Dim maxVal = model(indPlusOne)

                Dim dx = (val - minVal.val) / (maxVal.val - minVal.val)
                Return TimeSpan.FromSeconds(minVal.time.TotalSeconds + dx * (maxVal.time.TotalSeconds - minVal.time.TotalSeconds))
            End If
        End If
        Return model(ind).time
    End Function

    ''' <summary>
    ''' Places StartValue on the curve, moves forward by EstimatedTime and reads the value there. On
    ''' a curve with rows (0 min, 20) and (10 min, 80), a start value of 50 maps to 5 min, adding 2
    ''' min gives 7 min, and the result is 62.
    ''' </summary>
    Public Function PredictiveLookup(model As LookupChartTimeValue(), IsAscending As Boolean, StartValue As Single, EstimatedTime As TimeSpan) As Single
        If EstimatedTime = TimeSpan.Zero Then
            Return StartValue
        End If

        ' Returns the final value for MaxValue, which also avoids the overflow that adding it to a
        ' TimeSpan would cause.
        If EstimatedTime = TimeSpan.MaxValue Then
            Return model(model.Length - 1).val
        End If

        Dim modelStartTime = LookupParametricTimeAtValue(model, StartValue, IsAscending)
        ' A start value at or beyond the end of the curve maps to the last time and is returned
        ' unchanged.
        If (modelStartTime = model(model.Length - 1).time) Then
            Return StartValue
        End If
        Dim modelEndTime = modelStartTime + EstimatedTime

        Return LookupParametricValueAtTime(model, modelEndTime)
    End Function

    ''' <summary>
    ''' Chosen when the last argument is a Single. Both values map to curve times, and the result is
    ''' their difference. If EndValue lies behind StartValue, TimeSpan.MaxValue is returned.
    ''' </summary>
    Public Function PredictiveLookup(model As LookupChartTimeValue(), IsAscending As Boolean, StartValue As Single, EndValue As Single) As TimeSpan

        Dim modelStartTime = LookupParametricTimeAtValue(model, StartValue, IsAscending)
        Dim modelEndTime = LookupParametricTimeAtValue(model, EndValue, IsAscending)

        If modelStartTime > modelEndTime Then
            Return TimeSpan.MaxValue
        End If


        Return modelEndTime - modelStartTime
    End Function

End Module

''' <summary>
''' Pump-down delegates to RoughValuePredictiveModel, and pump-up to a model chosen by the
''' setpoint's mode, each given the inherited StartValue and EstimatedTime.
''' </summary>
Public Class SetpointValuePressurePredictiveModel
    Inherits ASetpointValuePredictiveModel
    Implements APressurePredictiveValueModel
    Public Sub New(setpoint As SPControl)
        MyBase.New(setpoint)
    End Sub

    Protected Overrides Function GeneratePumpDownEstimate() As Single
        Dim lookupTable As New RoughValuePredictiveModel With {.StartValue = StartValue, .EstimatedTime = EstimatedTime}
        lookupTable.GeneratePrediction()
        Return lookupTable.EndValue
    End Function

    Protected Overrides Function GeneratePumpUpEstimate() As Single
        Dim lookupTable As APressurePredictiveValueModel

        ' Modes are matched without regard to case; any unmatched mode uses
        ' DefaultPressureValueModel.
        Select Case shadowSetpoint.CurrentMode.ToLower
            Case "vent"
                lookupTable = New VentValuePredictiveModel()
            Case "purge", "actprg"
                lookupTable = New PurgeValuePredictiveModel()
            Case Else
                lookupTable = New DefaultPressureValueModel
        End Select
        lookupTable.StartValue = StartValue
        lookupTable.EstimatedTime = EstimatedTime

        lookupTable.GeneratePrediction()
        Return lookupTable.EndValue

    End Function
End Class

''' <summary>
''' Cooling reads the chilling curve as a descending table and heating reads the heating curve as an
''' ascending one, both through the time-advancing overload.
''' </summary>
Public Class SetpointValuePlatenPredictiveModel
    Inherits ASetpointValuePredictiveModel
    Implements ATemperaturePredictiveValueModel
    Public Sub New(setpoint As SPControl)
        MyBase.New(setpoint)
    End Sub

    Protected Overrides Function GeneratePumpDownEstimate() As Single

        Return PredictivePressureLookupTables.PredictiveLookup(
            model:=PredictivePressureLookupTables.platenChillingCurve,
            IsAscending:=False,
            StartValue:=StartValue,
            EstimatedTime:=EstimatedTime
        )
    End Function

    Protected Overrides Function GeneratePumpUpEstimate() As Single

        Return PredictivePressureLookupTables.PredictiveLookup(
            model:=PredictivePressureLookupTables.platenHeatingCurve,
            IsAscending:=True,
            StartValue:=StartValue,
            EstimatedTime:=EstimatedTime
        )
    End Function
End Class


Public Class SetpointValueChamberPredictiveModel
    Inherits ASetpointValuePredictiveModel
    Implements ATemperaturePredictiveValueModel

    Public Sub New(setpoint As SPControl)
        MyBase.New(setpoint)
    End Sub

    Protected Overrides Function GeneratePumpDownEstimate() As Single

        Return PredictivePressureLookupTables.PredictiveLookup(
            model:=PredictivePressureLookupTables.chamberChillingCurve,
            IsAscending:=False,
            StartValue:=StartValue,
            EstimatedTime:=EstimatedTime
        )
    End Function

    Protected Overrides Function GeneratePumpUpEstimate() As Single

        Return PredictivePressureLookupTables.PredictiveLookup(
            model:=PredictivePressureLookupTables.chamberHeatingCurve,
            IsAscending:=True,
            StartValue:=StartValue,
            EstimatedTime:=EstimatedTime
        )
    End Function
End Class
End Namespace
