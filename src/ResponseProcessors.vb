' Builds reply strings as pipe-separated sections, each tagged "n:", with lists joined by
' semicolons. RP_GetConfig and RP_SystemStatus ignore the request text and format their stored
' properties. RP_OnOff parses two bit masks from the request and raises one event for each set
' bit.
Imports NorsaRo.PLCDefinitions

''' <summary>
''' For DeviceConfig 7 with properties a and b, the reply begins "3:7|a;b|4:". Both arrays must be
''' set, since String.Join rejects null.
''' </summary>
Public Class RP_GetConfig
    Implements IResponseProcessor

    Private responseString As String
    Public Property DeviceConfig As UInt32
    Public Property DeviceProperties As String()
    Public Property ReadoutConfig As UInt32
    Public Property ControllerConfig As UInt32
    Public Property ControllerArgs As String()

    Public Sub New(dConfig As UInt32, dProperties As String(), rConfig As UInt32, cConfig As UInt32, cProperties As String())
        DeviceConfig = dConfig
        DeviceProperties = dProperties
        ReadoutConfig = rConfig
        ControllerConfig = cConfig
        ControllerArgs = cProperties
    End Sub

    Function ProcessDataString(data As String) As String Implements IResponseProcessor.ProcessDataString
         Return $"3:{DeviceConfig.ToString()}|{String.Join(";", DeviceProperties)}|4:{ReadoutConfig.ToString()}|5:{ControllerConfig.ToString()}|{String.Join(";", ControllerArgs)}"
    End Function
End Class
Public Class RP_SystemStatus
    Implements IResponseProcessor

    Private responseString As String

    Public Property Warnings As UInt32 = 0
    Public Property Failures As UInt32 = 0

    Public Property Devices As UInt32
    Public Property DevicePropertyValues As String()

    Public Property Gauges As UInt32
    Public Property GaugeValues As String()

    Public Property Controls As UInt32
    Public Property ControlsValues As String()

    Public Property SPChanged As UInt32 = 0
    Private Property LastOn As Boolean = False
    ''' <summary>
    ''' A full report is sent while the system is on and once more on the first call after it turns
    ''' off. After that, only sections 1, 2 and 5 are sent.
    ''' </summary>
    Function ProcessDataString(data As String) As String Implements IResponseProcessor.ProcessDataString
        If GlobalDataManager.SystemOn Then
            LastOn = True
            Return $"1:{Warnings.ToString()}|2:{Failures.ToString()}|3:{Devices.ToString()}|{String.Join(";", DevicePropertyValues)}|4:{Gauges.ToString()}|{String.Join(";", GaugeValues)}|5:{Controls.ToString()}|{String.Join(";", ControlsValues)}|6:{SPChanged.ToString()}"
        ElseIf (LastOn) Then
            LastOn = False
            Return $"1:{Warnings.ToString()}|2:{Failures.ToString()}|3:{Devices.ToString()}|{String.Join(";", DevicePropertyValues)}|4:{Gauges.ToString()}|{String.Join(";", GaugeValues)}|5:{Controls.ToString()}|{String.Join(";", ControlsValues)}|6:{SPChanged.ToString()}"
        Else
            Return $"1:{Warnings.ToString()}|2:{Failures.ToString()}|5:{Controls.ToString()}|"
        End If
    End Function
End Class
Public Class RP_OnOff
    Implements IResponseProcessor

    Public Event OnEvent(data As CONTROLSDEFINITIONS)
    Public Event OffEvent(data As CONTROLSDEFINITIONS)

    ''' <summary>
    ''' Expects "tag:onMask|tag:offMask" and throws on missing separators or non-numeric masks. An
    ''' on mask of 5 raises OnEvent for 1 and then for 4.
    ''' </summary>
    Public Function ProcessDataString(data As String) As String Implements IResponseProcessor.ProcessDataString
        Dim dataArray As String() = data.Split("|")
        Dim tempN As UInt32 = UInt32.Parse(dataArray(0).Split(":")(1))
        Dim tempMask As UInt32 = 1
        Dim numBits As UInt32 = 0
        While tempMask <> 0
            numBits = tempN And tempMask
            If numBits Then
                RaiseEvent OnEvent(CType(numBits, CONTROLSDEFINITIONS))
            End If
            ' The shift drops the top bit, so the loop ends after 32 passes.
            tempMask <<= 1
        End While


        tempN = UInt32.Parse(dataArray(1).Split(":")(1))
        tempMask = 1
        numBits = 0
        While tempMask <> 0
            numBits = tempN And tempMask
            If numBits Then
                RaiseEvent OffEvent(CType(numBits, CONTROLSDEFINITIONS))
            End If

            tempMask <<= 1
        End While
        Return "0"
    End Function
End Class
