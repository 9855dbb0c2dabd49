Imports System.ComponentModel

''' <summary>
''' An abstract base implementation of the hardware component derived classes. This is a more aggressive/actionable
''' interface of the Leaf class to be utilized for generation within the GlobalDataManager.
'''
''' This interface is not meant to contain any higher level logic (e.g. Setpoint soaking, % change detection, etc)
''' beyond the sort of common write-behind actions.
''' </summary>
Public MustInherit Class AHardwareComponent
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The identifier that lets host applications determine
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ComponentIdentifer As HardwareComponentIdentifier

    ''' <summary>
    ''' Implementation icing for INotifyPropertyChanged
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Method of mass propagation (generally used to make a previously computed value known to various conduits)
    ''' </summary>
    ''' <param name="val">The propagation value being distributed</param>
    ''' <remarks></remarks>
    Protected Overridable Sub PropChanged(ByVal val As String)
        ' RaiseEvent runs every handler, such as WPF bindings, synchronously before this returns,
        ' and does nothing when there are no subscribers.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(val))
    End Sub

    ''' <summary>
    ''' Method of mass propagation (generally used to make a previously computed value known to various conduits)
    ''' </summary>
    ''' <param name="args">a pre-packaged set of propagation argumetns used either for performance or clarity</param>
    ''' <remarks></remarks>
    Protected Overridable Sub PropChanged(ByVal args As System.ComponentModel.PropertyChangedEventArgs)
        ' This overload lets a caller reuse one prepared args object across many raises.
        RaiseEvent PropertyChanged(Me, args)
    End Sub

    Public Sub New(ByVal identifier As HardwareComponentIdentifier)
        ' The identifier is fixed here for the component's lifetime; the property is read-only.
        ComponentIdentifer = identifier
    End Sub
End Class
