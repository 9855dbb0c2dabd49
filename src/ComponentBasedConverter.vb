' Abstract base for WPF value converters that are also DependencyObjects, so subclasses can expose
' bindable dependency properties; each must supply Convert, ConvertBack and a Clone returning a
' new converter.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public MustInherit Class ComponentBasedConverter
    Inherits DependencyObject
    Implements IValueConverter
    Public MustOverride Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

    Public MustOverride Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

    Public MustOverride Function Clone() As ComponentBasedConverter
End Class
