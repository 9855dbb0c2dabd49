Imports NorsaRo.PLCDefinitions
Imports Xunit

''' <summary>
''' Drives ON_OFF, GET_CONFIG and GET_STATUS through Simulator.Request and reads the tagged words of
''' each reply.
''' </summary>
Public Class StatusTests

    ''' <summary>
    ''' The number that follows "tag:" in a reply.
    ''' </summary>
    Public Shared Function Word(reply As String, tag As String) As UInteger
        ' Example: Word("1:0|2:0|5:1|", "5") finds "5:1" and returns 1. The colon keeps tag "5"
        ' from matching "50:"; First throws if no field carries the tag.
        Return UInteger.Parse(reply.Split("|"c).First(Function(s) s.StartsWith(tag & ":")).Substring(tag.Length + 1))
    End Function

    <Fact>
    Public Sub PowerOnAndOffThroughOnOffAndGetStatus()
        Simulator.Start()
        Dim power = Simulator.AddButton(CONTROLSDEFINITIONS.POWER_ON, "POWER")

        ' The first word of ON_OFF holds bits to switch on and the second bits to switch off; 1 is
        ' POWER_ON.
        Assert.Equal("0", Request(PLCREQUESTTYPE.ON_OFF, "5:1|5:0"))
        Assert.True(power.IsOn)
        Assert.True(GlobalDataManager.SystemOn)
        Dim status = Request(PLCREQUESTTYPE.GET_STATUS)
        Assert.Contains("|3:", status)
        Assert.Equal(1UI, Word(status, "5") And 1UI)
        ' The eighth field of the reply is expected to start with "1".
        Assert.Equal("1", status.Split("|"c)(7).Split(";"c)(0))

        ' Bit 1 now sits in the off word, and SystemOn is expected to follow POWER_ON down.
        Request(PLCREQUESTTYPE.ON_OFF, "5:0|5:1")
        Assert.False(power.IsOn)
        Assert.False(GlobalDataManager.SystemOn)
        status = Request(PLCREQUESTTYPE.GET_STATUS)
        ' The first status after power-off still carries the device group 3.
        Assert.Contains("|3:", status)
        Assert.Equal(0UI, Word(status, "5") And 1UI)
        status = Request(PLCREQUESTTYPE.GET_STATUS)
        ' The next status is expected to hold only groups 1, 2 and 5, with the control word taken
        ' from the reply itself.
        Assert.Equal($"1:0|2:0|5:{Word(status, "5")}|", status)
    End Sub

    <Fact>
    Public Sub DeviceTitlesAndValuesStandInItsSlot()
        Simulator.Start()
        ' COMPRESSOR is &H80; of the configured device bits, five lie below it.
        Dim compressor As New Device(DEVICEDEFINITIONS.COMPRESSOR, "COMPRESSOR", {"Tank Pressure (psi)"}, {"125"})
        GlobalDataManager.AddDevice(DEVICEDEFINITIONS.COMPRESSOR, compressor)

        Dim config = Request(PLCREQUESTTYPE.GET_CONFIG).Split("|"c)
        ' DeviceConfig is concatenated as its decimal value, so the first field reads "3:" and
        ' that number.
        Assert.Equal("3:" & DeviceConfig, config(0))
        ' The titles field keeps one ";"-separated slot per configured bit, so the compressor's
        ' title lands in slot 5.
        Assert.Equal("Tank Pressure (psi)", config(1).Split(";"c)(5))

        compressor.IsOn = True
        compressor.DeviceProperties(0).PropertyValue = "120"
        ' SystemOn is raised only for this request and dropped straight after, so later tests
        ' start with the system off.
        GlobalDataManager.SystemOn = True
        Dim status = Request(PLCREQUESTTYPE.GET_STATUS)
        GlobalDataManager.SystemOn = False
        Assert.Equal(CUInt(DEVICEDEFINITIONS.COMPRESSOR), Word(status, "3") And CUInt(DEVICEDEFINITIONS.COMPRESSOR))
        ' Field 3 holds the device values in the same slots, and shows the property value changed
        ' to "120".
        Assert.Equal("120", status.Split("|"c)(3).Split(";"c)(5))

        compressor.IsOn = False
        ' Switching the device off clears its bit in the device word of the next status.
        Assert.Equal(0UI, Word(Request(PLCREQUESTTYPE.GET_STATUS), "3") And CUInt(DEVICEDEFINITIONS.COMPRESSOR))
    End Sub

    <Fact>
    Public Sub OffForPowerTurnsEveryButtonOff()
        Simulator.Start()
        Dim aux2 = Simulator.AddButton(CONTROLSDEFINITIONS.AUX_2, "AUX 2")
        Dim purge = Simulator.AddButton(CONTROLSDEFINITIONS.PURGE_BUTTON, "PURGE")

        ' AUX_2 (&H200) and PURGE_BUTTON (&H80) go in one on word: "5:640|5:0".
        Request(PLCREQUESTTYPE.ON_OFF, $"5:{CUInt(CONTROLSDEFINITIONS.AUX_2) Or CUInt(CONTROLSDEFINITIONS.PURGE_BUTTON)}|5:0")
        Assert.True(aux2.IsOn And purge.IsOn)
        ' An off word holding only PURGE_BUTTON leaves AUX_2 on.
        Request(PLCREQUESTTYPE.ON_OFF, $"5:0|5:{CUInt(CONTROLSDEFINITIONS.PURGE_BUTTON)}")
        Assert.True(aux2.IsOn)
        Assert.False(purge.IsOn)
        ' Only POWER_ON is in the off word, yet AUX_2 is expected to go off with it.
        Request(PLCREQUESTTYPE.ON_OFF, "5:0|5:1")
        Assert.False(aux2.IsOn)
    End Sub

End Class
