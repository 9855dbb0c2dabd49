' Multi-value converter that lets a binding choose its IValueConverter at run time. The first
' bound value is the data and the second is the converter to apply, and target type, parameter and
' culture are passed through unchanged. It works one way only.
Imports System.Globalization
Imports System.Windows.Data

Public Class DisplayConverterWrapper
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' At least two values are required; the order is data first, then converter.
        Dim val = values(0)
        Dim conv = values(1)
        ' While the converter source is unresolved WPF passes UnsetValue, which is no converter.
        If TypeOf conv IsNot IValueConverter Then Return Windows.DependencyProperty.UnsetValue
        Return CType(conv, IValueConverter).Convert(val, targetType, parameter, culture)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
