' Runs a listener and an outbound connector that admit only preconfigured peers, each known by a
' nine-digit Remote ID, and keeps at most one connected session per Remote ID. Start checks the
' peer list, loads the local certificate and hands the transport the peers' certificate pins, with
' HandleIncomingPeerAsync as its accept callback. ConnectAsync dials an entry from the peer
' directory instead. Both paths finish their handshake before RegisterSession, which links each
' session's close event to RemoveSessionIfCurrent. Registration, removal and shutdown run under
' _gate. StopAsync detaches state under the lock, tears it down outside it, and leaves the
' instance unusable.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public NotInheritable Class DirectPeerService
    Implements IDisposable

    ''' <summary>
    ''' Keys compare by exact characters. Each value is the current session for a Remote ID.
    ''' GetSession reads it without the lock, but multi-step changes happen only under _gate.
    ''' </summary>
    Private ReadOnly _sessions As New ConcurrentDictionary(Of String, DirectPeerSession)(StringComparer.Ordinal)
    Private ReadOnly _gate As New Object()
    Private _transport As DirectPeerTransport
    Private _localCertificate As X509Certificate2
    Private _localRemoteID As String
    ''' <summary>
    ''' Built by Start and passed to the server-side handshake. StopAsync clears it.
    ''' </summary>
    Private _allowedRemoteIDs As HashSet(Of String)
    Private _disposed As Boolean
    ''' <summary>
    ''' Set by StopAsync and never reset, so Start, ConnectAsync and RegisterSession all throw
    ''' afterwards.
    ''' </summary>
    Private _stopping As Boolean

    Public Event SessionAccepted(session As DirectPeerSession)
    Public Event SessionClosed(remoteID As String, reason As String)

    Public ReadOnly Property IsListening As Boolean
        Get
            ' Start assigns the transport only after it has started, so a failed start still
            ' reports false.
            Return _transport IsNot Nothing
        End Get
    End Property

    Public Sub Start(
                localRemoteID As String,
                listenPort As Integer,
                peers As IEnumerable(Of DirectPeerEndpoint))

        ThrowIfDisposed()
        If _transport IsNot Nothing Then
            Throw New InvalidOperationException("Direct peer listener is already running.")
        End If

        If peers Is Nothing Then Throw New ArgumentNullException(NameOf(peers))
        ' Materialised once, so validation, the ID set and the pin list all see the same peers.
        Dim allowedPeers = peers.ToList()
        If allowedPeers.Count = 0 Then
            Throw New InvalidOperationException("Add at least one trusted direct peer before starting the listener.")
        End If
        For Each peer In allowedPeers
            DirectPeerEndpointStore.ValidateEndpoint(peer)
        Next

        _localRemoteID = localRemoteID
        ' For example, "012345678" passes, while "12345678" (eight characters) or "12345678a"
        ' throws, before any certificate is loaded.
        If String.IsNullOrWhiteSpace(_localRemoteID) OrElse
                _localRemoteID.Length <> 9 OrElse
                _localRemoteID.Any(Function(ch) ch < "0"c OrElse ch > "9"c) Then
            Throw New ArgumentException("Local Remote ID must contain exactly 9 digits.")
        End If

        ' Duplicate peer IDs collapse here, and duplicate pins collapse through Distinct below.
        _allowedRemoteIDs = New HashSet(Of String)(allowedPeers.Select(Function(x) x.RemoteID), StringComparer.Ordinal)
        If _allowedRemoteIDs.Contains(_localRemoteID) Then
            Throw New InvalidOperationException("Local Remote ID cannot be configured as a peer.")
        End If
        _localCertificate = DirectPeerCertificateStore.GetOrCreate(_localRemoteID)

        ' IPAddress.Any binds every IPv4 interface on the given port.
        Dim transport As New DirectPeerTransport(
                    IPAddress.Any,
                    listenPort,
                    _localCertificate,
                    allowedPeers.Select(Function(x) x.CertificatePin).Distinct(StringComparer.Ordinal).ToArray())
        transport.PeerAcceptedHandler = AddressOf HandleIncomingPeerAsync

        ' If the transport fails to start, it and the certificate are released, which leaves the
        ' service in its pre-Start state so Start can be retried.
        Try
            transport.Start()
            _transport = transport
        Catch
            transport.Dispose()
            _localCertificate.Dispose()
            _localCertificate = Nothing
            Throw
        End Try
    End Sub

    Private Sub RegisterSession(session As DirectPeerSession)
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))

        ' The displaced session is captured here but disposed only after the lock is released.
        Dim oldSession As DirectPeerSession = Nothing
        SyncLock _gate
            If _stopping OrElse _disposed Then
                Throw New ObjectDisposedException(NameOf(DirectPeerService))
            End If

            Dim existingSession As DirectPeerSession = Nothing
            If _sessions.TryGetValue(session.RemoteID, existingSession) Then
                ' A connected entry blocks a second session for the same ID. A stale, disconnected
                ' entry is replaced.
                If existingSession IsNot Nothing AndAlso existingSession.IsConnected Then
                    Throw New InvalidOperationException("A direct session with this Remote ID is already active.")
                End If

                _sessions.TryRemove(session.RemoteID, oldSession)
            End If

            ' If this throws, the caller's catch disposes the new session.
            If Not _sessions.TryAdd(session.RemoteID, session) Then
                Throw New InvalidOperationException("Could not register the authenticated direct peer session.")
            End If

            ' The lambda captures this exact instance. A late close from a replaced session
            ' therefore cannot remove its successor, because RemoveSessionIfCurrent compares
            ' references.
            AddHandler session.SessionClosed,
                Sub(reason As String)
                    RemoveSessionIfCurrent(session, reason)
                End Sub
        End SyncLock

        ' If disposing the old session raises its close event, the reference check leaves the new
        ' entry in place.
        If oldSession IsNot Nothing Then
            Try : oldSession.Dispose() : Catch : End Try
        End If

        ' Defensive recovery: clear any registration that closed before the handler existed.
        If Not session.IsConnected Then
            RemoveSessionIfCurrent(session, "Direct peer closed during session registration.")
        End If
    End Sub

    ''' <summary>
    ''' Removes the entry and raises SessionClosed only while the map still points at this very
    ''' instance, so repeated or stale closes raise the event at most once. The event fires outside
    ''' the lock, so handlers may call back into the service.
    ''' </summary>
    Private Sub RemoveSessionIfCurrent(session As DirectPeerSession, reason As String)
        Dim removed = False

        SyncLock _gate
            Dim existingSession As DirectPeerSession = Nothing
            If _sessions.TryGetValue(session.RemoteID, existingSession) AndAlso
               Object.ReferenceEquals(existingSession, session) Then
                Dim removedSession As DirectPeerSession = Nothing
                If _sessions.TryRemove(session.RemoteID, removedSession) AndAlso
                   Object.ReferenceEquals(removedSession, session) Then
                    removed = True
                End If
            End If
        End SyncLock

        If removed Then
            ' After StopAsync has cleared the map, sessions closed during shutdown raise nothing
            ' here.
            RaiseEvent SessionClosed(session.RemoteID, reason)
        End If
    End Sub

    Public Function GetSession(remoteID As String) As DirectPeerSession
        Dim session As DirectPeerSession = Nothing
        ' Unknown, null or disconnected entries all yield Nothing. Disconnected ones stay in the
        ' map until replaced or closed.
        If _sessions.TryGetValue(remoteID, session) AndAlso session IsNot Nothing AndAlso session.IsConnected Then
            Return session
        End If

        Return Nothing
    End Function

    Private Sub ThrowIfDisposed()
        SyncLock _gate
            If _disposed OrElse _stopping Then
                Throw New ObjectDisposedException(NameOf(DirectPeerService))
            End If
        End SyncLock
    End Sub

    Public Async Function ConnectAsync(remoteID As String) As Task(Of DirectPeerSession)

        ThrowIfDisposed()
        If String.IsNullOrWhiteSpace(remoteID) Then
            Throw New ArgumentException("Remote ID is required.")
        End If

        ' The lookup uses the directory, not _allowedRemoteIDs, so outbound connects also work
        ' when Start was never called.
        Dim endpoint = DirectPeerEndpointStore.FindByRemoteID(remoteID)
        If endpoint Is Nothing Then
            Throw New InvalidOperationException("The requested Remote ID is not in the trusted direct peer directory.")
        End If

        ' Without Start, the local identity and certificate come from RemoteIDManager instead.
        If _localCertificate Is Nothing Then
            _localCertificate = DirectPeerCertificateStore.GetOrCreate(RemoteIDManager.GetRemoteID())
            _localRemoteID = RemoteIDManager.GetRemoteID()
        End If

        Dim session As DirectPeerSession
        Dim stream As SslStream =
                Await DirectPeerTransport.ConnectAsync(
                    endpoint.Host,
                    endpoint.Port,
                    _localCertificate,
                    endpoint.CertificatePin,
                    10000
                ).ConfigureAwait(False)
        ' From here the session owns the stream, so any failure in the handshake or in
        ' registration disposes it.
        session = New DirectPeerSession(stream)

        Try

            Await session.StartAsync(_localRemoteID, endpoint.RemoteID).ConfigureAwait(False)
            RegisterSession(session)
            Return session
        Catch
            session.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The transport invokes this for each accepted TLS connection. The server handshake is checked
    ''' against the allowed ID set, and failures are rethrown to the transport after the session is
    ''' disposed.
    ''' </summary>
    Private Async Function HandleIncomingPeerAsync(stream As SslStream, remoteEndpoint As String) As Task
        Dim session As New DirectPeerSession(stream)
        Try
            Await session.StartAsServerAsync(_localRemoteID, _allowedRemoteIDs).ConfigureAwait(False)
            RegisterSession(session)
            ' Only inbound sessions are announced this way. ConnectAsync returns its session to
            ' the caller instead.
            RaiseEvent SessionAccepted(session)
        Catch
            session.Dispose()
            Throw
        End Try
    End Function

    Public Async Function StopAsync() As Task
        Dim transportToStop As DirectPeerTransport = Nothing
        Dim sessionsToStop As List(Of DirectPeerSession)
        Dim certificateToDispose As X509Certificate2 = Nothing

        SyncLock _gate
            _stopping = True
            transportToStop = _transport
            _transport = Nothing
            ' Snapshotting and clearing under the lock means sessions closing later find no
            ' current entry.
            sessionsToStop = _sessions.Values.ToList()
            _sessions.Clear()
            certificateToDispose = _localCertificate
            _localCertificate = Nothing
            _allowedRemoteIDs = Nothing
        End SyncLock

        If transportToStop IsNot Nothing Then
            ' The listener stops first, so no new inbound peers arrive while existing sessions are
            ' shut down.
            Await transportToStop.StopAsync().ConfigureAwait(False)
            transportToStop.Dispose()
        End If

        For Each session In sessionsToStop
            If session IsNot Nothing Then
                ' A failing session stop is ignored so that the remaining sessions are still
                ' stopped. Dispose runs regardless.
                Try
                    Await session.StopAsync().ConfigureAwait(False)
                Catch
                End Try
                session.Dispose()
            End If
        Next

        ' The certificate is released last, after the transport and sessions that used it.
        If certificateToDispose IsNot Nothing Then certificateToDispose.Dispose()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _gate
            ' The flag makes repeated Dispose calls no-ops. Shutdown then blocks on StopAsync and
            ' swallows its exceptions.
            If _disposed Then Return
            _disposed = True
        End SyncLock

        Try
            StopAsync().GetAwaiter().GetResult()
        Catch
        End Try
    End Sub
End Class
