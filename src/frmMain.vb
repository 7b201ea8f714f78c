' Main window of the remote-control client. It owns the single RelayClient, the direct peer
' listener and session, the screen timer, and the chat and viewer windows. It also holds the
' session flags that the other partial files read. Relay messages reach
' relayListener_MessageReceived, move to the UI thread, and are dispatched by text to chat,
' reverse share, screen frames, mouse injection, incoming requests and connect results. Received
' frames are decoded by one background worker that keeps only the newest frame. The UI thread owns
' the displayed image. EndRemoteSession handles teardown once per session end.
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

Public Class frmMain

    Private relay As New RelayClient
    ''' <summary>
    ''' Set and cleared together with directFileSession. The channel counts as ready only when both
    ''' are non-Nothing and the session is connected.
    ''' </summary>
    Private fileTransfer As FileTransferManager = Nothing
    ''' <summary>
    ''' Nothing when no direct peer endpoints are saved or when the listener failed to start.
    ''' </summary>
    Private directPeerService As DirectPeerService = Nothing
    Private directFileSession As DirectPeerSession = Nothing
    Private clipboardMonitor As ClipboardFileDropMonitor = Nothing
    Private Const DirectPeerDefaultListenPort As Integer = 9001
    ''' <summary>
    ''' Resolved once per process. An environment variable can override the default 9001, and an
    ''' invalid value throws when frmMain is first initialised.
    ''' </summary>
    Private Shared ReadOnly DirectPeerListenPort As Integer = ResolveDirectPeerListenPort()
    ''' <summary>
    ''' The only peer ID whose direct session may be attached. ShowIncomingRequest and
    ''' EnsureDirectFileSessionAsync set it; StopDirectFileSession clears it.
    ''' </summary>
    Private activeDirectPeerRemoteID As String = String.Empty
    ''' <summary>
    ''' The ID the requester asked to connect to. It is kept for the whole session and cleared on
    ''' decline, on session end, or when the send fails.
    ''' </summary>
    Private pendingRemoteID As String = String.Empty
    ''' <summary>
    ''' Each semaphore holds one permit: the first serialises clipboard sends, the second serialises
    ''' setup of the direct channel.
    ''' </summary>
    Private ReadOnly clipboardTransferQueue As New SemaphoreSlim(1, 1)
    Private ReadOnly directFileConnectGate As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' A WinForms timer, so Tick runs on the UI thread; each tick captures and sends one outgoing
    ''' screen frame.
    ''' </summary>
    Private screenTimer As New System.Windows.Forms.Timer()

    Private fullScreenForm As frmRemoteFullScreen = Nothing

    Private chatForm As frmChat = Nothing
    Private chatToolbar As frmChatToolbar = Nothing

    ''' <summary>
    ''' True while a tick is capturing or sending. The reverse-share stop paths wait for it before
    ''' sending SCREEN_STOP.
    ''' </summary>
    Private isSendingScreen As Boolean = False

    ''' <summary>
    ''' One-shot request for fast capture on the next tick, set when streaming starts or resumes and
    ''' after an injected key.
    ''' </summary>
    Private forceNextScreenFrame As Boolean = False

    ''' <summary>
    ''' Incremented for every received frame. The decode worker compares it to drop a decoded frame
    ''' that a newer one has already replaced.
    ''' </summary>
    Private remoteFrameVersion As Integer = 0
    Private ReadOnly remoteFrameLock As New Object()

    ''' <summary>
    ''' The newest base64 frame not yet decoded. A new frame overwrites it, so at most one frame
    ''' waits.
    ''' </summary>
    Private latestRemoteFrame As String = Nothing
    Private remoteFrameWorkerRunning As Boolean = False

    ''' <summary>
    ''' Owned by this form. It is replaced and disposed only on the UI thread, in SetRemoteImage and
    ''' ClearRemoteScreen.
    ''' </summary>
    Private remoteDisplayImage As Image = Nothing

    ''' <summary>
    ''' True only while a relayed mouse move is setting the cursor position.
    ''' </summary>
    Private isRemoteMouseMove As Boolean = False

    ''' <summary>
    ''' The same object as relay, assigned in Load, so the Handles clause receives its
    ''' MessageReceived events.
    ''' </summary>
    Private WithEvents relayListener As RelayClient
    Private myRegisteredID As String = ""
    Private isRemoteConnected As Boolean = False
    Private isRequester As Boolean = False
    ''' <summary>
    ''' True during a teardown, so repeated end messages and the viewer's close handler do not start
    ''' a second one.
    ''' </summary>
    Private isEndingSession As Boolean = False
    Private isReverseShareActive As Boolean = False
    Private Const SessionEndedTitle As String = "Session Ended"
    Private Const SessionEndedMessage As String = "Session Ended"
    Private isClosing As Boolean = False
    Private isSafeClosing As Boolean = False
    Private ReadOnly e2eLogLock As New Object()
    ''' <summary>
    ''' These flags start False and are never reset here, so the first sent frame and the first
    ''' rendered frames are each logged once per form lifetime.
    ''' </summary>
    Private e2eScreenSentLogged As Boolean = False
    Private e2eFrameRenderedLogged As Boolean = False
    Private e2eReverseFrameRenderedLogged As Boolean = False

    ''' <summary>
    ''' Prevents a second incoming-request dialog from being stacked while one is open.
    ''' </summary>
    Private activeIncomingDialog As frmIncomingRequest = Nothing

    Public Event IncomingRequestReceived(requesterID As String)

    ''' <summary>
    ''' A blank variable gives 9001. For example, "9100" gives 9100, while "0", "70000" or "abc"
    ''' throws.
    ''' </summary>
    Private Shared Function ResolveDirectPeerListenPort() As Integer

        Dim configuredPort As String = Environment.GetEnvironmentVariable("ELLEFEN_TEST_DIRECT_PEER_PORT")

        If String.IsNullOrWhiteSpace(configuredPort) Then
            Return DirectPeerDefaultListenPort
        End If

        Dim parsedPort As Integer

        If Not Integer.TryParse(configuredPort, parsedPort) OrElse parsedPort < 1 OrElse parsedPort > 65535 Then
            Throw New InvalidOperationException("ELLEFEN_TEST_DIRECT_PEER_PORT must be a valid TCP port.")
        End If

        Return parsedPort

    End Function

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        txtRemoteID.Text = RemoteIDManager.GetRemoteID()
        Dim deterministicTargetID As String = Environment.GetEnvironmentVariable("ELLEFEN_TEST_TARGET_ID")
        ' An environment variable can prefill the connect box, but only with a well-formed 9-digit
        ' ID.
        If Not String.IsNullOrWhiteSpace(deterministicTargetID) AndAlso deterministicTargetID.Length = 9 AndAlso deterministicTargetID.All(AddressOf Char.IsDigit) Then
            txtConnectID.Text = deterministicTargetID
            WriteE2EEvent("TEST_TARGET_PREFILLED")
        End If
        relayListener = relay
        ' Starts the listener from saved endpoints; at startup a failure is only logged.
        ConfigureDirectPeerService()

        Try

            ' Clipboard monitoring is optional. If the monitor cannot be created it stays Nothing,
            ' and no clipboard file sends happen.
            clipboardMonitor = New ClipboardFileDropMonitor()
            AddHandler clipboardMonitor.FileDropClipboardChanged, AddressOf ClipboardMonitor_FileDropClipboardChanged
        Catch ex As Exception
        End Try

        ' The lambda discards the Async Sub call; the dialog method handles its own errors.
        AddHandler btnFileTransfer.Click, Sub()
                                              OpenFileTransferDialog()
                                          End Sub

        screenTimer.Interval = 50
        AddHandler screenTimer.Tick, AddressOf ScreenTimer_Tick

        ' Registration runs as a background loop. The continuation reads t.Exception only when the
        ' task faulted, which marks the exception as observed.
        RegisterWithRelayServerAsync().ContinueWith(
         Sub(t)
             Dim ex = t.Exception
         End Sub,
         TaskContinuationOptions.OnlyOnFaulted)

        RoundedPanelStyler.Apply(pnlIDCardNew, 20, Color.FromArgb(217, 224, 234), 2)
        RoundedPanelStyler.Apply(pnlConnectCardNew, 20, Color.FromArgb(217, 224, 234), 2)
        AppBranding.ApplyFormIcon(Me)

        ThemeManager.ApplyTheme(Me)

        ' The button's text names the theme it switches to, not the current one.
        If ThemeManager.CurrentTheme = AppTheme.Dark Then
            btnTheme.Text = "Light Mode"
        Else
            btnTheme.Text = "Dark Mode"
        End If
    End Sub
    ''' <summary>
    ''' After the dialog the listener is rebuilt. If a requester session still has no direct
    ''' channel, a background connect is tried again.
    ''' </summary>
    Private Sub btnSettings_Click(sender As Object, e As EventArgs) Handles btnSettings.Click
        Using settingsForm As New frmDirectPeerSettings()
            settingsForm.ShowDialog(GetChatDialogOwner())
        End Using

        ConfigureDirectPeerService()

        If isRemoteConnected AndAlso isRequester AndAlso directFileSession Is Nothing Then
            ConnectDirectFilePeerAsync(pendingRemoteID)
        End If
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click

        If txtConnectID IsNot Nothing AndAlso Not txtConnectID.IsDisposed Then

            txtConnectID.Focus()
            txtConnectID.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the listener from scratch, except while a session is live with an attached channel.
    ''' In that case it returns early so the active channel is not torn down.
    ''' </summary>
    Private Sub ConfigureDirectPeerService(Optional throwOnError As Boolean = False)

        If isRemoteConnected AndAlso directFileSession IsNot Nothing Then
            Return
        End If

        If directPeerService IsNot Nothing Then
            Try
                ' Waits synchronously for the old listener to stop before the new one is started
                ' on the same port.
                directPeerService.StopAsync().GetAwaiter().GetResult()
            Catch ex As Exception

            End Try
            directPeerService.Dispose()
            directPeerService = Nothing
        End If

        Try
            Dim configs = DirectPeerEndpointStore.LoadAll()

            ' With no saved peers directPeerService stays Nothing, which callers treat as "not
            ' configured".
            If configs.Count = 0 Then
                Return
            End If

            directPeerService = New DirectPeerService()
            ' Handlers are attached before Start, so a session accepted right away is still
            ' delivered.
            AddHandler directPeerService.SessionAccepted, AddressOf DirectPeerService_SessionAccepted
            AddHandler directPeerService.SessionClosed, AddressOf DirectPeerService_SessionClosed
            directPeerService.Start(txtRemoteID.Text.Trim(), DirectPeerListenPort, configs)
        Catch ex As Exception
            ' A partly started service is disposed, so callers see Nothing rather than an instance
            ' that is not listening.
            If directPeerService IsNot Nothing Then
                directPeerService.Dispose()
                directPeerService = Nothing
            End If

            Dim failureMessage As String = ex.GetBaseException().Message
            WriteE2EEvent("DIRECT_FILE_LISTENER_START_FAILED|" & failureMessage)

            ' Only interactive callers want the error; the others rely on the logged event.
            If throwOnError Then
                Throw New InvalidOperationException(
                    "The secure file-transfer listener could not start on TCP " &
                    DirectPeerListenPort.ToString() &
                    ": " & failureMessage &
                    " Check whether another WELLEDEX Remote instance is using the port and allow the port through Windows Firewall.",
                    ex)
            End If
        End Try
    End Sub

    Private Sub btnCopyID_Click(sender As Object, e As EventArgs) Handles btnCopyID.Click

        Dim currentID As String = txtRemoteID.Text

        If currentID <> "" Then

            Clipboard.SetText(currentID)

            WELLEDEXMessageManager.ShowWELLEDEXMessage("Remote ID Copied Successfully", MessageType.Success, Me, "WELLEDEX Remote")

        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and re-posts itself when called from any other thread. A request that
    ''' arrives while a dialog is already open is ignored.
    ''' </summary>
    Private Sub ShowIncomingRequest(requesterID As String)

        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

        If Me.InvokeRequired Then

            Me.BeginInvoke(Sub()

                               ShowIncomingRequest(requesterID)
                           End Sub)

            Return
        End If
        If activeIncomingDialog Is Nothing OrElse activeIncomingDialog.IsDisposed Then
            ' On the acceptor, the requester's ID becomes the only peer whose inbound direct
            ' session will be kept.
            activeDirectPeerRemoteID = requesterID
            Dim incomingDialog As New frmIncomingRequest()
            activeIncomingDialog = incomingDialog

            incomingDialog.MainForm = Me
            incomingDialog.RequesterRemoteID = requesterID

            WriteE2EEvent("INCOMING_DIALOG_OPENED")

            ' When the auto-accept environment variable is "1", the dialog accepts by itself once
            ' it is shown.
            If Environment.GetEnvironmentVariable("ELLEFEN_E2E_AUTO_ACCEPT") = "1" Then
                AddHandler incomingDialog.Shown,
                    Async Sub()
                        WriteE2EEvent("INCOMING_DIALOG_AUTO_ACCEPT")
                        Await incomingDialog.AcceptForE2EAsync()
                    End Sub
            End If

            Try
                ' Modal, so this handler waits for the user's answer. Finally clears the guard and
                ' disposes the dialog even if showing it throws.
                incomingDialog.ShowDialog(Me)
            Finally
                activeIncomingDialog = Nothing

                incomingDialog.Dispose()

            End Try
        End If

    End Sub
    ''' <summary>
    ''' Single dispatcher for relay messages. Chat types are logged at once; the handler then
    ''' re-posts itself to the UI thread, so everything after that point runs there. Checks are
    ''' tested in order and the first match returns, so a message matching none of them is ignored.
    ''' </summary>
    Private Sub relayListener_MessageReceived(ByVal message As String) Handles relayListener.MessageReceived

        If String.IsNullOrEmpty(message) OrElse isClosing Then Return

        If message.StartsWith("CHAT|", StringComparison.Ordinal) Then

            ' For example, "CHAT|MSG|hi" is logged as "CHAT_RELAY_CALLBACK|MSG".
            Dim diagnosticParts = message.Split("|"c)

            If diagnosticParts.Length > 1 Then

                WriteE2EEvent("CHAT_RELAY_CALLBACK|" & diagnosticParts(1))

            End If

        End If

        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

        If Me.InvokeRequired Then

            Me.BeginInvoke(Sub()

                               relayListener_MessageReceived(message)

                           End Sub)

            Return
        End If

        If message.StartsWith("CHAT|", StringComparison.Ordinal) Then

            If message.StartsWith("CHAT|MSG|", StringComparison.Ordinal) Then

                WriteE2EEvent("CHAT_MESSAGE_RECEIVED")

            ElseIf message.StartsWith("CHAT|CALL|RING", StringComparison.Ordinal) Then

                WriteE2EEvent("CHAT_CALL_RING_RECEIVED")

            End If

            ' Text messages, voice notes and call rings open the chat window. Other chat kinds
            ' reach only a window that is already open.
            If message.StartsWith("CHAT|MSG|", StringComparison.Ordinal) OrElse
               message.StartsWith("CHAT|VOICE|", StringComparison.Ordinal) OrElse
               message.StartsWith("CHAT|CALL|RING", StringComparison.Ordinal) Then

                OpenChatWindow()
            End If

            If chatForm IsNot Nothing AndAlso Not chatForm.IsDisposed Then

                chatForm.HandleIncomingProtocol(message)

            End If

            ' FILE| messages on the relay are ignored; file transfers use FileTransferManager over
            ' the direct peer session.
            Return
        ElseIf message.StartsWith("FILE|", StringComparison.Ordinal) Then


            Return
        End If

        If message = "REVERSE_SHARE_START" Then

            ' Only the acceptor reacts, and only when reverse share is not already active.
            If Not isRequester AndAlso isRemoteConnected AndAlso Not isClosing AndAlso Not isEndingSession AndAlso Not isReverseShareActive Then

                BeginReverseShareReceiverAsync()

            End If
            Return

        ElseIf message = "REVERSE_SHARE_STOP" Then

            ' The acceptor closes its reverse-share viewer and resumes streaming its own desktop
            ' with a forced fast frame.
            If Not isRequester Then

                isReverseShareActive = False

                CloseReverseShareFullScreen()

                If isRemoteConnected AndAlso Not isClosing AndAlso Not isEndingSession Then

                    forceNextScreenFrame = True

                    screenTimer.Interval = 50

                    If Not screenTimer.Enabled Then

                        screenTimer.Start()
                    End If
                End If

                WriteE2EEvent("REVERSE_SHARE_STOPPED")

            End If
            Return
        ElseIf message = "REVERSE_SHARE_STOPPED" Then

            ' Only a requester that is still sharing needs to stop; a late or repeated message is
            ' ignored.
            If isRequester AndAlso isReverseShareActive Then

                StopReverseShareFromPeerAsync()
            End If
            Return
        End If

        If message = "SCREEN_STOP" Then

            ClearRemoteScreen()
            Return

        End If

        ' Expected form is "SCREEN|field|base64", and everything after the second bar is the
        ' image; for example, "SCREEN|7|iVBO..." gives "iVBO...". Without a second bar the message
        ' falls through to the remaining checks.
        If message.StartsWith("SCREEN|") Then

            Dim firstSeparatorIndex As Integer = message.IndexOf("|"c)
            Dim secondSeparatorIndex As Integer = message.IndexOf("|"c, firstSeparatorIndex + 1)

            If secondSeparatorIndex > 0 Then

                Dim base64Image = message.Substring(secondSeparatorIndex + 1)

                DisplayRemoteScreen(base64Image)

                Return

            End If
        End If

        If message.StartsWith("MOUSE|CLICK|") Then
            ' Dropped unless this side may currently be controlled (see CanAcceptRemoteInput).
            If Not CanAcceptRemoteInput() Then Return
            WriteE2EEvent("MOUSE_CLICK_RECEIVED|" & message)

            Dim parts As String() = message.Split("|"c)

            ' Format "MOUSE|CLICK|button|x|y": exactly five fields with integer coordinates, used
            ' directly as screen pixels.
            If parts.Length = 5 Then

                Dim x As Integer
                Dim y As Integer

                If Integer.TryParse(parts(3), x) AndAlso
                   Integer.TryParse(parts(4), y) Then

                    Dim point As New Point(x, y)
                    Dim button As String = parts(2)

                    ' Posted rather than run inline, so the cursor move and the click run after
                    ' this handler has returned.
                    Me.BeginInvoke(Sub()

                                       Cursor.Position = point

                                       If button = "LEFT" Then

                                           ' A press then a release at the cursor position just
                                           ' set (dx and dy are zero) make one click. A button
                                           ' name other than LEFT or RIGHT only moves the cursor.
                                           mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, UIntPtr.Zero)
                                           mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, UIntPtr.Zero)

                                       ElseIf button = "RIGHT" Then

                                           mouse_event(MOUSEEVENTF_RIGHTDOWN, 0, 0, 0, UIntPtr.Zero)
                                           mouse_event(MOUSEEVENTF_RIGHTUP, 0, 0, 0, UIntPtr.Zero)

                                       End If
                                   End Sub)

                    Return

                End If
            End If
        End If

        If message.StartsWith("MOUSE|MOVE|") Then
            If Not CanAcceptRemoteInput() Then Return
            WriteE2EEvent("MOUSE_MOVE_RECEIVED|" & message)

            Dim parts As String() = message.Split("|"c)

            ' Format "MOUSE|MOVE|x|y|w|h": a position in a w×h remote frame, scaled to the primary
            ' screen. For example, 960,540 in 1920×1080 becomes 640,360 on a 1280×720 screen.
            If parts.Length = 6 Then

                Dim x As Integer
                Dim y As Integer
                Dim remoteWidth As Integer
                Dim remoteHeight As Integer

                If Integer.TryParse(parts(2), x) AndAlso
                   Integer.TryParse(parts(3), y) AndAlso
                   Integer.TryParse(parts(4), remoteWidth) AndAlso
                   Integer.TryParse(parts(5), remoteHeight) AndAlso
                   remoteWidth > 0 AndAlso
                   remoteHeight > 0 Then

                    Me.BeginInvoke(Sub()

                                       isRemoteMouseMove = True

                                       Try

                                           Dim localBounds As Rectangle = Screen.PrimaryScreen.Bounds
                                           ' Multiplying before dividing keeps precision; "/"
                                           ' yields a Double and CInt rounds it. For example,
                                           ' 1919*1280/1920 = 1279.33 becomes 1279.
                                           Dim mappedX As Integer = CInt((x * localBounds.Width) / remoteWidth)
                                           Dim mappedY As Integer = CInt((y * localBounds.Height) / remoteHeight)

                                           ' Clamped onto the screen. For example, x=2000 from a
                                           ' 1920-wide frame maps to 1333 and is clamped to 1279
                                           ' on a 1280-wide screen; negative values become 0.
                                           mappedX = Math.Max(0, Math.Min(mappedX, localBounds.Width - 1))
                                           mappedY = Math.Max(0, Math.Min(mappedY, localBounds.Height - 1))

                                           Cursor.Position = New Point(mappedX, mappedY)

                                       Finally

                                           isRemoteMouseMove = False

                                       End Try
                                   End Sub)

                    Return

                End If
            End If
        End If

        If message.StartsWith("INCOMING|") Then

            ' The trimmed text after the prefix is the requester's ID; a blank ID is ignored.
            Dim requesterID As String = message.Substring("INCOMING|".Length).Trim()

            If requesterID <> "" Then

                ShowIncomingRequest(requesterID)

            End If

            Return

        End If

        If message = "CONNECT_SENT" Then

            UpdateConnectionUI("● Request Sent", Color.FromArgb(217, 154, 34), False)

            ' The success message box is skipped when the no-modal environment variable is "1"; a
            ' log event is written instead.
            If Environment.GetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES") <> "1" Then
                WELLEDEXMessageManager.ShowWELLEDEXMessage("Connection Request Sent Successfully", MessageType.Success, Me, "WELLEDEX Remote")
            Else
                WriteE2EEvent("CONNECT_SENT_MODAL_SUPPRESSED")
            End If

            Return

        End If

        ' Relay refusals share one warning. The status resets to Disconnected only when no session
        ' is live, so a refusal during a session leaves that session untouched.
        If message = "REMOTE_NOT_FOUND" OrElse
           message = "CANNOT_CONNECT_SELF" OrElse
           message = "REQUEST_ALREADY_PENDING" OrElse
           message = "REQUEST_SEND_FAILED" OrElse
           message = "INVALID_PENDING_REQUEST" OrElse
           message = "REQUESTER_NOT_FOUND" OrElse
           message = "YOU_ARE_ALREADY_CONNECTED" OrElse
           message = "TARGET_ALREADY_CONNECTED" Then
            If Not isRemoteConnected Then
                UpdateConnectionUI("● Disconnected", Color.Gray, True)
            End If

            ' The default text covers REMOTE_NOT_FOUND.
            Dim alertMessage As String = "Remote Computer Not Found"

            If message = "CANNOT_CONNECT_SELF" Then

                alertMessage = "You Cannot Connect To Your Own ID"

            ElseIf message = "REQUEST_ALREADY_PENDING" Then

                alertMessage = "A Connection Request Is Already Pending For This Remote ID"

            ElseIf message = "REQUEST_SEND_FAILED" Then

                alertMessage = "Unable To Send Connection Request"

            ElseIf message = "INVALID_PENDING_REQUEST" Then

                alertMessage = "Invalid Or Expired Connection Request"

            ElseIf message = "REQUESTER_NOT_FOUND" Then

                alertMessage = "Requester Computer Is Not Connected"

            ElseIf message = "YOU_ARE_ALREADY_CONNECTED" Then

                alertMessage = "This PC Is Already Connected. Disconnect The Current Session First."

            ElseIf message = "TARGET_ALREADY_CONNECTED" Then

                alertMessage = "Target PC Is Already Connected."

            End If

            WELLEDEXMessageManager.ShowWELLEDEXMessage(alertMessage, MessageType.Warning, Me, "WELLEDEX Remote")

            Return

        End If

        ' "CONNECTION_ACCEPTED|..." reaches the requester and "ACCEPT_CONFIRMED" reaches the
        ' acceptor, so the prefix decides this side's role.
        If message.StartsWith("CONNECTION_ACCEPTED|") OrElse message = "ACCEPT_CONFIRMED" Then

            WriteE2EEvent("CONNECTION_ACCEPTED|" & message)
            isRequester = message.StartsWith("CONNECTION_ACCEPTED|")
            isEndingSession = False

            UpdateConnectionUI("● Connected", Color.FromArgb(22, 134, 92), False)

            ' Only the acceptor streams its desktop at session start.
            If Not isRequester AndAlso Not screenTimer.Enabled Then
                screenTimer.Start()
            End If

            If isRequester Then

                OpenRemoteFullScreen()
                ' The requester opens the direct file channel in the background, without any
                ' prompt.
                ConnectDirectFilePeerAsync(pendingRemoteID)

            Else

                ' Receiver opens a lightweight toolbar, not a duplicate full screen.
                Me.WindowState = FormWindowState.Minimized
                ShowAcceptorChatToolbar()
                WriteE2EEvent("ACCEPTOR_MAIN_MINIMIZED")

            End If

            Return

        End If

        If message = "DECLINE_CONFIRMED" OrElse message.StartsWith("CONNECTION_DECLINED|") Then

            ' Drops any direct channel so a declined request leaves nothing attached.
            StopDirectFileSession()

            pendingRemoteID = String.Empty

            UpdateConnectionUI("● Connection Declined", Color.FromArgb(214, 69, 69), True)

            WELLEDEXMessageManager.ShowWELLEDEXMessage("Connection Declined", MessageType.Warning, Me, "WELLEDEX Remote")

            Return

        End If
        If message.StartsWith("CONNECTION_ERROR|") Then

            If isClosing Then Return

            ' A relay error during a session ends it with the "interrupted" notice. Without a
            ' session, only the status changes to reconnecting.
            If isRemoteConnected Then

                EndRemoteSession(True, False)

            Else

                UpdateConnectionUI("● Reconnecting...", Color.FromArgb(217, 154, 34), False)

            End If

            Return

        End If

        If message = "REMOTE_USER_ENDED" Then

            ' The peer ended the session on purpose, so the notice is shown as a normal end.
            EndRemoteSession(False, True)

            Return

        End If

        If message = "REMOTE_DISCONNECTED" Then

            ' The notice is shown only to a requester that is not already ending the session
            ' itself.
            EndRemoteSession(isRequester AndAlso Not isEndingSession, False)

            Return

        End If

    End Sub

    ''' <summary>
    ''' Besides the label, this sets isRemoteConnected from the status text: True when it contains
    ''' "Connected" but not "Disconnected", ignoring case. For example, "● Connected" gives True,
    ''' while "● Disconnected" and "● Registered Successfully" give False.
    ''' </summary>
    Public Sub UpdateConnectionUI(statusText As String, statusColor As Color, connectEnabled As Boolean)

        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

        If Me.InvokeRequired Then

            Me.BeginInvoke(Sub() UpdateConnectionUI(statusText, statusColor, connectEnabled))
            Return

        End If
        ' Every caller therefore sets the session flag through the text it passes, so rewording a
        ' status string changes the connection state.
        isRemoteConnected = statusText.IndexOf("Connected", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                        statusText.IndexOf("Disconnected", StringComparison.OrdinalIgnoreCase) < 0

        lblConnectionStatus.Text = statusText
        lblConnectionStatus.ForeColor = statusColor

        btnConnectNow.Enabled = connectEnabled

        WriteE2EEvent("CONNECTION_UI_UPDATED|" & If(isRemoteConnected, "CONNECTED", "DISCONNECTED") & "|CONNECT_ENABLED=" & connectEnabled.ToString())
    End Sub

    Private Sub pnlMain_Paint(sender As Object, e As PaintEventArgs) Handles pnlMain.Paint
    End Sub

    ''' <summary>
    ''' Stores only the newest frame and starts the single decode worker if it is not running. A
    ''' slow decode then skips stale frames instead of queuing them.
    ''' </summary>
    Private Sub DisplayRemoteScreen(base64Image As String)

        If String.IsNullOrEmpty(base64Image) Then
            Return
        End If

        Dim shouldStartWorker As Boolean = False

        ' Storing the frame and checking the running flag under the same lock as the worker's exit
        ' check ensures a stored frame is never left without a running worker.
        SyncLock remoteFrameLock

            latestRemoteFrame = base64Image
            Threading.Interlocked.Increment(remoteFrameVersion)

            If Not remoteFrameWorkerRunning Then

                remoteFrameWorkerRunning = True
                shouldStartWorker = True

            End If

        End SyncLock

        If shouldStartWorker Then

            Task.Run(
                Sub()
                    ProcessLatestRemoteFrames()
                End Sub)

        End If

    End Sub

    ''' <summary>
    ''' Worker loop: it takes and clears the pending frame under the lock, decodes it outside the
    ''' lock, and posts the bitmap to the UI thread. It exits, clearing the running flag under the
    ''' lock, when no frame is pending.
    ''' </summary>
    Private Sub ProcessLatestRemoteFrames()

        Try

            While True

                Dim frameText As String = Nothing
                Dim frameVersion As Integer = 0

                SyncLock remoteFrameLock

                    If latestRemoteFrame Is Nothing Then

                        remoteFrameWorkerRunning = False
                        Exit While

                    End If

                    frameText = latestRemoteFrame
                    latestRemoteFrame = Nothing
                    ' CompareExchange with equal values is an atomic read of the version at the
                    ' moment this frame was taken.
                    frameVersion = Threading.Interlocked.CompareExchange(remoteFrameVersion, 0, 0)

                End SyncLock

                Dim decodedImage As Image = Nothing

                Try

                    Dim imageBytes = Convert.FromBase64String(frameText)

                    Using imageStream As New MemoryStream(imageBytes)

                        Using decodedFromStream As Image = Image.FromStream(imageStream)

                            ' Copied into a new Bitmap, because an image from Image.FromStream
                            ' needs its stream kept open, and Using closes that stream.
                            decodedImage = New Bitmap(decodedFromStream)

                        End Using
                    End Using

                    imageBytes = Nothing
                    frameText = Nothing

                    ' A newer frame arrived during decoding, so this one is dropped and the loop
                    ' decodes the newer frame. For example, version 7 was taken and 8 has arrived.
                    If frameVersion <> Threading.Interlocked.CompareExchange(remoteFrameVersion, 0, 0) Then

                        decodedImage.Dispose()
                        decodedImage = Nothing

                        Continue While

                    End If

                    ' The form is gone: pending work is discarded and the worker stops.
                    If Me.IsDisposed OrElse Not Me.IsHandleCreated Then

                        decodedImage.Dispose()
                        decodedImage = Nothing

                        SyncLock remoteFrameLock
                            latestRemoteFrame = Nothing
                            remoteFrameWorkerRunning = False
                        End SyncLock

                        Return

                    End If

                    ' Ownership passes to SetRemoteImage; the local variable is cleared so the
                    ' Catch below cannot dispose the image.
                    Dim newImage As Image = decodedImage
                    decodedImage = Nothing

                    Me.BeginInvoke(Sub()

                                       SetRemoteImage(newImage)

                                   End Sub)

                Catch ex As Exception

                    ' A frame with invalid base64 or image data is skipped, and the loop goes on
                    ' to the next frame.
                    If decodedImage IsNot Nothing Then
                        decodedImage.Dispose()
                    End If

                End Try

            End While

        Catch ex As Exception

            ' After an unexpected error the flag is cleared, so the next frame starts a new
            ' worker.
            SyncLock remoteFrameLock
                remoteFrameWorkerRunning = False
            End SyncLock

        End Try

    End Sub

    ''' <summary>
    ''' UI thread only. Takes ownership of newImage: it is disposed at once if the form is gone,
    ''' otherwise it becomes the displayed image and is passed to a visible viewer. The previous
    ''' image is disposed only after the viewer has received the new one.
    ''' </summary>
    Private Sub SetRemoteImage(newImage As Image)

        If Me.IsDisposed Then

            If newImage IsNot Nothing Then newImage.Dispose()

            Return

        End If

        Dim oldImage As Image = remoteDisplayImage

        remoteDisplayImage = newImage

        If Not e2eFrameRenderedLogged Then
            e2eFrameRenderedLogged = True
            WriteE2EEvent("SCREEN_RENDERED|" & newImage.Width.ToString() & "x" & newImage.Height.ToString())
        End If

        If fullScreenForm IsNot Nothing AndAlso
           Not fullScreenForm.IsDisposed AndAlso
           fullScreenForm.Visible Then

            fullScreenForm.UpdateRemoteImage(newImage)
            If isReverseShareActive AndAlso Not isRequester AndAlso Not e2eReverseFrameRenderedLogged Then
                e2eReverseFrameRenderedLogged = True
                WriteE2EEvent("REVERSE_SCREEN_RENDERED|" & newImage.Width.ToString() & "x" & newImage.Height.ToString())
            End If

        End If

        If oldImage IsNot Nothing Then oldImage.Dispose()

    End Sub

    ''' <summary>
    ''' Callable from any thread. It re-posts to the UI thread, then drops the displayed image,
    ''' blanks a visible viewer and disposes the old image.
    ''' </summary>
    Private Sub ClearRemoteScreen()

        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

        If Me.InvokeRequired Then

            Me.BeginInvoke(Sub() ClearRemoteScreen())
            Return

        End If

        Dim oldImage As Image = remoteDisplayImage
        remoteDisplayImage = Nothing

        If fullScreenForm IsNot Nothing AndAlso
           Not fullScreenForm.IsDisposed AndAlso
           fullScreenForm.Visible Then

            fullScreenForm.ClearRemoteImage()

        End If

        If oldImage IsNot Nothing Then oldImage.Dispose()

    End Sub

    Private Sub btnTheme_Click(sender As Object, e As EventArgs) Handles btnTheme.Click

        ' The status text, colour and connect-button state are captured and reapplied after the
        ' theme change. Reapplying goes through UpdateConnectionUI, which derives the same
        ' isRemoteConnected value from the same text.
        Dim currentStatusText = lblConnectionStatus.Text
        Dim currentStatusColor = lblConnectionStatus.ForeColor
        Dim currentConnectEnabled = btnConnectNow.Enabled

        If ThemeManager.CurrentTheme = AppTheme.Light Then

            ThemeManager.SetTheme(Me, AppTheme.Dark)
            btnTheme.Text = "Light Mode"

        Else

            ThemeManager.SetTheme(Me, AppTheme.Light)
            btnTheme.Text = "Dark Mode"

        End If

        UpdateConnectionUI(currentStatusText, currentStatusColor, currentConnectEnabled)
    End Sub

    Private Function GetChatDialogOwner() As Form
        If chatForm IsNot Nothing AndAlso
           Not chatForm.IsDisposed AndAlso
           chatForm.Visible Then

            Return chatForm
        End If

        If fullScreenForm IsNot Nothing AndAlso
           Not fullScreenForm.IsDisposed AndAlso
           fullScreenForm.Visible Then

            Return fullScreenForm
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Callback for FileTransferManager. It returns the full destination path for an incoming FILE,
    ''' FOLDER or CLIPBOARD item, or Nothing when the user cancels. Any other kind gets the
    ''' save-file dialog.
    ''' </summary>
    Private Function SelectIncomingTransferDestination(kind As String,
                                                       displayName As String,
                                                       transferID As String) As String

        If String.Equals(kind, "FILE", StringComparison.OrdinalIgnoreCase) Then
            ' When the end-to-end destination variable is set, an incoming FILE goes straight to
            ' that path and its parent directory is created.
            Dim automaticDestination As String = Environment.GetEnvironmentVariable("ELLEFEN_E2E_FILE_DESTINATION")
            If Not String.IsNullOrWhiteSpace(automaticDestination) Then
                Dim fullPath As String = Path.GetFullPath(automaticDestination)
                Dim parent As String = Path.GetDirectoryName(fullPath)
                If Not String.IsNullOrWhiteSpace(parent) Then Directory.CreateDirectory(parent)
                WriteE2EEvent("DIRECT_FILE_DESTINATION_SELECTED|" & fullPath)
                Return fullPath
            End If
        End If

        ' A minimised main form is restored to own the dialog and minimised again in Finally. When
        ' the viewer is visible it owns the dialog, and the main form stays minimised.
        Dim restoreAfterSelection As Boolean =
            WindowState = FormWindowState.Minimized
        Dim dialogOwner As Form = Me

        If fullScreenForm IsNot Nothing AndAlso
           Not fullScreenForm.IsDisposed AndAlso
           fullScreenForm.Visible Then

            dialogOwner = fullScreenForm

        ElseIf restoreAfterSelection Then

            WindowState = FormWindowState.Normal
            Activate()
        End If

        Try
            If kind = "FOLDER" OrElse
               kind = "CLIPBOARD" Then

                Using dialog As New FolderBrowserDialog()
                    dialog.Description =
                        If(kind = "CLIPBOARD",
                           "Choose a destination for the incoming Explorer clipboard items.",
                            "Choose where to save the incoming folder: " & GetSafeTransferName(displayName))

                    If dialog.ShowDialog(dialogOwner) = DialogResult.OK Then
                        If kind = "CLIPBOARD" Then
                            ' Clipboard items go into a new subfolder named from the first 8
                            ' characters of the transfer ID.
                            Return System.IO.Path.Combine(
                                dialog.SelectedPath,
                                "ElleFen Clipboard Items - " & transferID.Substring(0, 8))
                        End If

                        Return System.IO.Path.Combine(
                            dialog.SelectedPath,
                            GetSafeTransferName(displayName))
                    End If

                End Using

                Return Nothing
            End If

            Using dialog As New SaveFileDialog()
                dialog.Title = "Save incoming file"
                dialog.FileName = GetSafeTransferName(displayName)
                dialog.OverwritePrompt = True

                If dialog.ShowDialog(dialogOwner) = DialogResult.OK Then
                    Return dialog.FileName
                End If
            End Using

            Return Nothing
        Finally
            ' Minimises the form again only if it was the dialog owner, matching the restore
            ' above.
            If restoreAfterSelection AndAlso
               dialogOwner Is Me AndAlso
               Not Me.IsDisposed Then

                WindowState = FormWindowState.Minimized
            End If
        End Try
    End Function

    ''' <summary>
    ''' Turns a sender-supplied name into a single file name. GetFileName drops directory parts,
    ''' invalid characters become "_", blank, "." and ".." become "Received", and the result is cut
    ''' to 180 characters. For example, "..\docs\report?.txt" becomes "report_.txt".
    ''' </summary>
    Private Function GetSafeTransferName(value As String) As String
        Dim name As String = Path.GetFileName(If(value, String.Empty))

        For Each invalidCharacter In Path.GetInvalidFileNameChars()
            name = name.Replace(invalidCharacter, "_"c)
        Next

        name = name.Trim()

        If name = String.Empty OrElse name = "." OrElse name = ".." Then
            name = "Received"
        End If

        If name.Length > 180 Then
            name = name.Substring(0, 180)
        End If

        Return name
    End Function

    ''' <summary>
    ''' Raised by the listener for an inbound session, possibly off the UI thread. The acceptor
    ''' keeps the session only if its remote ID matches activeDirectPeerRemoteID. The requester,
    ''' which connects outbound, disposes every inbound session.
    ''' </summary>
    Private Sub DirectPeerService_SessionAccepted(session As DirectPeerSession)

        If session Is Nothing Then Return

        ' A session that cannot be handed to the UI is disposed, not left open.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then

            session.Dispose()

            Return

        End If

        If Me.InvokeRequired Then

            Try

                ' BeginInvoke throws InvalidOperationException once the handle is gone; the
                ' session is then disposed.
                Me.BeginInvoke(New Action(Of DirectPeerSession)(AddressOf DirectPeerService_SessionAccepted), session)

            Catch ex As InvalidOperationException

                session.Dispose()

            End Try

            Return

        End If

        If isRequester OrElse String.IsNullOrWhiteSpace(activeDirectPeerRemoteID) OrElse Not String.Equals(session.RemoteID, activeDirectPeerRemoteID, StringComparison.Ordinal) Then

            session.Dispose()

            Return

        End If

        AttachDirectFileSession(session)

    End Sub

    ''' <summary>
    ''' Clears the channel only when the closed session belongs to the attached peer. Running
    ''' transfers are stopped, and the fields are cleared without disposing the session.
    ''' </summary>
    Private Sub DirectPeerService_SessionClosed(remoteID As String, reason As String)

        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

        If Me.InvokeRequired Then

            Try

                Me.BeginInvoke(New Action(Of String, String)(AddressOf DirectPeerService_SessionClosed), remoteID, reason)

            Catch ex As InvalidOperationException

            End Try

            Return

        End If

        If directFileSession IsNot Nothing AndAlso String.Equals(directFileSession.RemoteID, remoteID, StringComparison.Ordinal) Then

            If fileTransfer IsNot Nothing Then fileTransfer.StopAllTransfers()

            directFileSession = Nothing

            fileTransfer = Nothing

        End If

    End Sub

    ''' <summary>
    ''' UI thread. Makes session the current channel. A different previous session has its transfers
    ''' stopped and is disposed; then a new FileTransferManager is bound with both picker callbacks.
    ''' Attaching the same session again while a manager exists does nothing.
    ''' </summary>
    Private Sub AttachDirectFileSession(session As DirectPeerSession)

        If session Is Nothing OrElse Not session.IsConnected Then Return

        If ReferenceEquals(directFileSession, session) AndAlso fileTransfer IsNot Nothing Then Return

        If directFileSession IsNot Nothing AndAlso Not ReferenceEquals(directFileSession, session) Then

            If fileTransfer IsNot Nothing Then fileTransfer.StopAllTransfers()

            Try
                directFileSession.Dispose()

            Catch
            End Try

        End If

        directFileSession = session
        fileTransfer = New FileTransferManager(session)
        fileTransfer.SelectIncomingDestination = AddressOf SelectIncomingTransferDestination
        fileTransfer.SelectOutgoingSource = AddressOf SelectOutgoingTransferSource

        WriteE2EEvent("DIRECT_FILE_CHANNEL_READY|" & session.RemoteID)

    End Sub

    ''' <summary>
    ''' Full teardown. It also forgets the accepted peer ID, so no later inbound session is
    ''' attached.
    ''' </summary>
    Private Sub StopDirectFileSession()

        activeDirectPeerRemoteID = String.Empty

        If fileTransfer IsNot Nothing Then

            fileTransfer.StopAllTransfers()

            fileTransfer = Nothing

        End If

        If directFileSession IsNot Nothing Then

            Try

                directFileSession.Dispose()

            Catch ex As Exception

            End Try

            directFileSession = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Callback returning a path to send: a folder for FOLDER, a file for any other kind, or
    ''' Nothing on cancel. It follows the same owner and minimise-restore rule as the incoming
    ''' picker.
    ''' </summary>
    Private Function SelectOutgoingTransferSource(kind As String) As String

        Dim pickerOwner As Form = Me
        If fullScreenForm IsNot Nothing AndAlso
           Not fullScreenForm.IsDisposed AndAlso
           fullScreenForm.Visible Then

            pickerOwner = fullScreenForm

        End If
        Dim restoreAfterPicker As Boolean =
            WindowState = FormWindowState.Minimized AndAlso
            pickerOwner Is Me

        If restoreAfterPicker Then

            WindowState = FormWindowState.Normal
            Activate()

        End If

        Try

            If kind = "FOLDER" Then

                Using dialog As New FolderBrowserDialog()

                    dialog.Description = "Select a folder to send to the remote computer"

                    If dialog.ShowDialog(pickerOwner) = DialogResult.OK Then Return dialog.SelectedPath

                    Return Nothing

                End Using

            Else

                Using dialog As New OpenFileDialog()

                    dialog.Title = "Select a file to send to the remote computer"

                    If dialog.ShowDialog(pickerOwner) = DialogResult.OK Then Return dialog.FileName

                    Return Nothing

                End Using

            End If

        Finally

            If restoreAfterPicker AndAlso Not Me.IsDisposed Then

                WindowState = FormWindowState.Minimized

            End If

        End Try

    End Function

    ''' <summary>
    ''' Creates the chat window once, with the peer ID for this side's role, and wires its events.
    ''' Later calls only show it, restore it, focus its input and mark messages read.
    ''' </summary>
    Private Sub OpenChatWindow()

        If Not isRemoteConnected OrElse isClosing OrElse isEndingSession Then Return

        ' Some peer ID must be known; the role chooses which one below.
        If String.IsNullOrWhiteSpace(pendingRemoteID) AndAlso
           String.IsNullOrWhiteSpace(activeDirectPeerRemoteID) Then

            Return

        End If

        If chatForm Is Nothing OrElse chatForm.IsDisposed Then
            chatForm = New frmChat()

            Dim chatPeerRemoteID As String =
                If(isRequester, pendingRemoteID, activeDirectPeerRemoteID)

            chatForm.SetPeer(chatPeerRemoteID)

            AddHandler chatForm.OutgoingProtocol, AddressOf ChatForm_OutgoingProtocol

            AddHandler chatForm.FileShareRequested, AddressOf OpenFileTransferDialog

            AddHandler chatForm.VoiceCallRequested, AddressOf ChatForm_VoiceCallRequested

            AddHandler chatForm.FormClosed, AddressOf ChatForm_FormClosed


        End If

        If Not chatForm.Visible Then chatForm.Show()

        If chatForm.WindowState = FormWindowState.Minimized Then chatForm.WindowState = FormWindowState.Normal

        chatForm.Activate()

        chatForm.FocusMessageInput()

        chatForm.MarkMessagesRead()

    End Sub

    Private Sub ChatForm_VoiceCallRequested()

        WriteE2EEvent("CHAT_CALL_BUTTON_REQUESTED")

        If chatForm IsNot Nothing AndAlso Not chatForm.IsDisposed Then

            chatForm.BeginOutgoingCall()

        End If

    End Sub

    ''' <summary>
    ''' Handlers are removed and the field cleared only for the current chat form, so an older
    ''' instance that closes late cannot clear a newer one.
    ''' </summary>
    Private Sub ChatForm_FormClosed(sender As Object, e As FormClosedEventArgs)

        If chatForm IsNot Nothing AndAlso ReferenceEquals(sender, chatForm) Then

            RemoveHandler chatForm.OutgoingProtocol, AddressOf ChatForm_OutgoingProtocol

            RemoveHandler chatForm.FileShareRequested, AddressOf OpenFileTransferDialog

            RemoveHandler chatForm.VoiceCallRequested, AddressOf ChatForm_VoiceCallRequested

            RemoveHandler chatForm.FormClosed, AddressOf ChatForm_FormClosed

            chatForm = Nothing

        End If

    End Sub


    ''' <summary>
    ''' Acceptor-only small window whose button opens chat. It is created once and left as is while
    ''' it is open.
    ''' </summary>
    Private Sub ShowAcceptorChatToolbar()

        If chatToolbar Is Nothing OrElse chatToolbar.IsDisposed Then

            chatToolbar = New frmChatToolbar()

            AddHandler chatToolbar.ChatClicked,
                AddressOf AcceptorChatToolbar_ChatClicked

            chatToolbar.Show()

            WriteE2EEvent("ACCEPTOR_CHAT_TOOLBAR_SHOWN")

        End If

    End Sub

    Private Sub AcceptorChatToolbar_ChatClicked()

        OpenChatWindow()

    End Sub

    ''' <summary>
    ''' Closes and disposes the toolbar and the chat window after removing their handlers.
    ''' ChatForm_FormClosed is removed before Close, so it does not run during the close.
    ''' </summary>
    Private Sub CloseChatUi()

        If chatToolbar IsNot Nothing AndAlso Not chatToolbar.IsDisposed Then

            RemoveHandler chatToolbar.ChatClicked,
                AddressOf AcceptorChatToolbar_ChatClicked

            chatToolbar.Close()
            chatToolbar.Dispose()

        End If

        chatToolbar = Nothing

        If chatForm IsNot Nothing AndAlso Not chatForm.IsDisposed Then

            RemoveHandler chatForm.OutgoingProtocol,
                AddressOf ChatForm_OutgoingProtocol

            RemoveHandler chatForm.FileShareRequested,
                AddressOf OpenFileTransferDialog

            RemoveHandler chatForm.VoiceCallRequested,
                AddressOf ChatForm_VoiceCallRequested

            RemoveHandler chatForm.FormClosed,
                AddressOf ChatForm_FormClosed

            chatForm.Close()
            chatForm.Dispose()

        End If

        chatForm = Nothing

    End Sub


    ''' <summary>
    ''' Creates the viewer only when none exists; further calls do nothing while it is open. Only
    ''' the requester may toggle reverse share. A frame already received is shown at once, and the
    ''' main form is minimised behind the viewer.
    ''' </summary>
    Private Sub OpenRemoteFullScreen(Optional isReverseShareWindow As Boolean = False)

        If Me.IsDisposed OrElse isClosing Then Return

        If fullScreenForm Is Nothing OrElse fullScreenForm.IsDisposed Then

            fullScreenForm = New frmRemoteFullScreen()

            fullScreenForm.Relay = relay
            fullScreenForm.FileTransferAction = Sub() OpenFileTransferDialog()

            fullScreenForm.ChatAction = Sub() OpenChatWindow()
            fullScreenForm.CanToggleReverseShare = isRequester
            fullScreenForm.SetReverseShareActive(isReverseShareActive)
            AddHandler fullScreenForm.ReverseShareToggleRequested, AddressOf FullScreenForm_ReverseShareToggleRequested
            If remoteDisplayImage IsNot Nothing Then

                fullScreenForm.UpdateRemoteImage(remoteDisplayImage)

            End If

            AddHandler fullScreenForm.FormClosed, AddressOf FullScreenForm_FormClosed

            Me.WindowState = FormWindowState.Minimized

            fullScreenForm.Show(Me)

            fullScreenForm.WindowState = FormWindowState.Maximized
            fullScreenForm.Activate()
            If isRequester Then
                WriteE2EEvent("REQUESTER_FULLSCREEN_OPENED")
            ElseIf isReverseShareWindow Then
                WriteE2EEvent("ACCEPTOR_REVERSE_FULLSCREEN_OPENED")
            End If
        End If

    End Sub


    ''' <summary>
    ''' Closes the acceptor's reverse-share viewer. Its handlers are removed before Close, so
    ''' FullScreenForm_FormClosed does not run.
    ''' </summary>
    Private Sub CloseReverseShareFullScreen()

        If fullScreenForm IsNot Nothing AndAlso Not fullScreenForm.IsDisposed Then

            Dim oldFullScreenForm As frmRemoteFullScreen = fullScreenForm
            fullScreenForm = Nothing

            RemoveHandler oldFullScreenForm.FormClosed, AddressOf FullScreenForm_FormClosed
            RemoveHandler oldFullScreenForm.ReverseShareToggleRequested, AddressOf FullScreenForm_ReverseShareToggleRequested
            oldFullScreenForm.Close()
            oldFullScreenForm.Dispose()
        End If

        ' The acceptor streams its own desktop again, so the main window is minimised as at
        ' session start.
        Me.WindowState = FormWindowState.Minimized

    End Sub

    ''' <summary>
    ''' Central teardown. isEndingSession makes it run once even when several end messages arrive.
    ''' It resets chat, the direct channel, screen streaming, the viewer and the flags, restores the
    ''' main form, and shows the notice when either argument is True. The role and the guard are
    ''' cleared last.
    ''' </summary>
    Private Sub EndRemoteSession(showInterrupted As Boolean,
        showSuccess As Boolean)

        If isEndingSession Then Return

        isEndingSession = True

        CloseChatUi()
        isReverseShareActive = False
        pendingRemoteID = String.Empty

        StopDirectFileSession()

        screenTimer.Stop()
        ClearRemoteScreen()

        If fullScreenForm IsNot Nothing AndAlso
           Not fullScreenForm.IsDisposed Then

            Dim oldFullScreenForm As frmRemoteFullScreen = fullScreenForm
            fullScreenForm = Nothing

            ' Handlers are removed first, so closing the viewer does not also run the requester's
            ' disconnect path in FullScreenForm_FormClosed.
            RemoveHandler oldFullScreenForm.FormClosed, AddressOf FullScreenForm_FormClosed
            RemoveHandler oldFullScreenForm.ReverseShareToggleRequested, AddressOf FullScreenForm_ReverseShareToggleRequested
            oldFullScreenForm.Close()
            oldFullScreenForm.Dispose()

        End If

        ' Set before the status update; UpdateConnectionUI would also derive False from the
        ' "Disconnected" text.
        isRemoteConnected = False
        UpdateConnectionUI("● Disconnected", Color.FromArgb(214, 69, 69), True)
        Me.WindowState = FormWindowState.Maximized
        Me.Show()
        Me.Activate()
        WriteE2EEvent("MAIN_FORM_RESTORED_AFTER_SESSION_END")

        If showInterrupted OrElse showSuccess Then
            WELLEDEXMessageManager.ShowWELLEDEXMessage(
                SessionEndedMessage,
                MessageType.Information,
                Me,
                SessionEndedTitle)
            WriteE2EEvent("SESSION_ENDED_INFORMATION_NOTIFICATION_SHOWN")
        End If

        isRequester = False
        isEndingSession = False

    End Sub

    Private ReadOnly _mainKeyboardController As New KeyboardController()

    ''' <summary>
    ''' Attached once the form has been shown. Relay messages then also reach
    ''' MainKeyboard_RelayMessageReceived, alongside the Handles-based dispatcher.
    ''' </summary>
    Private Sub frmMain_KeyboardIntegration_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Try
            _mainKeyboardController.AttachToForm(Me)
            AddHandler _mainKeyboardController.KeyboardMessageReady, AddressOf MainKeyboard_KeyboardMessageReady
            AddHandler relay.MessageReceived, AddressOf MainKeyboard_RelayMessageReceived
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handles only MOUSE|KEY| messages and uses the same input gate as mouse input. An environment
    ''' variable can turn injection off. Each injected key requests a fresh frame so the peer sees
    ''' its effect quickly.
    ''' </summary>
    Private Sub MainKeyboard_RelayMessageReceived(message As String)

        If String.IsNullOrWhiteSpace(message) OrElse Not message.StartsWith("MOUSE|KEY|", StringComparison.Ordinal) Then

            Return

        End If

        If Not CanAcceptRemoteInput() Then

            Return

        End If

        WriteE2EEvent("KEY_RECEIVED|" & message)

        If Environment.GetEnvironmentVariable("ELLEFEN_E2E_NO_INPUT_INJECT") = "1" Then

            Return

        End If

        Try

            _mainKeyboardController.ProcessRemoteMessage(message)
            RequestImmediateScreenRefresh()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends locally captured key messages to the peer only while both the relay and the session
    ''' are up; send errors are ignored.
    ''' </summary>
    Private Async Sub MainKeyboard_KeyboardMessageReady(message As String)

        Try

            If relay Is Nothing OrElse Not relay.IsConnected Then Return

            If Not isRemoteConnected Then Return

            Await relay.SendMessageAsync(message)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Forces a fast capture. While streaming is running and no frame is being sent, it runs a tick
    ''' at once instead of waiting for the timer.
    ''' </summary>
    Private Sub RequestImmediateScreenRefresh()

        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

        If Me.InvokeRequired Then

            Try

                Me.BeginInvoke(Sub() RequestImmediateScreenRefresh())

            Catch ex As InvalidOperationException

            End Try

            Return

        End If

        forceNextScreenFrame = True

        screenTimer.Interval = 50

        If screenTimer.Enabled AndAlso Not isSendingScreen Then

            ScreenTimer_Tick(Me, EventArgs.Empty)
        End If

    End Sub

    ''' <summary>
    ''' A second FormClosing handler that runs on both passes of the two-pass close. It releases
    ''' keys held locally and remotely before detaching the controller.
    ''' </summary>
    Private Sub frmMain_KeyboardIntegration_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        Try

            _mainKeyboardController.ReleaseLocalKeys()
            _mainKeyboardController.ReleaseRemoteKeys()
            _mainKeyboardController.Detach()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing unless ELLEFEN_E2E_LOG is set. The lock serialises appends from the UI and
    ''' worker threads. Each line is "&lt;UTC round-trip time&gt;|&lt;event&gt;", and write failures
    ''' are ignored.
    ''' </summary>
    Private Sub WriteE2EEvent(eventText As String)

        Dim logPath As String = Environment.GetEnvironmentVariable("ELLEFEN_E2E_LOG")

        If String.IsNullOrWhiteSpace(logPath) Then
            Return
        End If

        Try

            SyncLock e2eLogLock

                File.AppendAllText(logPath, DateTime.UtcNow.ToString("O") & "|" & eventText & Environment.NewLine)

            End SyncLock

        Catch ex As Exception
        End Try

    End Sub

End Class
