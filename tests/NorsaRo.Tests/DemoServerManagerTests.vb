Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports NorsaRo.PLCDefinitions
Imports Xunit

''' <summary>
''' Exercises the server two ways: over a real loopback socket with the queue drained by hand, and
''' by PushDebugRequest called directly.
''' </summary>
Public Class DemoServerManagerTests

    ''' <summary>
    ''' Runs the queued requests, as the main loop does, until the reply arrives.
    ''' </summary>
    Private Function Answer(client As TcpClient, reader As StreamReader) As String
        ' Bounds the polling to five seconds, so a reply that never comes stops the draining loop.
        Dim deadline = Now.AddSeconds(5)
        ' The server's read thread only queues lines, so no reply comes until RequestUpdate runs;
        ' the test plays the main loop until bytes arrive.
        While client.Available = 0 AndAlso Now < deadline
            DemoServerManager.RequestUpdate()
            Thread.Sleep(10)
        End While
        Return reader.ReadLine()
    End Function

    <Fact>
    Public Sub ClientRoundTripOnLoopback()
        Simulator.Start()
        Dim aux1 = Simulator.AddButton(CONTROLSDEFINITIONS.AUX_1, "AUX 1")
        ' Port 0 asks the system for a free port; StartConnection writes it back into config,
        ' which Connect then uses.
        Dim config As New DemoServerManager.TCPConfig With {.IPAddress = Net.IPAddress.Loopback, .Port = 0}
        DemoServerManager.StartConnection(config)
        Try
            Using client As New TcpClient()
                client.Connect(config.IPAddress, config.Port)
                Dim reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}

                ' AUX_1 is &H100, so the line is "ON_OFF 5:256|5:0"; the server is expected to
                ' reply "0".
                writer.WriteLine($"ON_OFF 5:{CUInt(CONTROLSDEFINITIONS.AUX_1)}|5:0")
                Assert.Equal("0", Answer(client, reader))
                Assert.True(aux1.IsOn)

                ' Sends the type as the number "2" and ends it with a carriage return, checking
                ' that PushDebugRequest trims the CR and that Enum.TryParse accepts numbers.
                writer.WriteLine(CUInt(PLCREQUESTTYPE.GET_STATUS) & vbCr)
                Dim controls = StatusTests.Word(Answer(client, reader), "5")
                Assert.Equal(CUInt(CONTROLSDEFINITIONS.AUX_1), controls And CUInt(CONTROLSDEFINITIONS.AUX_1))
                ' AUX_1 is &H100; CHAMBER_LIGHT_BUTTON is left out below it, so its slot is 7.
                Assert.Equal("1", CType(GlobalDataManager.GlobalProcessors(PLCREQUESTTYPE.GET_STATUS), RP_SystemStatus).ControlsValues(7))
            End Using
        Finally
            DemoServerManager.EndConnection()
            ' The second call finds Listener Nothing and Clients empty, showing a repeated
            ' shutdown does no harm.
            DemoServerManager.EndConnection()
        End Try
    End Sub

    <Fact>
    Public Sub DebugRequestsReportWhatFails()
        Simulator.Start()
        Dim response As String = Nothing
        ' With no space in the line the split gives one part, so the processor receives
        ' String.Empty.
        Assert.True(DemoServerManager.PushDebugRequest("GET_SERVICE_INFO", response))
        Assert.Equal("7:0", response)
        Assert.True(DemoServerManager.PushDebugRequest("CONTROL_CONFIG 5:1024|", response))
        Assert.Equal("5:1024|", response)

        ' SELF_TEST is not a PLCREQUESTTYPE name, so TryParse fails and the error message quotes
        ' it.
        Assert.False(DemoServerManager.PushDebugRequest("SELF_TEST 1", response))
        Assert.Contains("SELF_TEST", response)
        ' ON_OFF parses and is registered, so False here can only come from its processor throwing
        ' on an empty payload.
        Assert.False(DemoServerManager.PushDebugRequest("ON_OFF", response))
        Assert.NotEmpty(response)
    End Sub

End Class
