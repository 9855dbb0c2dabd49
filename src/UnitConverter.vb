' Converts numeric values between units whose relationships come from a colon-separated text file,
' where each line holds a from unit, a to unit, forward formulas and inverse formulas.
' GetExpression scans those lines, parses each formula with NCalc into bounded ExpressionData
' entries, chains through a shared unit when needed, and caches the resulting
' UnitConversionExpression in the module dictionaries. ConvertUnit and the IValueConverter methods
' run those stages over a value, while GetConversionsFromBaseUnit, CanConvert and GetAllUnits list
' units from the same cached file lines. FormatSF rounds a value to significant figures.
Imports System.Windows.Data
Imports NCalc

Module UnitConverter

    ''' <summary>
    ''' A relative path, so FileInfo and ReadAllLines resolve it against the process's current
    ''' directory.
    ''' </summary>
    Private Const unitFile As String = "Resources/Units.txt"

    ''' <summary>
    ''' Stays Nothing until the first successful read, so a failed read is retried on the next call.
    ''' </summary>
    Private unitLines() As String = Nothing

    ''' <summary>
    ''' Cache keyed first by source unit, then by target unit; filled only through AddConverter.
    ''' </summary>
    Private unitConverters As New Dictionary(Of String, Dictionary(Of String, UnitConversionExpression))
    ''' <summary>
    ''' Caches the unit list per requested unit so the file is scanned once per key.
    ''' </summary>
    Private unitConversionStrings As New Dictionary(Of String, String())

    Private Function HasConverter(unitFrom As String, unitTo As String) As Boolean
        ' AndAlso keeps the inner lookup from throwing when the source unit has no entry yet.
        Return (unitConverters.ContainsKey(unitFrom) AndAlso unitConverters(unitFrom).ContainsKey(unitTo))
    End Function

    Private Sub AddConverter(unitFrom As String, unitTo As String, converter As UnitConversionExpression)
        Dim tempDic As Dictionary(Of String, UnitConversionExpression)
        If unitConverters.ContainsKey(unitFrom) Then
            tempDic = unitConverters(unitFrom)
        Else
            tempDic = New Dictionary(Of String, UnitConversionExpression)
            unitConverters.Add(unitFrom, tempDic)
        End If
        ' Dictionary.Add throws on a duplicate target, which is why GetExpression checks
        ' HasConverter before building anything.
        tempDic.Add(unitTo, converter)
    End Sub

    Private Function GetUnitLines() As String()
        ' The file is read at most once per successful load; every later caller shares this same
        ' array.
        If Not unitLines Is Nothing Then Return unitLines
        Dim tempFile As New IO.FileInfo(unitFile)
        If Not tempFile.Exists Then Throw New IO.FileNotFoundException("Could not unit file: " & tempFile.FullName, tempFile.FullName)

        unitLines = IO.File.ReadAllLines(unitFile)
        Return unitLines
    End Function

    Public Function ConvertUnit(unitFrom As String, unitTo As String, value As Double) As Double
        ' Equal units return at once without touching the file or the cache.
        If unitFrom = unitTo Then Return value
        Return GetExpression(unitFrom, unitTo).Convert(value)
    End Function

    ''' <summary>
    ''' Returns the requested unit followed by each unit listed as a target on lines where it is the
    ''' source; a copy is returned, so callers can change it without touching the cache.
    ''' </summary>
    Public Function GetConversionsFromBaseUnit(baseUnit As String) As List(Of String)
        If unitConversionStrings.ContainsKey(baseUnit) Then
            Return unitConversionStrings(baseUnit).ToList
        Else
            Dim tempList As New List(Of String)
            Dim tempStrings As String() = GetUnitLines()
            tempList.Add(baseUnit)
            For Each item As String In tempStrings
                Dim temp() As String = item.Split(":"c)
                If temp(0).Equals(baseUnit) Then
                    tempList.Add(temp(1))
                ElseIf temp(1).Equals(baseUnit) Then
                    ' When the unit appears as a target, the list for that line's source unit is
                    ' returned instead, and is cached under that source's key rather than this
                    ' one.
                    Return GetConversionsFromBaseUnit(temp(0))
                End If
            Next
            unitConversionStrings.Add(baseUnit, tempList.ToArray)
            Return tempList
        End If
    End Function

    Public Function CanConvert(baseUnit As String, convertedUnit As String) As Boolean
        If baseUnit = convertedUnit Then Return True
        ' Depends on GetConversionsFromBaseUnit, so a unit reached only through another line's
        ' target column shares that source's list.
        Return GetConversionsFromBaseUnit(baseUnit).Contains(convertedUnit)
    End Function

    Public Function GetAllUnits() As String()
        Dim tempSet As New HashSet(Of String)
        Dim tempLines() As String = GetUnitLines()
        ' Every line is a definition, as GetExpression reads them.
        For i As Integer = 0 To tempLines.Length - 1
            Dim tempArr() As String = tempLines(i).Split(":"c)
            ' The HashSet drops repeats; a line with fewer than two colon fields throws here.
            tempSet.Add(tempArr(0))
            tempSet.Add(tempArr(1))
        Next
        Return tempSet.ToArray
    End Function

    ''' <summary>
    ''' Rounds to intSF significant figures; with isEven the last kept digit is forced even.
    ''' </summary>
    Public Function FormatSF(singleInput As Single, intSF As Integer, Optional isEven As Boolean = False) As Single

        ' Log10 below needs a finite, non-zero value, so infinities are replaced by
        ' Single.MaxValue or Single.MinValue and zero returns at once.
        If Single.IsPositiveInfinity(singleInput) Then
            singleInput = Single.MaxValue
        ElseIf Single.IsNegativeInfinity(singleInput) Then
            singleInput = Single.MinValue
        ElseIf singleInput.Equals(0.0F) Then
            Return 0
        End If

        Dim dblAbsoluteValue As Double = Math.Abs(singleInput)
        Dim intMaxRange As Double = Math.Floor(Math.Log10(dblAbsoluteValue))
        Dim intOriginalRange As Integer = Math.Round(Math.Log10(dblAbsoluteValue))
        ' Places the last kept digit in the units position. For 1234.5 and intSF 2, floor(log10)
        ' is 3, so shiftAmount is -2 and 12.345 rounds to 12, giving 1200.
        Dim shiftAmount As Double = (intSF - Math.Floor(Math.Log10(dblAbsoluteValue)) - 1)

        If isEven Then
            ' Halving before rounding and doubling after makes the last kept digit even: 1300 with
            ' intSF 2 gives 13/2 = 6.5, which rounds to 6, doubled to 12, giving 1200.
            Return Math.Round(singleInput * (10 ^ shiftAmount) / 2, MidpointRounding.ToEven) * 2 / (10 ^ shiftAmount)
        Else
            Return Math.Round(singleInput * (10 ^ shiftAmount), MidpointRounding.ToEven) / (10 ^ shiftAmount)
        End If
    End Function

    ''' <summary>
    ''' Builds a fresh NCalc Expression per call, binding the input to the parameter x.
    ''' </summary>
    Private Function ExpressionFunc(expression As String, Value As Double) As Double
        Dim evaluator As New Expression(expression)
        evaluator.Parameters("x") = Value
        Return evaluator.Evaluate
    End Function

    Public Function GetExpression(unitFrom As String, unitTo As String) As UnitConversionExpression
        ' A null source becomes the target, which falls into the identity case below.
        If unitFrom Is Nothing Then unitFrom = unitTo
        If HasConverter(unitFrom, unitTo) Then Return unitConverters(unitFrom)(unitTo)
        If unitFrom = unitTo Then
            ' An identity converter has no stages, so Convert and Inverse return their input
            ' unchanged; it is cached like any other.
            AddConverter(unitFrom, unitTo, New UnitConversionExpression(unitFrom, unitTo, Nothing, Nothing))
            Return unitConverters(unitFrom)(unitTo)
        End If

        Dim tempLines As String() = GetUnitLines()
        For Each line In tempLines
            Dim tempData As String() = line.Split(":"c)
            ' Direct match: the line's forward column becomes this converter's forward stage and
            ' its inverse column the inverse stage.
            If tempData(0).Equals(unitFrom) And tempData(1).Equals(unitTo) Then
                Dim forwardEntries As String() = tempData(2).Split(";"c)
                Dim forward(forwardEntries.Count - 1) As UnitConversionExpression.ExpressionData
                For i As Integer = 0 To forwardEntries.Count - 1
                    forward(i) = UnitConversionExpression.ExpressionData.Parse(forwardEntries(i))
                Next

                Dim inverseEntries As String() = tempData(3).Split(";"c)
                Dim inverse(inverseEntries.Count - 1) As UnitConversionExpression.ExpressionData
                For i As Integer = 0 To inverseEntries.Count - 1
                    inverse(i) = UnitConversionExpression.ExpressionData.Parse(inverseEntries(i))
                Next

                Dim converter As New UnitConversionExpression(unitFrom, unitTo, forward, inverse)
                AddConverter(unitFrom, unitTo, converter)
                Return converter
            ElseIf tempData(1).Equals(unitFrom) Then
                Dim forwardEntries As String() = tempData(3).Split(";"c)
                Dim forward(forwardEntries.Count - 1) As UnitConversionExpression.ExpressionData
                For i As Integer = 0 To forwardEntries.Count - 1
                    forward(i) = UnitConversionExpression.ExpressionData.Parse(forwardEntries(i))
                Next

                Dim inverseEntries As String() = tempData(2).Split(";"c)
                Dim inverse(inverseEntries.Count - 1) As UnitConversionExpression.ExpressionData
                For i As Integer = 0 To inverseEntries.Count - 1
                    inverse(i) = UnitConversionExpression.ExpressionData.Parse(inverseEntries(i))
                Next

                Dim converter As New UnitConversionExpression(unitFrom, tempData(0), forward, inverse)
                ' When tempData(0) already equals unitTo this returns the stageless identity, so
                ' the Append adds nothing.
                Dim onward As UnitConversionExpression = GetExpression(tempData(0), unitTo)

                converter.Append(onward)


                AddConverter(unitFrom, unitTo, converter)
                Return converter
            End If
        Next
        ' Reached when no line mentions unitFrom in a usable column.
        Throw New InvalidUnitConversion(unitFrom, unitTo)
    End Function

End Module

''' <summary>
''' Carries both unit names so callers can report which pair failed.
''' </summary>
Public Class InvalidUnitConversion
    Inherits Exception
    Public ReadOnly fromUnit As String
    Public ReadOnly toUnit As String


    Public Sub New(unitFrom As String, unitTo As String)
        MyBase.New("Cannot convert from " & unitFrom & " to " & unitTo & ".")
        fromUnit = unitFrom
        toUnit = unitTo
    End Sub
    Public Sub New(message As String, unitFrom As String, unitTo As String)
        MyBase.New(message)
        fromUnit = unitFrom
        toUnit = unitTo
    End Sub

