' Formats heating readings for display. TimeSpan values use their default text, numbers get one
' decimal, and a "Ramp" value of zero or infinity shows as "MAX". ConvertBack parses the text back
' into a Single.
Imports System.Globalization
Imports System.Windows

Public Class HeatingConverter
    Inherits ComponentBasedConverter
    Public Overrides Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Dim vtype = value.GetType
        If vtype Is GetType(TimeSpan) Then
            Return value.ToString
        End If
        ' Implicit conversion from Object; a value that is not numeric throws here.
        Dim sVal As Single = value
        If parameter IsNot Nothing Then
            ' Zero or infinite ramp values both display as "MAX", for example 0 becomes "MAX".
            If parameter = "Ramp" And (sVal = 0 Or Single.IsInfinity(sVal)) Then Return "MAX"
            If parameter = "Raw" Then
                Return sVal.ToString("F1")
            End If
        End If
        Return sVal.ToString("F1")
    End Function

    Public Overrides Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Return Single.Parse(CStr(value))
    End Function

    ''' <summary>
    ''' The converter holds no state, so a new instance is a complete copy.
    ''' </summary>
    Public Overrides Function Clone() As ComponentBasedConverter
        Return New HeatingConverter
    End Function
End Class
