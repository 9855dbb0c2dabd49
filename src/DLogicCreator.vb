''' <summary>
''' Builds the logic that drives one device once that device exists.
''' </summary>
Public Interface DLogicCreator
    Property Device As Device
    Function Create() As ATogglableDevice
End Interface