End Class

''' <summary>
''' A chain of conversion stages with matching inverse stages, usable directly or as a WPF binding
''' converter.
''' </summary>
Public Class UnitConversionExpression
    Implements IValueConverter
    ''' <summary>
    ''' Each array is one stage; its entries are alternatives chosen by the input's range.
    ''' </summary>
    Private expressionInformation As New List(Of ExpressionData())
    ''' <summary>
    ''' Kept in reverse stage order so Inverse undoes the last forward stage first.
    ''' </summary>
    Private inverseExpressionInformation As New List(Of ExpressionData())

    Private _sourceUnit As String
    Private _targetUnit As String

    Public Shared Function GetIdentity() As UnitConversionExpression
        Return New UnitConversionExpression("", "", Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Sets both units on an existing identity so it reports the given unit without adding stages.
    ''' </summary>
    Public Shared Sub DefineIdentity(ByRef identity As UnitConversionExpression, unit As String)
        identity._sourceUnit = unit
        identity._targetUnit = unit
    End Sub

    Public ReadOnly Property SourceUnit As String
        Get
            Return _sourceUnit
        End Get
    End Property

    Public ReadOnly Property TargetUnit As String
        Get
            Return _targetUnit
        End Get
    End Property

    Protected Friend Sub New(sUnit As String, tUnit As String, expressions As ExpressionData(), inverseExpressions As ExpressionData())
        _sourceUnit = sUnit
        _targetUnit = tUnit
        ' With no forward expressions no stage is added, and the inverse argument is ignored too.
        If expressions IsNot Nothing Then
            expressionInformation.Add(expressions)
            inverseExpressionInformation.Add(inverseExpressions)
        End If
    End Sub

    Friend Sub Append(converter As UnitConversionExpression)
        ' Chaining needs this converter's target to equal the next one's source.
        If TargetUnit <> converter.SourceUnit Then Throw New InvalidUnitConversion(TargetUnit, converter.SourceUnit)
        expressionInformation.AddRange(converter.expressionInformation)
        ' Inserting at the front keeps the inverse list in reverse order of the forward list.
        inverseExpressionInformation.InsertRange(0, converter.inverseExpressionInformation)
        _targetUnit = converter.TargetUnit
    End Sub


    Public Class ExpressionData
        Public minValue As Double = Double.NegativeInfinity
        Public maxValue As Double = Double.PositiveInfinity
        Public expression As Expression

        ''' <summary>
        ''' Reads "expression|min,max"; a missing bound or an unparsable number leaves that side
        ''' infinite, and any field not split into exactly two parts keeps both bounds infinite.
        ''' </summary>
        Public Shared Function Parse(field As String) As ExpressionData
            Dim result As New ExpressionData
            Dim tempData As String() = field.Split("|"c)
            If tempData.Count = 2 Then 'bounds
                Dim tempBounds As String() = tempData(1).Split(","c)
                If tempBounds.Count = 2 Then
                    If Not Double.TryParse(tempBounds(0), result.minValue) Then result.minValue = Double.NegativeInfinity
                    If Not Double.TryParse(tempBounds(1), result.maxValue) Then result.maxValue = Double.PositiveInfinity
                End If
            End If
            result.expression = New Expression(tempData(0))
            Return result
        End Function
    End Class

    ''' <summary>
    ''' In each stage the first entry whose inclusive range holds the value is evaluated; if none
    ''' matches, NaN is returned at once.
    ''' </summary>
    Public Function Convert(sourceValue As Single) As Single
        For Each stage As ExpressionData() In expressionInformation
            Dim matched As Boolean = False
            For Each entry In stage
                If (sourceValue >= entry.minValue And sourceValue <= entry.maxValue) Then
                    ' The parsed Expression object is reused across calls, so its x parameter
                    ' holds the last converted value.
                    entry.expression.Parameters("x") = sourceValue
                    sourceValue = entry.expression.Evaluate
                    matched = True
                    Exit For
                End If
            Next
            If matched = False Then
                Return Single.NaN
            End If
        Next
        Return sourceValue
    End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' targetType, parameter and culture are ignored; the bound value must convert with CSng.
        Return Convert(CSng(value))
    End Function

    ''' <summary>
    ''' Mirrors Convert over the inverse stages, with the same first-match and NaN rules.
    ''' </summary>
    Public Function Inverse(sourceValue As Single) As Single
        For Each stage As ExpressionData() In inverseExpressionInformation
            Dim matched As Boolean = False
            For Each entry In stage
                If (sourceValue >= entry.minValue And sourceValue <= entry.maxValue) Then
                    entry.expression.Parameters("x") = sourceValue
                    sourceValue = entry.expression.Evaluate
                    matched = True
                    Exit For
                End If
            Next
            If matched = False Then
                Return Single.NaN
            End If
        Next
        Return sourceValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Inverse(CSng(value))
    End Function

End Class

''' <summary>
''' Public instance wrappers that forward to the module functions.
''' </summary>
Public Class UnitConverterTester

    Public Function _convertunit(unitFrom As String, unitTo As String, value As Double) As Double
        Return ConvertUnit(unitFrom, unitTo, value)
    End Function

    Public Function _FormatSF(dblInput As Double, intSF As Integer) As Double
        ' The Double input narrows to Single when passed to FormatSF.
        Return FormatSF(dblInput, intSF, False)
    End Function

End Class
