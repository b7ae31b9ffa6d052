Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports SocketIPC

' Usage: SocketIPCExample <config file> <Netsim|Navigator|SDM> <port> <message>
' The listener here stands in for the receiving application.
Module Program
    Sub Main(args As String())
        ' Parsing ignores case, so "sdm" and "SDM" both work. An unknown name throws here, before
        ' the configuration file is touched.
        Dim appType = CType([Enum].Parse(GetType(ConfigurationFile.ApplicationType), args(1), True), ConfigurationFile.ApplicationType)
        Dim config As New ConfigurationFile(args(0))
        AddHandler config.ConfigurationFileError, Sub(message) Console.WriteLine("ConfigurationFileError: " & message)
        config.SaveListeningPort(CInt(args(2)), appType)
        ' The port is read back from the file rather than taken from args(2), so the printed value
        ' and the listener both reflect what the file actually holds.
        Dim port = config.GetListeningPort(appType)
        Console.WriteLine("port read back: " & port)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim client As New Client()
        AddHandler client.ClientError, Sub(message) Console.WriteLine("ClientError: " & message)

        Console.WriteLine("PokeServer: " & client.PokeServer(port))
        ' This accepts and drops the connection that PokeServer left queued. Without it, the
        ' receive task below would take that empty connection instead of the one carrying the
        ' message.
        listener.AcceptTcpClient().Close()

        ' The reader starts on its own task before sending. ReadToEnd returns only once the client
        ' closes its side, and received.Result blocks until then.
        Dim received = Threading.Tasks.Task.Run(
            Function()
                Using connection = listener.AcceptTcpClient(), reader As New StreamReader(connection.GetStream(), Text.Encoding.ASCII)
                    Return reader.ReadToEnd()
                End Using
            End Function)
        client.SendMessageToServer(args(3), port)
        Console.WriteLine("received: " & received.Result)
        listener.Stop()
    End Sub
End Module
