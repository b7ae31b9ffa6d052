Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports SocketIPC
Imports Xunit

''' <summary>
''' Each test uses its own loopback listener on a port the system picks, so tests never depend on a
''' fixed port being free.
''' </summary>
Public Class ClientTests
    ' Plays the receiving application: accepts one connection and reads it to the end.
    Private Shared Function Receive(listener As TcpListener) As Threading.Tasks.Task(Of Byte())
        ' This runs on the thread pool so the test thread can send at the same time. CopyTo ends
        ' only when the sender closes its side, so the array holds the whole message.
        Return Threading.Tasks.Task.Run(
            Function()
                Using connection = listener.AcceptTcpClient(), buffer As New MemoryStream()
                    connection.GetStream().CopyTo(buffer)
                    Return buffer.ToArray()
                End Using
            End Function)
    End Function

    Private Shared Function Listen(ByRef port As Integer) As TcpListener
        ' Port 0 asks the system for a free port. The chosen port is known only after Start and is
        ' handed back through the ByRef parameter.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Return listener
    End Function

    <Fact>
    Public Sub PokeServerTellsWhetherSomethingListens()
        Dim port As Integer
        Dim listener = Listen(port)
        Try
            Assert.True(New Client().PokeServer(port))
        Finally
            listener.Stop()
        End Try
        ' Once the listener is stopped, the port refuses connections, so the same call must now
        ' report False.
        Assert.False(New Client().PokeServer(port))
    End Sub

    <Fact>
    Public Sub SendMessageAndBytesReachTheListener()
        Dim port As Integer
        Dim listener = Listen(port)
        Dim errors As New List(Of String)
        Dim client As New Client()
        AddHandler client.ClientError, Sub(message) errors.Add(message)
        Try
            Dim received = Receive(listener)
            client.SendMessageToServer("hello", port)
            Assert.Equal(Text.Encoding.ASCII.GetBytes("hello"), received.Result)

            Dim bytes() As Byte = {0, 1, 200, 255}
            received = Receive(listener)
            client.SendBytesToServer(bytes, port)
            Assert.Equal(bytes, received.Result)
            Assert.Empty(errors)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SendBytesRaisesClientErrorForNoListenerAndEmptyArray()
        Dim errors As New List(Of String)
        Dim client As New Client()
        AddHandler client.ClientError, Sub(message) errors.Add(message)
        Dim port As Integer
        ' Starting and stopping a listener yields a port with nothing listening. The send then
        ' fails to connect and reports "networkstream is nothing" through ClientError instead of
        ' throwing.
        Listen(port).Stop()
        Dim bytes() As Byte = {1}
        client.SendBytesToServer(bytes, port)
        Assert.Contains("networkstream is nothing", errors)

        Dim listener = Listen(port)
        Try
            errors.Clear()
            Dim received = Receive(listener)
            Dim empty() As Byte = {}
            client.SendBytesToServer(empty, port)
            Assert.Equal({"bytes is empty"}, errors)
            ' Besides the single "bytes is empty" error, the connection was still opened and
            ' closed, so the listener reads zero bytes.
            Assert.Empty(received.Result)

            ' The receiving side resets the connection while a large array is being written.
            errors.Clear()
            Dim reset = Threading.Tasks.Task.Run(
                Sub()
                    Dim connection = listener.AcceptTcpClient()
                    ' A linger timeout of 0 makes Close reset the connection instead of closing it
                    ' normally, which makes the client's pending write fail.
                    connection.LingerState = New LingerOption(True, 0)
                    connection.Close()
                End Sub)
            ' The bound is the upper index, so this allocates 64 MiB plus one byte. That is far
            ' more than socket buffers can absorb before the reset arrives.
            Dim large(64 * 1024 * 1024) As Byte
            client.SendBytesToServer(large, port)
            reset.Wait()
            ' This checks only that some error was raised, not its wording.
            Assert.NotEmpty(errors)
        Finally
            listener.Stop()
        End Try
    End Sub
End Class
