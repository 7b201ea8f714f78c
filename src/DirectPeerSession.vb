' Wraps a mutually authenticated TLS stream in a framed UTF-8 text session between two peers
' identified by nine-digit IDs. After construction, a caller runs one start method: StartAsync
' speaks first as the client, and StartAsServerAsync reads first as the server. Each exchanges one
' identity frame, and on success a background loop reads frames and raises MessageReceived. Every
' frame is a 4-byte big-endian length followed by the payload, and writes go through a semaphore.
' The receive loop, StopAsync and Dispose race on the _stopped flag, so stream disposal and
' SessionClosed happen at most once.
Imports System.IO
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading

Public NotInheritable Class DirectPeerSession
    Implements IDisposable

    Private Const ProtocolPrefix As String = "NTKDP1"
    ''' <summary>
    ''' Frames above 1,048,576 bytes are rejected both when sending and when receiving.
    ''' </summary>
    Private Const MaximumFrameBytes As Integer = 1024 * 1024
    ''' <summary>
    ''' Passing true for throwOnInvalidBytes makes malformed UTF-8 from the peer throw instead of
    ''' being replaced, and no byte-order mark is emitted.
    ''' </summary>
    Private Shared ReadOnly StrictUtf8 As New UTF8Encoding(False, True)

    Private ReadOnly _stream As Stream
    Private ReadOnly _writeLock As New SemaphoreSlim(1, 1)
    Private ReadOnly _stopSource As New CancellationTokenSource()
    Private _receiveTask As Task
    ''' <summary>
    ''' _started and _stopped are 0/1 flags that are changed only through Interlocked, so each
    ''' transition can happen once.
    ''' </summary>
    Private _started As Integer
    Private _stopped As Integer
    Private _localRemoteID As String
    Private _remoteRemoteID As String

    Public Event MessageReceived(message As String)
    Public Event SessionClosed(reason As String)

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' This turns true as soon as a start call claims _started, which is already during the
            ' handshake, and false once any stop or failure path sets _stopped or cancels.
            Return Threading.Volatile.Read(_started) = 1 AndAlso Threading.Volatile.Read(_stopped) = 0 AndAlso Not _stopSource.IsCancellationRequested
        End Get
    End Property

    Public ReadOnly Property RemoteID As String
        Get
            Return _remoteRemoteID
        End Get
    End Property

    Public Sub New(authenticatedStream As SslStream)
        If authenticatedStream Is Nothing Then Throw New ArgumentNullException(NameOf(authenticatedStream))
        ' All three checks must hold, so a TLS connection authenticated only on the server side is
        ' refused.
        If Not authenticatedStream.IsAuthenticated OrElse Not authenticatedStream.IsEncrypted OrElse Not authenticatedStream.IsMutuallyAuthenticated Then
            Throw New ArgumentException("A mutually authenticated TLS stream is required.", NameOf(authenticatedStream))
        End If

        _stream = authenticatedStream
    End Sub

    Private Shared Sub ValidateRemoteID(value As String, parameterName As String)
        ' The character range admits only ASCII digits, so "012345678" passes, while "12345678"
        ' (eight characters) or "12345678a" throws.
        If String.IsNullOrWhiteSpace(value) OrElse value.Length <> 9 OrElse Not value.All(Function(ch) ch >= "0"c AndAlso ch <= "9"c) Then
            Throw New ArgumentException("Remote ID must contain exactly 9 digits.", parameterName)
        End If
    End Sub

    ''' <summary>
    ''' Initiate handshake and start receive loop.
    ''' </summary>
    Public Async Function StartAsync(localRemoteID As String, expectedRemoteID As String) As Task
        ValidateRemoteID(localRemoteID, NameOf(localRemoteID))
        ValidateRemoteID(expectedRemoteID, NameOf(expectedRemoteID))
        If String.Equals(localRemoteID, expectedRemoteID, StringComparison.Ordinal) Then
            Throw New ArgumentException("A peer session cannot connect to the same Remote ID.")
        End If
        ' Claims the session atomically, so a second start call of either kind throws without
        ' touching the stream.
        If Threading.Interlocked.CompareExchange(_started, 1, 0) <> 0 Then Throw New InvalidOperationException("The direct peer session has already been started.")

        _localRemoteID = localRemoteID
        _remoteRemoteID = expectedRemoteID

        Try
            ' The client frame is prefix, own ID, then the ID the peer is expected to have, for
            ' example "NTKDP1|111111111|222222222".
            Dim identity = $"{ProtocolPrefix}|{localRemoteID}|{expectedRemoteID}"
            Await WriteFrameAsync(identity, CancellationToken.None).ConfigureAwait(False)
            Dim received = (Await ReadFrameAsync(CancellationToken.None).ConfigureAwait(False)).Split("|"c)
            ' The reply must mirror that frame, with the peer's ID first and ours second; any
            ' other pairing is rejected.
            If received.Length <> 3 OrElse received(0) <> ProtocolPrefix OrElse received(1) <> expectedRemoteID OrElse received(2) <> localRemoteID Then
                Throw New AuthenticationException("Direct peer Remote ID handshake did not match the configured peer.")
            End If

            ' The loop starts only after the handshake, so it never sees the identity frames.
            _receiveTask = Task.Run(Function() ReceiveLoopAsync(_stopSource.Token))
        Catch ex As Exception
            ' Marks the session stopped without raising SessionClosed, disposes the stream and
            ' rethrows. Because _started stays 1, the session cannot be started again.
            Threading.Interlocked.Exchange(_stopped, 1)
            _stopSource.Cancel()
            Try
                _stream.Dispose()
            Catch
            End Try
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Server-side start: read incoming identity, verify it is in the allowed list,
    ''' send our own identity, and start the receive loop.
    ''' </summary>
    Public Async Function StartAsServerAsync(localRemoteID As String, allowedRemoteIDs As IEnumerable(Of String)) As Task
        ValidateRemoteID(localRemoteID, NameOf(localRemoteID))
        If allowedRemoteIDs Is Nothing Then Throw New ArgumentNullException(NameOf(allowedRemoteIDs))
        ' The set drops duplicates before validation, and a null or blank entry makes
        ' ValidateRemoteID throw.
        Dim allowed As New HashSet(Of String)(allowedRemoteIDs, StringComparer.Ordinal)
        For Each allowedID In allowed
            ValidateRemoteID(allowedID, NameOf(allowedRemoteIDs))
        Next
        If allowed.Count = 0 Then Throw New AuthenticationException("No trusted peer identities are configured.")
        If Threading.Interlocked.CompareExchange(_started, 1, 0) <> 0 Then Throw New InvalidOperationException("The direct peer session has already been started.")

        _localRemoteID = localRemoteID
        ' _remoteRemoteID stays Nothing until we learn it from the received identity

        Try
            Dim received = (Await ReadFrameAsync(CancellationToken.None).ConfigureAwait(False)).Split("|"c)
            ' Field 2 must name this server and field 1 must be an allowed ID. The reply written
            ' below swaps them, so it passes the client-side check in StartAsync.
            If received.Length <> 3 OrElse received(0) <> ProtocolPrefix OrElse received(2) <> localRemoteID OrElse Not allowed.Contains(received(1)) Then
                Throw New AuthenticationException("Incoming direct peer identity was not authorized.")
            End If

            ' Record which peer was accepted
            ValidateRemoteID(received(1), NameOf(allowedRemoteIDs))
            ' RemoteID stays Nothing for a server session whose handshake failed before this
            ' point.
            _remoteRemoteID = received(1)

            ' Send our identity to the caller
            Await WriteFrameAsync($"{ProtocolPrefix}|{localRemoteID}|{_remoteRemoteID}", CancellationToken.None).ConfigureAwait(False)

            _receiveTask = Task.Run(Function() ReceiveLoopAsync(_stopSource.Token))
        Catch ex As Exception
            Threading.Interlocked.Exchange(_stopped, 1)
            _stopSource.Cancel()
            Try
                _stream.Dispose()
            Catch
            End Try
            Throw
        End Try
    End Function

    Public Async Function SendMessageAsync(message As String) As Task
        If String.IsNullOrEmpty(message) Then Throw New ArgumentException("Message is empty.", NameOf(message))
        If Not IsConnected Then Throw New IOException("Direct peer session is not connected.")
        ' Uses the stop token, so a pending send, including its wait for the write lock, is
        ' cancelled when the session stops.
        Await WriteFrameAsync(message, _stopSource.Token).ConfigureAwait(False)
    End Function

    Private Async Function WriteFrameAsync(message As String, token As CancellationToken) As Task
        Dim payload = StrictUtf8.GetBytes(message)
        ' An empty payload is refused because the reader treats length 0 as invalid. Because the
        ' encoding is strict, an unpaired surrogate makes GetBytes throw.
        If payload.Length = 0 OrElse payload.Length > MaximumFrameBytes Then Throw New InvalidDataException("Direct peer message length is outside the allowed range.")
        ' The length is written big-endian, so a 300-byte payload gets the header 00 00 01 2C.
        Dim header = New Byte() {CByte((payload.Length >> 24) And &HFF), CByte((payload.Length >> 16) And &HFF), CByte((payload.Length >> 8) And &HFF), CByte(payload.Length And &HFF)}

        ' The lock is held across header, payload and flush, so concurrent senders cannot
        ' interleave their frames.
        Await _writeLock.WaitAsync(token).ConfigureAwait(False)
        Try
            Await _stream.WriteAsync(header, 0, header.Length, token).ConfigureAwait(False)
            Await _stream.WriteAsync(payload, 0, payload.Length, token).ConfigureAwait(False)
            Await _stream.FlushAsync(token).ConfigureAwait(False)
        Finally
            _writeLock.Release()
        End Try
    End Function

    Private Async Function ReadFrameAsync(token As CancellationToken) As Task(Of String)
        Dim headerBytes(3) As Byte
        Await ReadExactlyAsync(headerBytes, token).ConfigureAwait(False)
        ' The length is built as a Long so a high first byte cannot go negative. For example, 00
        ' 10 00 01 gives 1,048,577, which is just over the limit and throws before any allocation.
        Dim length = (CLng(headerBytes(0)) << 24) Or (CLng(headerBytes(1)) << 16) Or (CLng(headerBytes(2)) << 8) Or headerBytes(3)
        If length < 1 OrElse length > MaximumFrameBytes Then Throw New InvalidDataException("Direct peer frame length is invalid.")

        ' A VB array bound is the upper index, hence length minus one.
        Dim payload(CInt(length) - 1) As Byte
        Await ReadExactlyAsync(payload, token).ConfigureAwait(False)
        Return StrictUtf8.GetString(payload)
    End Function

    Private Async Function ReadExactlyAsync(buffer As Byte(), token As CancellationToken) As Task
        Dim offset = 0
        ' ReadAsync may return fewer bytes than asked, so the loop repeats until the buffer is
        ' full. A result of zero means the peer closed mid-frame or between frames.
        While offset < buffer.Length
            Dim read = Await _stream.ReadAsync(buffer, offset, buffer.Length - offset, token).ConfigureAwait(False)
            If read = 0 Then Throw New EndOfStreamException("The direct peer closed the connection.")
            offset += read
        End While
    End Function

    Private Async Function ReceiveLoopAsync(token As CancellationToken) As Task
        Dim closeReason = "Direct peer session closed."
        Try
            ' Messages are raised one at a time on the loop's thread-pool thread. A handler that
            ' throws ends the session, with that exception's message as the reason.
            While Not token.IsCancellationRequested
                Dim message = Await ReadFrameAsync(token).ConfigureAwait(False)
                RaiseEvent MessageReceived(message)
            End While
        Catch ex As OperationCanceledException
            closeReason = "Direct peer session stopped."
        Catch ex As ObjectDisposedException
            closeReason = "Direct peer connection was closed."
        Catch ex As Exception
            closeReason = ex.GetBaseException().Message
        Finally
            ' Only the first of this block or StopAsync to flip _stopped disposes the stream and
            ' raises SessionClosed. When StopAsync wins, the loop's own reason is discarded.
            If Threading.Interlocked.Exchange(_stopped, 1) = 0 Then
                _stopSource.Cancel()
                Try
                    _stream.Dispose()
                Catch
                End Try
                RaiseEvent SessionClosed(closeReason)
            End If
        End Try
    End Function

    Public Async Function StopAsync() As Task
        If Threading.Interlocked.Exchange(_stopped, 1) = 0 Then
            _stopSource.Cancel()
            Try
                _stream.Dispose()
            Catch
            End Try
            If _receiveTask IsNot Nothing Then
                Try
                    ' Waits up to 2 seconds for the loop to exit. Disposing the stream usually
                    ' ends it with an exception, but its Finally block then finds _stopped already
                    ' set.
                    Await Task.WhenAny(_receiveTask, Task.Delay(2000)).ConfigureAwait(False)
                Catch
                End Try
            End If
            ' This is raised even when no start ever ran, since _stopped begins at 0.
            RaiseEvent SessionClosed("Direct peer session stopped.")
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Blocks on StopAsync and swallows failures. The semaphore and token source are
            ' disposed afterwards, so the object is unusable from then on.
            Me.StopAsync().GetAwaiter().GetResult()
        Catch
        End Try
        _writeLock.Dispose()
        _stopSource.Dispose()
    End Sub
End Class
