''' <summary>
''' A piece of simulation logic that the main loop runs once a frame.
''' </summary>
Public Interface ILogicComponent
    Sub Update(Optional param As Object = Nothing)
End Interface
