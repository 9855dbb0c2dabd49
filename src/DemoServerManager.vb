Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports NorsaRo.PLCDefinitions

''' <summary>
''' The simulator's own server. The client connects over TCP and sends UTF-8 lines of the form
''' "TYPE payload", where TYPE is a PLCREQUESTTYPE name or number; each reply is one line.
''' Network requests are only queued here: processors run on the thread that calls RequestUpdate
''' or PushDebugRequest, since they change objects that WPF bindings follow.
''' </summary>
Public Module DemoServerManager

    Public Class TCPConfig
        Public Property IPAddress As IPAddress
        ''' <summary>
        ''' 0 lets the system pick a port; StartConnection writes back the port it got.
        ''' </summary>
        Public Property Port As Integer
    End Class

    Private Processors As New Dictionary(Of PLCREQUESTTYPE, IResponseProcessor)
    Private Listener As TcpListener
    Private Clients As New List(Of TcpClient)
    Private PendingRequests As New ConcurrentQueue(Of KeyValuePair(Of String, StreamWriter))

    Public Sub RegisterProcess(type As PLCREQUESTTYPE, processor As IResponseProcessor)
        Processors.Add(type, processor)
    End Sub

    Public Sub StartConnection(config As TCPConfig)
        Listener = New TcpListener(config.IPAddress, config.Port)
        Listener.Start()
        config.Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim acceptThread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptThread.Start(Listener)
    End Sub

    Private Sub AcceptClients(server As Object)
        Try
            Do
                Dim client As TcpClient = CType(server, TcpListener).AcceptTcpClient()
                SyncLock Clients
                    Clients.Add(client)
                End SyncLock
                Dim readThread As New Thread(AddressOf ReadRequests) With {.IsBackground = True}
                readThread.Start(client)
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub ReadRequests(clientObject As Object)
        Dim client As TcpClient = clientObject
        Try
            Dim encoding As New Text.UTF8Encoding(False)
            Dim reader As New StreamReader(client.GetStream(), encoding)
            Dim writer As New StreamWriter(client.GetStream(), encoding) With {.AutoFlush = True, .NewLine = vbLf}
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing
                PendingRequests.Enqueue(New KeyValuePair(Of String, StreamWriter)(line, writer))
                line = reader.ReadLine()
            End While
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            ' The connection was closed.
        End Try
        SyncLock Clients
            Clients.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    ''' <summary>
    ''' Runs the queued network requests in order and writes each reply to the client that sent it.
    ''' </summary>
    Public Sub RequestUpdate()
        Dim request As KeyValuePair(Of String, StreamWriter) = Nothing
        While PendingRequests.TryDequeue(request)
            Dim response As String = Nothing
            PushDebugRequest(request.Key, response)
            Try
                request.Value.WriteLine(response)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                ' The client left before its reply.
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Runs one request line at once. An unknown type, or a processor that throws, puts the error's
    ''' message into response and returns False.
    ''' </summary>
    Public Function PushDebugRequest(request As String, ByRef response As String) As Boolean
        Try
            Dim parts As String() = request.TrimEnd(ChrW(13)).Split(New Char() {" "c}, 2)
            Dim type As PLCREQUESTTYPE
            If Not [Enum].TryParse(parts(0), type) OrElse Not Processors.ContainsKey(type) Then
                Throw New ArgumentException($"Unknown request type ""{parts(0)}"".")
            End If
            response = Processors(type).ProcessDataString(If(parts.Length > 1, parts(1), String.Empty))
            Return True
        Catch ex As Exception
            response = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops listening and closes the clients; nothing happens when nothing is open.
    ''' </summary>
    Public Sub EndConnection()
        Listener?.Stop()
        Listener = Nothing
        SyncLock Clients
            For Each client In Clients
                client.Close()
            Next
            Clients.Clear()
        End SyncLock
    End Sub

End Module
