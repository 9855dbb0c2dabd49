''' <summary>
''' Answers '7:' followed by the input text between its first and second colons.
''' </summary>
Public Class RP_ResetService
    Implements IResponseProcessor

    Public Function ProcessDataString(ByVal data As String) As String Implements IResponseProcessor.ProcessDataString
        Return String.Format("7:{0}", data.Split(":")(1))
    End Function
End Class
