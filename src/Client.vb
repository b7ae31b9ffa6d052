' Sends data to a TCP server on the loopback address, opening a new connection for each send and
' closing it afterwards. PokeServer only tests whether a port accepts a connection.
' SendMessageToServer turns text into ASCII bytes and passes them to SendBytesToServer, which
' connects, writes and closes. Failures are reported through the ClientError event rather than
' thrown, so callers must handle that event to learn a send failed.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute exposes this class to COM, using the three GUID constants below as its
''' class, interface and events identifiers.
''' </summary>
<ComClass(Client.ClassId, Client.InterfaceId, Client.EventsId)> Public Class Client
    Public Const ClassId As String = "57468616-d82d-4a9a-ab03-0876669f0453"
    Public Const InterfaceId As String = "4f008db0-eab0-4177-8d67-800103ee27c7"
    Public Const EventsId As String = "2f239f98-782b-4064-8d61-81e188ece396"

    ''' <summary>
    ''' Every connection targets this address, and nothing in the class changes it.
    ''' </summary>
    Private _server As String = "127.0.0.1"
    Private _tcpClient As New TcpClient
    Private _stream As NetworkStream

    ReadOnly Property serverAddress() As String
        Get
            Return _server
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the connection succeeds, and sends no data. Any exception during the
    ''' connect attempt gives False, so a closed port does not throw to the caller.
    ''' </summary>
    Public Function PokeServer(ByVal portNumber As Integer) As Boolean
        PokeServer = False
        Dim pokeClient As New TcpClient
        Try
            pokeClient.Connect(_server, portNumber)
            If pokeClient.Connected Then
                pokeClient.GetStream().Close()
                pokeClient.Close()
                PokeServer = True
            End If
        Catch ex As Exception
            pokeClient.Close()
            PokeServer = False
        End Try
    End Function

    Public Sub SendMessageToServer(ByVal message As String, ByVal portNumber As Integer)
        Dim bufMessage() As Byte = System.Text.Encoding.ASCII.GetBytes(message)
        SendBytesToServer(bufMessage, portNumber)
    End Sub

    ''' <summary>
    ''' Each call replaces _tcpClient and resets _stream, so nothing carries over from an earlier
    ''' send.
    ''' </summary>
    Public Sub SendBytesToServer(ByRef bytes() As Byte, ByVal portNumber As Integer)
        _tcpClient = New TcpClient
        _stream = Nothing
        ' This code ensures that all data in the stream is sent before the socket closes:
        ' Close then waits up to one second for queued bytes to be delivered.
        _tcpClient.LingerState = New LingerOption(True, 1)
        Try
            _tcpClient.Connect(_server, portNumber)
            _stream = _tcpClient.GetStream()
        Catch ex As SocketException
            RaiseEvent ClientError(ex.ToString)
        End Try
        Try
            If _tcpClient Is Nothing Then
                RaiseEvent ClientError("tcpclient is nothing")
            End If
            If _stream Is Nothing Then
                RaiseEvent ClientError("networkstream is nothing")
            End If
            If bytes Is Nothing Then
                RaiseEvent ClientError("bytes is nothing")
            End If
            If bytes.Length < 1 Then
                RaiseEvent ClientError("bytes is empty")
                Exit Try
            End If
        Catch ex As Exception
            RaiseEvent ClientError(ex.ToString)
        End Try

        ' With no stream there is nothing to write to, so the socket is closed and the send ends
        ' here. ClientError has already been raised by the checks above.
        If _stream Is Nothing OrElse bytes Is Nothing Then
            _tcpClient.Close()
            Exit Sub
        End If

        Try
            ' Send the message
            If _stream.CanWrite And _stream.CanRead Then
                _stream.Write(bytes, 0, bytes.Length)
            End If
        Catch ex As SocketException
            RaiseEvent ClientError(ex.ToString)
        Catch ex As IOException
            RaiseEvent ClientError(ex.ToString)
        Finally
            _stream.Close()
            _tcpClient.Close()
        End Try
    End Sub
    Public Event ClientError(ByVal errorMessage As String)
End Class
