''' <summary>
''' The base Update does nothing; subclasses override it and drive Target.
''' </summary>
Public Class ATogglableDevice
    Implements ILogicComponent
    ''' <summary>
    ''' The device that is injested by this Togglable Device wrapper
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Target As Device

    Public Overridable Sub Update(Optional param As Object = Nothing) Implements ILogicComponent.Update

    End Sub
End Class
