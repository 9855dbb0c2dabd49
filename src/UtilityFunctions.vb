Imports System.Windows
Imports System.Windows.Data

Module UtilityFunctions

    ''' <summary>
    ''' Creates a Binding and sets its DataContext to the inputed source.
    ''' </summary>
    ''' <param name="sourceObject">The Object to use as the binding source</param>
    ''' <param name="sourceDP">The sourceObjectsDependencyProperty we wish to
    ''' bind to</param>
    ''' <param name="target">The Targeted object</param>
    ''' <param name="targetProperty">The DependencyProperty we wish to bind to</param>
    ''' <remarks> there are are a number of optional parameters,
    ''' Mode, Converter, Target Application Element, ect 
    ''' If this becomes unweildy I'll add another method</remarks>
    Public Sub BuildAndSetBinding(sourceObject As DependencyObject,
                                    sourceDP As DependencyProperty,
                                    target As DependencyObject,
                                    targetProperty As DependencyProperty,
                                    Optional mode As BindingMode = BindingMode.Default,
                                    Optional converter As IValueConverter = Nothing,
                                      Optional delay As Integer = 0)

        ' Make a binding to the Dependency Property
        ' The path is the property's registered name, resolved against sourceObject.
        Dim b As Binding = New Binding(sourceDP.Name)
        b.Source = sourceObject
        ' BindingMode.Default takes the mode from the target property's metadata.
        b.Mode = mode
        b.Converter = converter
        ' Delay is in milliseconds and holds back only updates from the target to the source.
        b.Delay = delay

        ' Set the Binding to the Target object
        BindingOperations.SetBinding(target, targetProperty, b)

    End Sub

    ''' <summary>
    ''' Binds to a property named by a string on any object; updates then reach the target only if
    ''' that object raises its own change notifications.
    ''' </summary>
    Public Sub BuildAndSetBinding_NoDep(sourceObject As Object,
                                       sourceDP As String,
                                       target As DependencyObject,
                                       targetProperty As DependencyProperty,
                                       Optional mode As BindingMode = BindingMode.Default,
                                       Optional converter As IValueConverter = Nothing,
                                       Optional delay As Integer = 0)

        ' Make a binding to the Dependency Property
        Dim b As Binding = New Binding(sourceDP)
        b.Source = sourceObject
        b.Mode = mode
        b.Converter = converter
        b.Delay = delay

        ' Set the Binding to the Target object
        BindingOperations.SetBinding(target, targetProperty, b)

    End Sub


End Module
