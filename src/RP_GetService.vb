''' <summary>
''' Request handler that ignores its input and answers '7:' followed by ServiceFlags in decimal.
''' </summary>
Public Class RP_GetService
    Implements IResponseProcessor

    Public Property ServiceFlags As UInteger

    Public Function ProcessDataString(ByVal data As String) As String Implements IResponseProcessor.ProcessDataString
        Return String.Format("7:{0}", ServiceFlags.ToString())
    End Function
End Class
