''' <summary>
''' Answers one type of client request: takes the request's payload and returns the reply.
''' </summary>
Public Interface IResponseProcessor
    Function ProcessDataString(data As String) As String
End Interface
