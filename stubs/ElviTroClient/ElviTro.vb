' Stand-in for the ElviTro client, which can't be had here. Started as "ElviTro.exe -d <ip> <port>",
' it connects to the simulator, sends each line of its standard input as one request, prints each
' reply line, and exits with 0 at the end of its input.
Imports System.IO
Imports System.Net.Sockets

Module ElviTro

    Function Main(args As String()) As Integer
        Dim addressIndex As Integer = Array.IndexOf(args, "-d") + 1
        Using client As New TcpClient(args(addressIndex), Integer.Parse(args(addressIndex + 1)))
            Dim encoding As New Text.UTF8Encoding(False)
            Dim reader As New StreamReader(client.GetStream(), encoding)
            Dim writer As New StreamWriter(client.GetStream(), encoding) With {.AutoFlush = True, .NewLine = vbLf}
            Dim request As String = Console.ReadLine()
            While request IsNot Nothing
                writer.WriteLine(request)
                Console.WriteLine(reader.ReadLine())
                request = Console.ReadLine()
            End While
        End Using
        Return 0
    End Function

End Module
