' Stand-in for the relay server that RelayClient reaches on TCP port 9000 (host from
' ELLEFEN_RELAY_HOST). It registers nine-digit IDs, passes connection requests between them,
' pairs the two sides of an accepted request and forwards every other line of a pair unchanged.
' Framing is RelayClient's: one UTF-8 line per message, screen frames included
' ("SCREEN|<ticks>|<base64>").
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Relay server on one TCP endpoint. Start listens and serves each connection on its own thread;
''' Stop closes the listener and every open connection.
''' </summary>
Public Class RelayServer
    Private Class Connection
        Public Client As TcpClient
        Public Writer As StreamWriter
        Public Id As String
        Public Partner As Connection
    End Class

    Private ReadOnly _host As String
    Private _port As Integer
    Private _listener As TcpListener
    Private ReadOnly _lock As New Object()
    Private ReadOnly _connections As New List(Of Connection)()
    Private ReadOnly _ids As New Dictionary(Of String, Connection)()
    ''' <summary>
    ''' Pending requests as "requester|target".
    ''' </summary>
    Private ReadOnly _pending As New HashSet(Of String)()

    ''' <summary>
    ''' Port 0 takes a free port; Port tells which one after Start.
    ''' </summary>
    Public Sub New(port As Integer, Optional host As String = "127.0.0.1")
        _port = port
        _host = host
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    Public Sub Start()
        _listener = New TcpListener(IPAddress.Parse(_host), _port)
        _listener.Start()
        _port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
        SyncLock _lock
            For Each connection In _connections
                connection.Client.Close()
            Next
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = _listener.AcceptTcpClient()
                Dim serveThread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                serveThread.Start()
            Loop
        Catch ex As SocketException
            ' Stop closed the listener.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' Reads lines until the client goes away, then drops the connection, which tells a partner
    ''' REMOTE_DISCONNECTED and frees the ID and its pending requests.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        client.NoDelay = True
        Dim encoding As New UTF8Encoding(False)
        Dim connection As New Connection With {
            .Client = client,
            .Writer = New StreamWriter(client.GetStream(), encoding) With {.AutoFlush = True}
        }
        SyncLock _lock
            _connections.Add(connection)
        End SyncLock

        Try
            Dim reader As New StreamReader(client.GetStream(), encoding)
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                HandleLine(connection, line)
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            Drop(connection)
        End Try
    End Sub

    ''' <summary>
    ''' A failed write closes the connection; its reading thread then drops it.
    ''' </summary>
    Private Function Send(connection As Connection, message As String) As Boolean
        Try
            SyncLock connection.Writer
                connection.Writer.WriteLine(message)
            End SyncLock
            Return True
        Catch
            connection.Client.Close()
            Return False
        End Try
    End Function

    Private Function Find(id As String) As Connection
        Dim connection As Connection = Nothing
        _ids.TryGetValue(id, connection)
        Return connection
    End Function

    ''' <summary>
    ''' State changes happen under the lock; the replies they produce are written after it is
    ''' released, so a slow client cannot hold up the others.
    ''' </summary>
    Private Sub HandleLine(connection As Connection, line As String)
        Dim bar As Integer = line.IndexOf("|"c)
        Dim command As String = If(bar < 0, line, line.Substring(0, bar))
        Dim argument As String = If(bar < 0, "", line.Substring(bar + 1).Trim())
        Dim replies As New List(Of KeyValuePair(Of Connection, String))()
        Dim reply = Sub(target As Connection, message As String) replies.Add(New KeyValuePair(Of Connection, String)(target, message))
        Dim requestTarget As Connection = Nothing

        SyncLock _lock
            ' Nothing but REGISTER is served before an ID is held.
            If connection.Id Is Nothing AndAlso command <> "REGISTER" Then Return
            Select Case command
                Case "REGISTER"
                    Dim holder As Connection = Find(argument)
                    If holder IsNot Nothing AndAlso holder IsNot connection Then
                        reply(connection, "REGISTER_FAILED")
                    Else
                        _ids(argument) = connection
                        connection.Id = argument
                        reply(connection, "REGISTER_SUCCESS")
                    End If
                Case "CONNECT"
                    Dim target As Connection = Find(argument)
                    If argument = connection.Id Then
                        reply(connection, "CANNOT_CONNECT_SELF")
                    ElseIf connection.Partner IsNot Nothing Then
                        reply(connection, "YOU_ARE_ALREADY_CONNECTED")
                    ElseIf target Is Nothing Then
                        reply(connection, "REMOTE_NOT_FOUND")
                    ElseIf target.Partner IsNot Nothing Then
                        reply(connection, "TARGET_ALREADY_CONNECTED")
                    ElseIf Not _pending.Add(connection.Id & "|" & argument) Then
                        reply(connection, "REQUEST_ALREADY_PENDING")
                    Else
                        requestTarget = target
                    End If
                Case "ACCEPT"
                    Dim requester As Connection = Find(argument)
                    If Not _pending.Contains(argument & "|" & connection.Id) Then
                        reply(connection, "INVALID_PENDING_REQUEST")
                    ElseIf requester Is Nothing Then
                        _pending.Remove(argument & "|" & connection.Id)
                        reply(connection, "REQUESTER_NOT_FOUND")
                    ElseIf connection.Partner IsNot Nothing Then
                        reply(connection, "YOU_ARE_ALREADY_CONNECTED")
                    ElseIf requester.Partner IsNot Nothing Then
                        reply(connection, "TARGET_ALREADY_CONNECTED")
                    Else
                        _pending.Remove(argument & "|" & connection.Id)
                        requester.Partner = connection
                        connection.Partner = requester
                        reply(requester, "CONNECTION_ACCEPTED|" & connection.Id)
                        reply(connection, "ACCEPT_CONFIRMED")
                    End If
                Case "DECLINE"
                    If Not _pending.Remove(argument & "|" & connection.Id) Then
                        reply(connection, "INVALID_PENDING_REQUEST")
                    Else
                        Dim requester As Connection = Find(argument)
                        If requester IsNot Nothing Then reply(requester, "CONNECTION_DECLINED|" & connection.Id)
                        reply(connection, "DECLINE_CONFIRMED")
                    End If
                Case "DISCONNECT_REMOTE"
                    Dim partner As Connection = connection.Partner
                    If partner IsNot Nothing Then
                        partner.Partner = Nothing
                        connection.Partner = Nothing
                        reply(partner, "REMOTE_USER_ENDED")
                    End If
                Case Else
                    ' Session traffic (SCREEN, MOUSE, CHAT, FILE, REVERSE_SHARE...) goes to the
                    ' partner exactly as it came; without a partner it is dropped.
                    If connection.Partner IsNot Nothing Then reply(connection.Partner, line)
            End Select
        End SyncLock

        If requestTarget IsNot Nothing Then
            If Send(requestTarget, "INCOMING|" & connection.Id) Then
                reply(connection, "CONNECT_SENT")
            Else
                SyncLock _lock
                    _pending.Remove(connection.Id & "|" & argument)
                End SyncLock
                reply(connection, "REQUEST_SEND_FAILED")
            End If
        End If

        For Each item In replies
            Send(item.Key, item.Value)
        Next
    End Sub

    Private Sub Drop(connection As Connection)
        Dim partner As Connection
        SyncLock _lock
            _connections.Remove(connection)
            partner = connection.Partner
            If partner IsNot Nothing Then partner.Partner = Nothing
            connection.Partner = Nothing
            If connection.Id IsNot Nothing Then
                Dim id As String = connection.Id
                _ids.Remove(id)
                _pending.RemoveWhere(Function(request) request.StartsWith(id & "|") OrElse request.EndsWith("|" & id))
            End If
        End SyncLock
        connection.Client.Close()
        If partner IsNot Nothing Then Send(partner, "REMOTE_DISCONNECTED")
    End Sub
End Class
