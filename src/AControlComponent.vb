''' <summary>
''' Base for on/off controls. Setting IsOn to a new value first asks the overridable TryToggleState.
''' Only an accepted change is stored and announced as an IsOn change through the inherited
''' PropChanged.
''' </summary>
Public MustInherit Class AControlComponent
    Inherits AHardwareComponent

    Private _isOn As Boolean = False

    Public ReadOnly Property HardwareType As PLCDefinitions.PLCHARDWARETYPE
        Get
            Return PLCDefinitions.PLCHARDWARETYPE.CONTROLS
        End Get
    End Property

    Public ReadOnly Property UniqueId As PLCDefinitions.CONTROLSDEFINITIONS
        Get
            Return CType(ComponentIdentifer.UniqueID, PLCDefinitions.CONTROLSDEFINITIONS)
        End Get
    End Property

    Public Overridable Property IsOn As Boolean
        Get
            Return _isOn
        End Get
        Set(value As Boolean)
            If value <> _isOn Then
                If TryToggleState(value) Then
                    _isOn = value
                    PropChanged("IsOn")
                End If
            End If
        End Set
    End Property

    Protected Overridable Function TryToggleState(ByVal val As Boolean) As Boolean
        ' Acceptance here equals the requested value. A switch to True is accepted, and a switch
        ' to False is refused unless a subclass overrides this.
        Return val
    End Function

    Public Sub New(ByVal identifier As HardwareComponentIdentifier)
        MyBase.New(identifier)
    End Sub
End Class
