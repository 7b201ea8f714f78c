' Sets up the direct peer file channel and forwards chat traffic for the main form.
' OpenFileTransferDialog and the background ConnectDirectFilePeerAsync both go through
' EnsureDirectFileSessionAsync. Under directFileConnectGate, that method either reuses a live
' session for the same remote ID or starts the peer listener and connects. If the connect throws,
' it can show the settings dialog and retry once, then hands the session to
' AttachDirectFileSession. The clipboard handler only uses a directFileSession and fileTransfer
' that are already attached, and sends one batch at a time through clipboardTransferQueue. Chat
' protocol text goes over the relay instead; failures are logged and, except for audio, shown in
' the chat window.
Imports System.IO
Imports System.Threading.Tasks

Partial Public Class frmMain

    ''' <summary>
    ''' Declared Async Sub so it can be wired straight to the button and chat events. Every
    ''' connection failure is caught here and turned into a warning, so nothing escapes into the
    ''' event source.
    ''' </summary>
    Private Async Sub OpenFileTransferDialog()
        ' The file channel belongs to a live remote session, so the dialog is refused before a
        ' session exists and while one is being torn down.
        If Not isRemoteConnected OrElse isEndingSession Then
            WELLEDEXMessageManager.ShowWELLEDEXMessage(
                "Connect to a remote computer before opening file transfer.",
                MessageType.Warning,
                Me,
                "WELLEDEX Remote")
            Return
        End If

        ' The requester knows its peer from the ID it asked to connect to. The acceptor uses the
        ' ID recorded when the incoming request arrived.
        Dim remoteID As String = If(isRequester,
                                    pendingRemoteID,
                                    activeDirectPeerRemoteID)

        Dim directReady As Boolean

        Try
            ' Passing True lets the ensure step show Direct Peer Settings when the listener cannot
            ' start or the first connect throws.
            directReady = Await EnsureDirectFileSessionAsync(
                remoteID,
                allowSettingsPrompt:=True)

            ' False means the remote session ended while connecting, or the channel was not
            ' attached; the dialog is then skipped without a message.
            If Not directReady Then Return

            ' The shared fields are checked again after the await, because
            ' DirectPeerService_SessionClosed can clear them on the UI thread in between. Throwing
            ' here sends that case through the same guidance message as a connect failure.
            If directFileSession Is Nothing OrElse
               Not directFileSession.IsConnected OrElse
               fileTransfer Is Nothing Then

                Throw New InvalidOperationException(
                    "The authenticated direct file channel is not ready.")
            End If
        Catch ex As Exception
            ' GetBaseException reaches the innermost cause, for example the error wrapped inside
            ' the retry's InvalidOperationException.
            Dim detail As String = ex.GetBaseException().Message
            WELLEDEXMessageManager.ShowWELLEDEXMessage(
                "Unable to connect the secure file-transfer channel." &
                Environment.NewLine & detail &
                Environment.NewLine & Environment.NewLine &
                "In Direct Peer Settings, add the other computer's 9-digit Remote ID, " &
                "reachable host/IP, TCP port 9001 and its exact SHA-256 certificate pin. " &
                "Configure each computer with the other computer's details, then try + again. " &
                "Allow TCP 9001 through Windows Firewall/router where required.",
                MessageType.Warning,
                Me,
                "WELLEDEX Remote")
            Return
        End Try

        ' The owner is the visible chat window if there is one, then the visible full-screen
        ' viewer, then this form, so the modal dialog appears above whatever the user is looking
        ' at.
        Dim ownerForm As Form = GetChatDialogOwner()

        ' The dialog receives the current FileTransferManager. Using disposes the form once the
        ' modal dialog returns.
        Using fileTransferForm As New frmFileTransfer(fileTransfer)
            fileTransferForm.ShowDialog(ownerForm)
        End Using

    End Sub

    ''' <summary>
    ''' Returns True only when a connected session for remoteID and its FileTransferManager are
    ''' attached. Throws for a blank ID, for no configured peer, or when connecting fails. Returns
    ''' False when the remote session ended during the awaits, or when prompting is not allowed and
    ''' the listener cannot start.
    ''' </summary>
    Private Async Function EnsureDirectFileSessionAsync(remoteID As String,
                                                        allowSettingsPrompt As Boolean) As Task(Of Boolean)

        ' Checked before the gate is taken, so a bad ID never holds it.
        If String.IsNullOrWhiteSpace(remoteID) Then
            Throw New InvalidOperationException(
                "The connected peer Remote ID is not available.")
        End If

        ' One permit, so the interactive dialog path and the background connect after acceptance
        ' cannot both connect and attach sessions at the same time.
        Await directFileConnectGate.WaitAsync()

        Try

            ' Fast path: a live, attached session to the same peer (ordinal comparison) is reused
            ' without touching the listener.
            If directFileSession IsNot Nothing AndAlso
               directFileSession.IsConnected AndAlso
               String.Equals(directFileSession.RemoteID, remoteID, StringComparison.Ordinal) AndAlso
               fileTransfer IsNot Nothing Then

                Return True
            End If

            ' Recorded before connecting so that DirectPeerService_SessionAccepted on the acceptor
            ' will keep an inbound session from this peer.
            activeDirectPeerRemoteID = remoteID

            ' The prompt flag is also passed positionally as throwOnError, so on the interactive
            ' path a listener start error is thrown instead of only being logged.
            If directPeerService Is Nothing OrElse
               Not directPeerService.IsListening Then

                ConfigureDirectPeerService(allowSettingsPrompt)
            End If

            If directPeerService Is Nothing OrElse
               Not directPeerService.IsListening Then

                ' Background callers never show UI; they report "not configured" through the False
                ' result.
                If Not allowSettingsPrompt Then Return False

                ' Lets the user add or correct a peer, then rebuilds the listener, this time
                ' throwing if it cannot start.
                Using settingsForm As New frmDirectPeerSettings()
                    settingsForm.ShowDialog(GetChatDialogOwner())
                End Using

                ConfigureDirectPeerService(throwOnError:=True)
            End If

            ' Still Nothing here means the settings dialog left no saved endpoints.
            If directPeerService Is Nothing Then
                Throw New InvalidOperationException(
                    "No trusted direct peer is configured. Add the other computer in Direct Peer Settings.")
            End If

            ' The service may already hold a session for this peer, for example one that arrived
            ' inbound.
            Dim session As DirectPeerSession =
                directPeerService.GetSession(remoteID)

            If session Is Nothing Then

                ' The connect error is captured instead of thrown, so a session that arrived
                ' inbound meanwhile can still be picked up by GetSession.
                Dim firstAttemptFailure As Exception = Nothing

                Try

                    session = Await directPeerService.ConnectAsync(remoteID)

                Catch ex As Exception

                    firstAttemptFailure = ex

                End Try

                ' Whether ConnectAsync returned Nothing or threw, the service is asked again for a
                ' session accepted concurrently.
                If session Is Nothing Then

                    session = directPeerService.GetSession(remoteID)

                End If

                ' The settings prompt and the single retry happen only when the connect threw and
                ' no session turned up. A Nothing result without an exception falls through to the
                ' "not established" check below.
                If session Is Nothing AndAlso
                   firstAttemptFailure IsNot Nothing Then

                    ' On the background path the original connect error is rethrown unchanged.
                    If Not allowSettingsPrompt Then Throw firstAttemptFailure

                    Using settingsForm As New frmDirectPeerSettings()
                        settingsForm.ShowDialog(GetChatDialogOwner())
                    End Using

                    ' The listener is rebuilt from the edited endpoints so the retry uses the
                    ' newly saved settings.
                    ConfigureDirectPeerService(throwOnError:=True)

                    If directPeerService Is Nothing Then Throw firstAttemptFailure

                    session = directPeerService.GetSession(remoteID)

                    If session Is Nothing Then

                        ' Second and last attempt, using the same capture-then-GetSession pattern
                        ' as the first.
                        Dim retryFailure As Exception = Nothing

                        Try

                            session = Await directPeerService.ConnectAsync(remoteID)

                        Catch ex As Exception

                            retryFailure = ex

                        End Try

                        If session Is Nothing Then

                            session = directPeerService.GetSession(remoteID)

                        End If

                        If session Is Nothing AndAlso
                           retryFailure IsNot Nothing Then

                            ' Adds context to the retry error while keeping it as InnerException,
                            ' so GetBaseException in callers still reaches the real cause.
                            Throw New InvalidOperationException(
                                "Direct peer connection failed after checking the saved endpoint: " &
                                retryFailure.GetBaseException().Message,
                                retryFailure)
                        End If
                    End If
                End If
            End If

            ' Covers every remaining case: no session at all, or one that dropped before it could
            ' be attached.
            If session Is Nothing OrElse Not session.IsConnected Then
                Throw New InvalidOperationException(
                    "The authenticated direct peer session could not be established.")
            End If

            ' The form may have begun closing, or the remote session ended, during the awaits. The
            ' new session is then disposed instead of being attached to a session that no longer
            ' exists.
            If isClosing OrElse
               isEndingSession OrElse
               Not isRemoteConnected Then

                session.Dispose()
                Return False
            End If

            ' Replaces any previous session and creates a new FileTransferManager bound to this
            ' one.
            AttachDirectFileSession(session)

            ' The fields are read again instead of returning True, because AttachDirectFileSession
            ' returns without attaching when the session has disconnected.
            Return directFileSession IsNot Nothing AndAlso
                   directFileSession.IsConnected AndAlso
                   fileTransfer IsNot Nothing

        Finally

            ' Released in Finally, so a throw or an early Return never leaves later callers
            ' waiting forever.
            directFileConnectGate.Release()

        End Try
    End Function

    ''' <summary>
    ''' Fire-and-forget connect used after acceptance or a settings change. It never prompts and
    ''' only logs the outcome, so no dialog interrupts the session.
    ''' </summary>
    Private Async Sub ConnectDirectFilePeerAsync(remoteID As String)

        If String.IsNullOrWhiteSpace(remoteID) Then Return

        Try

            Dim connected As Boolean =
               Await EnsureDirectFileSessionAsync(
                   remoteID,
                   allowSettingsPrompt:=False)

            If Not connected Then

                WriteE2EEvent(
                   "DIRECT_FILE_CHANNEL_NOT_CONFIGURED|" &
                   remoteID)

            End If

        Catch ex As Exception

            ' The failure is only logged; opening file transfer later retries the connection
            ' interactively.
            WriteE2EEvent(
               "DIRECT_FILE_CHANNEL_FAILED|" &
               remoteID)

        End Try

    End Sub

    ''' <summary>
    ''' Raised when the Explorer clipboard gains a file drop. It sends only over a direct channel
    ''' that is already attached and never starts a connection itself.
    ''' </summary>
    Private Async Sub ClipboardMonitor_FileDropClipboardChanged(paths As String(), isCut As Boolean)

        If paths Is Nothing OrElse paths.Length = 0 OrElse
           Not isRemoteConnected OrElse
           directFileSession Is Nothing OrElse
           Not directFileSession.IsConnected OrElse
           fileTransfer Is Nothing Then

            Return
        End If

        ' The session and manager are captured so the check after the wait can tell whether the
        ' channel was replaced or closed in the meantime.
        Dim session As DirectPeerSession = directFileSession
        Dim transferManager As FileTransferManager = fileTransfer

        ' One permit, so rapid clipboard changes are sent in order, one batch at a time.
        Await clipboardTransferQueue.WaitAsync()

        Try

            ' Checked again after the wait, because an earlier send may have lasted long enough
            ' for the session to end or be replaced.
            If Not isRemoteConnected OrElse
               Not Object.ReferenceEquals(directFileSession, session) OrElse
               Not session.IsConnected Then Return

            Await transferManager.SendClipboardItemsAsync(paths, isCut)

        Catch ex As Exception

            ' No message box on a form that is closing or already disposed.
            If Not isClosing AndAlso Not Me.IsDisposed Then
                WELLEDEXMessageManager.ShowWELLEDEXMessage(
                    "Explorer clipboard transfer failed: " & ex.GetBaseException().Message,
                    MessageType.Warning,
                    Me,
                    "WELLEDEX Remote")
            End If

        Finally

            ' Released in Finally so one failed send does not block every later clipboard
            ' transfer.
            clipboardTransferQueue.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Forwards every protocol string raised by the chat window over the relay, not over the direct
    ''' channel. Only MSG and CALL|RING messages write log events.
    ''' </summary>
    Private Async Sub ChatForm_OutgoingProtocol(message As String)

        Dim isChatMessage As Boolean = message.StartsWith("CHAT|MSG|", StringComparison.Ordinal)
        Dim isCallRing As Boolean = message.StartsWith("CHAT|CALL|RING", StringComparison.Ordinal)

        If isCallRing Then
            WriteE2EEvent("CHAT_CALL_RING_SEND_HANDLER_ENTERED")
        End If

        If isChatMessage Then
            WriteE2EEvent("CHAT_MESSAGE_SENT")
            WriteE2EEvent("CHAT_PROTOCOL_FORWARD_HANDLER_ENTERED")
        End If

        ' Nothing is sent while the relay or the remote session is down. For chat messages the
        ' reason is logged with each flag's value.
        If relay Is Nothing OrElse
           Not relay.IsConnected OrElse
           Not isRemoteConnected OrElse
           isEndingSession Then

            If isChatMessage Then
                WriteE2EEvent("CHAT_PROTOCOL_FORWARD_SKIPPED|Relay=" &
                              If(relay Is Nothing, "False", relay.IsConnected.ToString()) &
                              "|Connected=" & isRemoteConnected.ToString() &
                              "|Ending=" & isEndingSession.ToString())
            End If

            Return
        End If

        Try

            Await relay.SendMessageAsync(message)

            If isChatMessage Then
                WriteE2EEvent("CHAT_PROTOCOL_FORWARDED")
            End If

            If isCallRing Then
                WriteE2EEvent("CHAT_CALL_RING_FORWARDED")
            End If

        Catch ex As Exception

            If isChatMessage Then
                WriteE2EEvent("CHAT_PROTOCOL_FORWARD_FAILED|" & ex.GetBaseException().Message)
            End If

            If isCallRing Then
                WriteE2EEvent("CHAT_CALL_RING_FORWARD_FAILED|" & ex.GetBaseException().Message)
            End If

            ' Failed CHAT|AUDIO| sends produce no dialog. Any other failure is reported on the
            ' chat window while it exists.
            If Not message.StartsWith("CHAT|AUDIO|", StringComparison.Ordinal) AndAlso
               chatForm IsNot Nothing AndAlso
               Not chatForm.IsDisposed Then

                Dim failureText As String = "Unable to send chat message: " & ex.GetBaseException().Message

                ' The code after the await may run off the chat form's thread. BeginInvoke moves
                ' the message box onto it, and the lambda checks disposal again because the form
                ' can close before the lambda runs.
                If chatForm.InvokeRequired Then

                    ' BeginInvoke throws once the window handle is gone; the failure notice is
                    ' then dropped.
                    Try

                        chatForm.BeginInvoke(Sub()

                                                 If Not chatForm.IsDisposed Then
                                                     WELLEDEXMessageManager.ShowWELLEDEXMessage(failureText, MessageType.Warning, chatForm, "WELLEDEX Remote")
                                                 End If

                                             End Sub)

                    Catch invokeEx As Exception

                    End Try

                Else

                    WELLEDEXMessageManager.ShowWELLEDEXMessage(failureText, MessageType.Warning, chatForm, "WELLEDEX Remote")

                End If

            End If

        End Try

    End Sub

End Class
