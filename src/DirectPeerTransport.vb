' Accepts and opens TCP connections where both sides present certificates over TLS 1.2, and each
' side accepts the other only if the SHA-256 hash of its raw certificate matches a pinned hex
' value. On the listening side, Start launches an accept loop that takes one of 16 semaphore slots
' per socket, records the socket in a shared dictionary under a fresh Guid, and hands it to a
' background handshake. Authenticated sessions go to PeerAcceptedHandler, which must be set before
' peers arrive. The shared ConnectAsync opens an outbound connection with the same pinning.
' StopAsync and Dispose cancel the shared token, stop the listener and close tracked sockets and
' streams, and a stopped instance cannot be started again.
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Direct listener/client endpoint that authenticates peers with mutual
''' TLS and SHA-256 certificate pinning.
''' </summary>
Public NotInheritable Class DirectPeerTransport
    Implements IDisposable

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _serverCertificate As X509Certificate2
    ''' <summary>
    ''' Entries are uppercase and free of whitespace, compared ordinally, so a pin matches
    ''' regardless of the case or spacing it was supplied with.
    ''' </summary>
    Private ReadOnly _trustedClientThumbprints As HashSet(Of String)
    Private ReadOnly _stopSource As CancellationTokenSource
    ''' <summary>
    ''' Each socket here holds one _peerSlots count; whichever path wins TryRemove for an id
    ''' releases it, so every added entry releases its slot exactly once.
    ''' </summary>
    Private ReadOnly _clients As New ConcurrentDictionary(Of Guid, TcpClient)()
    ''' <summary>
    ''' Holds a stream only from a successful handshake until the handler returns, so StopAsync can
    ''' dispose sessions whose handler is still running.
    ''' </summary>
    Private ReadOnly _activeStreams As New ConcurrentDictionary(Of Guid, SslStream)()
    Private _acceptTask As Task
    Private _disposed As Boolean
    Private _stopped As Boolean
    ''' <summary>
    ''' Connections beyond this many are closed immediately, before any handshake.
    ''' </summary>
    Private Const MaximumConcurrentPeers As Integer = 16
    ''' <summary>
    ''' Limits each incoming handshake and is the default for ConnectAsync.
    ''' </summary>
    Private Const TlsHandshakeTimeoutMilliseconds As Integer = 10000
    Private ReadOnly _peerSlots As New SemaphoreSlim(MaximumConcurrentPeers, MaximumConcurrentPeers)

    ''' <summary>
    ''' Receives the authenticated stream and the remote endpoint as text. If it completes without
    ''' throwing, the stream and socket stay open; if it throws, both are closed.
    ''' </summary>
    Public Property PeerAcceptedHandler As Func(Of SslStream, String, Task)

    ''' <summary>
    ''' Leaves the listener, certificate, pins and stop source Nothing, so Start throws and
    ''' StopAsync returns at once.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(
        bindAddress As IPAddress,
        port As Integer,
        serverCertificate As X509Certificate2,
        trustedClientThumbprint As String
    )
        If bindAddress Is Nothing Then Throw New ArgumentNullException(NameOf(bindAddress))
        If port < 1 OrElse port > 65535 Then Throw New ArgumentOutOfRangeException(NameOf(port))
        ' The private key is needed because this certificate is presented in the server side of
        ' the handshake.
        If serverCertificate Is Nothing OrElse Not serverCertificate.HasPrivateKey Then
            Throw New ArgumentException("A server certificate with a private key is required.")
        End If
        If String.IsNullOrWhiteSpace(trustedClientThumbprint) Then
            Throw New ArgumentException("A pinned client certificate thumbprint is required.")
        End If

        _listener = New TcpListener(bindAddress, port)
        _serverCertificate = serverCertificate
        ' A malformed pin throws ArgumentException from NormalizeThumbprint before the listener is
        ' created.
        _trustedClientThumbprints = New HashSet(Of String)(
            {NormalizeThumbprint(trustedClientThumbprint)},
            StringComparer.Ordinal)
        _stopSource = New CancellationTokenSource()
    End Sub

    Public Sub New(
        bindAddress As IPAddress,
        port As Integer,
        serverCertificate As X509Certificate2,
        trustedClientThumbprints As IEnumerable(Of String)
    )
        If bindAddress Is Nothing Then Throw New ArgumentNullException(NameOf(bindAddress))
        If port < 1 OrElse port > 65535 Then Throw New ArgumentOutOfRangeException(NameOf(port))
        If serverCertificate Is Nothing OrElse Not serverCertificate.HasPrivateKey Then
            Throw New ArgumentException("A server certificate with a private key is required.")
        End If
        If trustedClientThumbprints Is Nothing Then
            Throw New ArgumentNullException(NameOf(trustedClientThumbprints))
        End If

        ' Pins equal after normalization collapse into one, so the same hash in lower and upper
        ' case counts once; the empty check runs on the deduplicated set.
        _trustedClientThumbprints = New HashSet(Of String)(
            trustedClientThumbprints.Select(Function(pin) NormalizeThumbprint(pin)),
            StringComparer.Ordinal)
        If _trustedClientThumbprints.Count = 0 Then
            Throw New ArgumentException("At least one trusted client certificate pin is required.")
        End If

        _listener = New TcpListener(bindAddress, port)
        _serverCertificate = serverCertificate
        _stopSource = New CancellationTokenSource()
    End Sub

    Public Sub Start()
        ThrowIfDisposed()
        If _listener Is Nothing Then
            Throw New InvalidOperationException("This instance is client-only.")
        End If
        If _stopped Then
            Throw New InvalidOperationException(
                "A stopped direct-peer transport cannot be restarted.")
        End If
        ' A second Start while the loop exists does nothing; 32 is the pending-connection backlog.
        If _acceptTask IsNot Nothing Then Return
        _listener.Start(32)
        _acceptTask = Task.Run(Function() AcceptLoopAsync(_stopSource.Token))
    End Sub

    ''' <summary>
    ''' Trust rests only on the pin; chain and policy errors from the handshake are not consulted.
    ''' Any exception while wrapping or hashing counts as a mismatch instead of escaping the
    ''' validation callback.
    ''' </summary>
    Private Shared Function IsPinnedCertificate(
        certificate As X509Certificate,
        expected As String
    ) As Boolean
        If certificate Is Nothing Then Return False
        Try
            Using wrappedCertificate As New X509Certificate2(certificate)
                Return String.Equals(
                    GetSha256CertificatePin(wrappedCertificate),
                    expected,
                    StringComparison.Ordinal)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hashes the whole DER encoding: 32 bytes become "AB-01-…" from BitConverter, and stripping
    ''' the dashes leaves 64 uppercase hex characters, the same form NormalizeThumbprint produces.
    ''' </summary>
    Public Shared Function GetSha256CertificatePin(
        certificate As X509Certificate2
    ) As String
        If certificate Is Nothing Then Throw New ArgumentNullException(NameOf(certificate))
        Using digest As SHA256 = SHA256.Create()
            Return BitConverter.ToString(digest.ComputeHash(certificate.RawData)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Removes whitespace anywhere, so a pin written in spaced groups is accepted. A 40-character
    ''' SHA-1 thumbprint fails the length check.
    ''' </summary>
    Private Shared Function NormalizeThumbprint(value As String) As String
        Dim result As String = New String(
            value.Where(Function(ch) Not Char.IsWhiteSpace(ch)).ToArray()
        ).ToUpperInvariant()
        If result.Length <> 64 OrElse result.Any(Function(ch) Not Uri.IsHexDigit(ch)) Then
            Throw New ArgumentException("Certificate pin must be a 64-character SHA-256 hex value.")
        End If
        Return result
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(DirectPeerTransport))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag is set first so a second Dispose returns at once. Stop errors are swallowed so
        ' the stop source is still disposed; this call blocks until StopAsync finishes.
        If _disposed Then Return
        _disposed = True
        Try
            StopAsync().GetAwaiter().GetResult()
        Catch : End Try
        If _stopSource IsNot Nothing Then _stopSource.Dispose()
    End Sub

    ''' <summary>
    ''' The caller owns the returned stream; leaveInnerStreamOpen is False, so disposing it also
    ''' closes the network stream.
    ''' </summary>
    Public Shared Async Function ConnectAsync(
        host As String,
        port As Integer,
        clientCertificate As X509Certificate2,
        trustedServerThumbprint As String,
        Optional timeoutMilliseconds As Integer = TlsHandshakeTimeoutMilliseconds
    ) As Task(Of SslStream)
        If String.IsNullOrWhiteSpace(host) Then Throw New ArgumentException("Peer host is required.")
        If port < 1 OrElse port > 65535 Then Throw New ArgumentOutOfRangeException(NameOf(port))
        If clientCertificate Is Nothing OrElse Not clientCertificate.HasPrivateKey Then
            Throw New ArgumentException("A client certificate with a private key is required.")
        End If
        If String.IsNullOrWhiteSpace(trustedServerThumbprint) Then
            Throw New ArgumentException("A pinned server certificate thumbprint is required.")
        End If
        ' The timeout applies separately to connect and handshake, so the whole call can take up
        ' to twice this value.
        If timeoutMilliseconds < 1000 OrElse timeoutMilliseconds > 60000 Then
            Throw New ArgumentOutOfRangeException(NameOf(timeoutMilliseconds))
        End If

        Dim tcp As New TcpClient()
        Dim stream As SslStream = Nothing
        tcp.NoDelay = True
        Try
            Dim connectTask As Task = tcp.ConnectAsync(host, port)
            Dim connectCompleted As Task =
                Await Task.WhenAny(connectTask, Task.Delay(timeoutMilliseconds)) _
                      .ConfigureAwait(False)
            ' Closing the client abandons the pending connect before the timeout is thrown.
            If Not ReferenceEquals(connectCompleted, connectTask) Then
                tcp.Close()
                Throw New TimeoutException("Direct peer connection timed out.")
            End If
            Await connectTask.ConfigureAwait(False)

            ' Normalizing before the stream exists makes a malformed pin fail before any
            ' handshake, with the socket closed by the outer Catch.
            Dim expectedPin As String = NormalizeThumbprint(trustedServerThumbprint)
            stream = New SslStream(
                tcp.GetStream(),
                False,
                Function(sender, certificate, chain, errors) _
                    IsPinnedCertificate(certificate, expectedPin))
            Dim clientCertificates As New X509CertificateCollection()
            clientCertificates.Add(clientCertificate)

            ' Offers only TLS 1.2 and requests revocation checking; the host is the target name,
            ' but acceptance is decided by the pin callback.
            Dim authenticateTask As Task = stream.AuthenticateAsClientAsync(
                host,
                clientCertificates,
                SslProtocols.Tls12,
                True)
            Dim authCompleted As Task =
                Await Task.WhenAny(authenticateTask, Task.Delay(timeoutMilliseconds)) _
                      .ConfigureAwait(False)
            If Not ReferenceEquals(authCompleted, authenticateTask) Then
                tcp.Close()
                ' Closing the socket makes the pending handshake fault; awaiting it observes that
                ' fault, so the timeout exception is what surfaces.
                Try : Await authenticateTask.ConfigureAwait(False) : Catch : End Try
                Throw New TimeoutException("Direct peer TLS authentication timed out.")
            End If
            Await authenticateTask.ConfigureAwait(False)

            ' IsMutuallyAuthenticated is true only when both sides authenticated with
            ' certificates, so a server that never requested the client certificate is rejected.
            If Not stream.IsAuthenticated OrElse Not stream.IsEncrypted OrElse
               Not stream.IsMutuallyAuthenticated Then
                stream.Dispose()
                Throw New AuthenticationException("Mutual TLS authentication failed.")
            End If
            Return stream
        Catch
            If stream IsNot Nothing Then
                Try : stream.Dispose() : Catch : End Try
            End If
            tcp.Close()
            Throw
        End Try
    End Function

    Private Async Function AcceptLoopAsync(token As CancellationToken) As Task
        While Not token.IsCancellationRequested
            Dim remoteClient As TcpClient = Nothing
            Dim acceptFailed As Boolean = False
            Try
                remoteClient = Await _listener.AcceptTcpClientAsync().ConfigureAwait(False)
                remoteClient.NoDelay = True
                ' A connection accepted as stopping began is dropped instead of taking a slot.
                If token.IsCancellationRequested Then
                    remoteClient.Close()
                    Exit While
                End If
                ' Wait(0) never blocks: when all 16 slots are taken the new socket is closed and
                ' the loop keeps accepting.
                If Not _peerSlots.Wait(0) Then
                    remoteClient.Close()
                    Continue While
                End If
                Dim id As Guid = Guid.NewGuid()
                If Not _clients.TryAdd(id, remoteClient) Then
                    _peerSlots.Release()
                    remoteClient.Close()
                    Continue While
                End If
                ' StopAsync may already have swept _clients before this entry was added; removing
                ' it here keeps the socket from staying open. The TryRemove result decides who
                ' releases the slot.
                If token.IsCancellationRequested Then
                    Dim removedBeforeStart As TcpClient = Nothing
                    If _clients.TryRemove(id, removedBeforeStart) Then _peerSlots.Release()
                    If removedBeforeStart IsNot Nothing Then removedBeforeStart.Close()
                    Exit While
                End If
                Try
                    ' Not awaited, so a slow handshake never blocks further accepts; the Catch
                    ' covers only a failure to schedule the task.
                    Task.Run(Function() AuthenticateIncomingAsync(id, remoteClient, token))
                Catch
                    Dim removedAfterStartFailure As TcpClient = Nothing
                    If _clients.TryRemove(id, removedAfterStartFailure) Then
                        _peerSlots.Release()
                    End If
                    If removedAfterStartFailure IsNot Nothing Then
                        removedAfterStartFailure.Close()
                    End If
                    Throw
                End Try
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As SocketException
                If token.IsCancellationRequested Then Exit While
                If remoteClient IsNot Nothing Then remoteClient.Close()
                acceptFailed = True
            Catch ex As Exception
                If token.IsCancellationRequested Then Exit While
                If remoteClient IsNot Nothing Then remoteClient.Close()
                Trace.WriteLine($"WELLEDEX Direct peer accept error: {ex.Message}")
                acceptFailed = True
            End Try
            ' Pausing 250 ms after a failure keeps repeated socket errors from spinning the loop.
            If acceptFailed Then Await Task.Delay(250).ConfigureAwait(False)
        End While
    End Function

    Private Async Function AuthenticateIncomingAsync(
        id As Guid,
        tcp As TcpClient,
        token As CancellationToken
    ) As Task
        Dim stream As SslStream = Nothing
        Dim authenticated As Boolean = False
        Try
            ' A client certificate is accepted if it matches any of the pins.
            stream = New SslStream(
                tcp.GetStream(),
                False,
                Function(sender, certificate, chain, errors) _
                    _trustedClientThumbprints.Any(
                        Function(pin) IsPinnedCertificate(certificate, pin)))
            ' The second argument requires the client to send a certificate.
            Dim authTask As Task = stream.AuthenticateAsServerAsync(
                _serverCertificate,
                True,
                SslProtocols.Tls12,
                True)
            Dim authCompleted As Task =
                Await Task.WhenAny(authTask, Task.Delay(TlsHandshakeTimeoutMilliseconds)) _
                      .ConfigureAwait(False)
            If Not ReferenceEquals(authCompleted, authTask) Then
                tcp.Close()
                Try : Await authTask.ConfigureAwait(False) : Catch : End Try
                Throw New TimeoutException("Incoming peer TLS authentication timed out.")
            End If
            Await authTask.ConfigureAwait(False)
            If Not stream.IsAuthenticated OrElse
               Not stream.IsEncrypted OrElse
               Not stream.IsMutuallyAuthenticated Then
                Throw New AuthenticationException("Mutual TLS authentication failed.")
            End If
            If token.IsCancellationRequested Then
                Throw New OperationCanceledException(token)
            End If
            If PeerAcceptedHandler Is Nothing Then
                Throw New InvalidOperationException(
                    "No authenticated peer handler is configured.")
            End If
            ' Tracking happens before the handler runs, so StopAsync can dispose the stream during
            ' the handler.
            If Not _activeStreams.TryAdd(id, stream) Then
                Throw New InvalidOperationException(
                    "Could not track the authenticated peer session.")
            End If
            ' If StopAsync swept _activeStreams before TryAdd, this check throws so the Finally
            ' block closes the stream and socket.
            If token.IsCancellationRequested Then
                Throw New OperationCanceledException(token)
            End If
            ' The endpoint text has the form IP:port. The slot is held until this handler
            ' finishes, so handler run time counts against the peer limit.
            Await PeerAcceptedHandler.Invoke(stream, tcp.Client.RemoteEndPoint.ToString()) _
                .ConfigureAwait(False)
            authenticated = True
        Catch ex As Exception
            If Not token.IsCancellationRequested Then
                Trace.WriteLine(
                    $"WELLEDEX Direct peer authentication rejected: {ex.ToString()}")
            End If
        Finally
            ' Always untracks and frees the slot. It disposes the stream and socket only when the
            ' handler did not finish successfully.
            Dim removedActiveStream As SslStream = Nothing
            _activeStreams.TryRemove(id, removedActiveStream)
            If Not authenticated AndAlso stream IsNot Nothing Then stream.Dispose()
            Dim removedClient As TcpClient = Nothing
            If _clients.TryRemove(id, removedClient) Then _peerSlots.Release()
            If Not authenticated AndAlso removedClient IsNot Nothing Then removedClient.Close()
        End Try
    End Function

    Public Async Function StopAsync() As Task
        If _stopSource Is Nothing Then Return
        ' Setting _stopped before cancelling makes any later Start throw, even if the rest of the
        ' shutdown fails.
        _stopped = True
        _stopSource.Cancel()
        If _listener IsNot Nothing Then
            Try : _listener.Stop() : Catch : End Try
        End If
        ' A ConcurrentDictionary can be enumerated while entries are removed; TryRemove races with
        ' AuthenticateIncomingAsync, and only the winner releases the slot.
        For Each kvp In _clients
            Dim client As TcpClient = Nothing
            If _clients.TryRemove(kvp.Key, client) Then
                _peerSlots.Release()
                If client IsNot Nothing Then client.Close()
            End If
        Next

        ' Disposing a stream while its handler runs makes that handler's reads and writes fail.
        For Each kvp In _activeStreams
            Dim stream As SslStream = Nothing
            If _activeStreams.TryRemove(kvp.Key, stream) AndAlso stream IsNot Nothing Then
                Try : stream.Dispose() : Catch : End Try
            End If
        Next

        If _acceptTask IsNot Nothing Then
            ' Waits at most 5 seconds for the accept loop, then clears the task whether or not the
            ' loop has ended.
            Await Task.WhenAny(_acceptTask, Task.Delay(5000)).ConfigureAwait(False)
        End If
        _acceptTask = Nothing
    End Function

End Class
