''' <summary>
''' Request handler that accepts any data and answers with an empty string.
''' </summary>
Public Class RP_Lockout
Implements IResponseProcessor

Public Function ProcessDataString(ByVal data As String) As String Implements IResponseProcessor.ProcessDataString
Return String.Empty
End Function
End Class
