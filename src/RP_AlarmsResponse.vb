' Answers alarm-limit requests shaped like 'x:<index><C|R>|<values>' for a controller or a
' readout. The header's last character picks the settings group and the digits before it give the
' index. An empty value part is a query. Four comma-separated invariant-culture numbers set
' MaxWarning, MaxAlarm, MinWarning and MinAlarm, in that order, and save them. Any other type
' letter leaves limits as Nothing, and the reply is '0'.
Imports System.Linq
Public Class RP_AlarmsResponse
    Implements IResponseProcessor

    Public Function ProcessDataString(ByVal request As String) As String Implements IResponseProcessor.ProcessDataString

        Dim requestSplit() As String = request.Split("|")
        Dim requestHeader() As String = Split(requestSplit(0), ":")


        ' Example: the header 'x:3R' gives index 3 and type letter R, which selects readout 3.
        Dim ctrlrIndex As UInteger = UInteger.Parse(requestHeader(1).Substring(0, requestHeader(1).Length - 1))
        Dim typeLetter As Char = requestHeader(1).Last
        Dim response As String
        Dim limits As SettingsAlarmLimits = Nothing
        Select Case typeLetter
            Case "C"c
                limits = GlobalControllerSettings.GetControllerSetting(ctrlrIndex).AlarmLimits
            Case "R"c
                limits = GlobalReadoutSettings.GetReadoutSetting(ctrlrIndex).AlarmLimits
        End Select

        If limits IsNot Nothing Then
            ' A request with no '|', or with more than one, is handled as a query and changes
            ' nothing.
            If requestSplit.Length = 2 AndAlso requestSplit(1) <> String.Empty Then

                Dim ValueData() As String = requestSplit(1).Split(",")

                limits.MaxWarning = Single.Parse(ValueData(0), Globalization.CultureInfo.InvariantCulture)
                limits.MaxAlarm = Single.Parse(ValueData(1), Globalization.CultureInfo.InvariantCulture)
                limits.MinWarning = Single.Parse(ValueData(2), Globalization.CultureInfo.InvariantCulture)
                limits.MinAlarm = Single.Parse(ValueData(3), Globalization.CultureInfo.InvariantCulture)

                limits.Save()

            End If
            ' Query and set both echo the current limits, in the same order the set reads
            ' them, in the invariant culture as the set reads them.
            response = String.Format(Globalization.CultureInfo.InvariantCulture, "7:{0}{1}|{2},{3},{4},{5}", ctrlrIndex, typeLetter, limits.MaxWarning, limits.MaxAlarm, limits.MinWarning, limits.MinAlarm)

        Else
            response = "0"
        End If

        Return response
    End Function
End Class
