''' <summary>
''' Request handler that ignores its data and always answers '0'.
''' </summary>
Public Class RP_FactoryReset
Implements IResponseProcessor

Public Function ProcessDataString(ByVal data As String) As String Implements IResponseProcessor.ProcessDataString
Return "0"
End Function
End Class
