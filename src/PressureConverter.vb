' Formats pressure readings, or altitudes when Units is "alt.(ft)", as short strings. Units is a
' dependency property so XAML can bind it, and Clone copies it. Small nonzero magnitudes use
' scientific notation. Other values go through UnitConverter.FormatSF and get fewer decimals as
' their magnitude grows.
Imports System.Globalization
Imports System.Windows

Public Class PressureConverter
    Inherits ComponentBasedConverter
    ''' <summary>
    ''' The registered name matches the CLR property Units, which reads and writes through this
    ''' field.
    ''' </summary>
    Public Shared Property dpUnits As DependencyProperty = DependencyProperty.Register(NameOf(Units), GetType(String), GetType(PressureConverter))
    Public Property Units As String
        Get
            Return GetValue(dpUnits)
        End Get
        Set(value As String)
            SetValue(dpUnits, value)
        End Set
    End Property

    Public Overrides Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Dim vtype = value.GetType
        If vtype Is GetType(TimeSpan) Then
            Return value.ToString
        End If
        Dim sVal As Single = value
        If parameter IsNot Nothing Then
            If parameter = "Ramp" And (sVal = 0 Or Single.IsInfinity(sVal)) Then Return "MAX"
            If parameter = "Raw" Then
                ' Nonzero values between -0.1 and 0.1 use scientific notation, for example 0.05
                ' becomes "5.00E-2"; zero falls through to the normal path.
                If (sVal < 0.1 And sVal > -0.1) And sVal <> 0 Then
                    Return sVal.ToString("0.00E+0")
                End If

                Dim tmp = UnitConverter.FormatSF(sVal, 3, False)
                Return tmp.ToString
            End If
        End If
        If Units = "alt.(ft)" Then
            ' Altitudes of ±1000 or more are scaled to thousands with a K suffix, using 2 decimals
            ' below 10, 1 below 100 and none above. For example, 2500 gives 2.5, shown as "2.50K".
            If sVal >= 1000 Or sVal <= -1000 Then
                sVal /= 1000
                Dim sVK = UnitConverter.FormatSF(sVal, 3, False)

                If Math.Abs(sVK) < 10 Then
                    Return sVK.ToString("0.00") & "K"
                ElseIf Math.Abs(sVK) < 100 Then
                    Return sVK.ToString("0.0") & "K"
                Else
                    Return sVK.ToString & "K"
                End If
            End If

            Dim tmp = UnitConverter.FormatSF(sVal, 2, False)
            Return tmp.ToString("##0")
        Else
            If (sVal < 0.1 And sVal > -0.1) And sVal <> 0 Then
                Return sVal.ToString("0.00E+0")
            End If

            Dim tmp = UnitConverter.FormatSF(sVal, 3, False)
            ' The FormatSF result is turned back into a Single through its string form so the
            ' decimal ladder below can format it.
            Dim tmpSingle As Single = tmp.ToString
            ' Below 1 shows 3 decimals, below 10 shows 2, below 100 shows 1. For example, 0.5
            ' becomes "0.500" and 42 becomes "42.0".
            If Math.Abs(tmpSingle) < 1 Then
                Return tmpSingle.ToString("0.000")
            ElseIf Math.Abs(tmpSingle) < 10 Then
                Return tmpSingle.ToString("0.00")
            ElseIf Math.Abs(tmpSingle) < 100 Then
                Return tmpSingle.ToString("0.0")
            Else
                Return tmpSingle.ToString
            End If
        End If
    End Function

    Public Overrides Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Return Single.Parse(CStr(value))
    End Function

    Public Overrides Function Clone() As ComponentBasedConverter
        Return New PressureConverter With {.Units = Units}
    End Function
End Class
