' Handles control configuration requests shaped like 'x:<controlId>|<data>' by raising events that
' subscribers answer through a ByRef string. An empty data part raises OnQueryControl, and any
' other data raises OnSetControl. The reply is '5:<id>|' followed by whatever the handlers left in
' the string, which is empty on a query that no handler answers.
Imports System.Math
Public Class RP_ControlConfig
    Implements IResponseProcessor

    Public Event OnQueryControl(ByVal controlID As PLCDefinitions.CONTROLSDEFINITIONS, ByRef spData As String)
    Public Event OnSetControl(ByVal controlID As PLCDefinitions.CONTROLSDEFINITIONS, ByRef spData As String)
    Public Function ProcessDataString(ByVal data As String) As String Implements IResponseProcessor.ProcessDataString

        Dim dataSegments = data.Split("|")
        Dim cID As PLCDefinitions.CONTROLSDEFINITIONS = UInteger.Parse(dataSegments(0).Split(":")(1))

        Dim strData As String = String.Empty
        If (dataSegments(1) = String.Empty) Then
            strData = String.Empty
            RaiseEvent OnQueryControl(cID, strData)
        Else
            strData = dataSegments(1)
            RaiseEvent OnSetControl(cID, strData)
        End If

        Dim cIndex As UInteger = cID


        Return String.Format("5:{0}|{1}", cIndex, strData)

    End Function
End Class
