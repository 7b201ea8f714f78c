' A borderless chat window for one remote peer that speaks a pipe-delimited text protocol whose
' first field is CHAT. Everything it sends leaves through OutgoingProtocol, and the host feeds
' replies into HandleIncomingProtocol, which moves to the UI thread and branches on the second
' field. Text messages become bubbles through AddMessage, which also appends them to a per-peer
' log that SetPeer replays through LoadChatHistory. Voice calls are driven by three state flags
' that the call-panel buttons mirror, with live PCM carried as base64. Voice notes reuse the same
' capture path, are buffered under a lock, and travel as numbered chunks that are reassembled on
' arrival.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text

Public Class frmChat
    Inherits Form

    ''' <summary>
    ''' Set through SetPeer. Only an all-digit value turns on the history file; any other value,
    ''' including empty, leaves the chat unsaved.
    ''' </summary>
    Public Property PeerRemoteID As String = String.Empty

    ''' <summary>
    ''' Carries every outbound line: MSG with ID, UTC ticks and base64 body; DELIVERED or READ with
    ''' an ID; CALL with RING, ACCEPT, REJECT or END; AUDIO with base64 PCM; and VOICE with ID,
    ''' index, total and base64 chunk. AUDIO lines are raised from the audio capture callback rather
    ''' than from a UI event.
    ''' </summary>
    Public Event OutgoingProtocol(message As String)
    ''' <summary>
    ''' The attach button only raises this event. No file handling happens in this class.
    ''' </summary>
    Public Event FileShareRequested()
    ''' <summary>
    ''' The call button only raises this event. The RING line is sent only when BeginOutgoingCall
    ''' runs.
    ''' </summary>
    Public Event VoiceCallRequested()
    ''' <summary>
    ''' Raised after every local or remote reject or end, once the call UI and audio have been torn
    ''' down.
    ''' </summary>
    Public Event VoiceCallEnded()

    Private ReadOnly messagesPanel As New FlowLayoutPanel()
    Private ReadOnly messageInput As New TextBox()
    Private ReadOnly sendButton As New Button()
    Private ReadOnly callButton As New Button()
    Private ReadOnly emojiButton As New Button()
    Private ReadOnly attachButton As New Button()
    Private ReadOnly callPanel As New Panel()
    Private ReadOnly callStatus As New Label()
    Private ReadOnly acceptCallButton As New Button()
    Private ReadOnly rejectCallButton As New Button()
    Private ReadOnly endCallButton As New Button()
    Private ReadOnly muteButton As New Button()
    Private ReadOnly voiceButton As New Button()
    ''' <summary>
    ''' Shared by live calls and voice notes. recordingVoiceNote decides whether captured data goes
    ''' into the note buffer or onto the wire.
    ''' </summary>
    Private ReadOnly audioEngine As New VoiceAudioEngine()
    Private ReadOnly callTimer As New Timer()
    ''' <summary>
    ''' Not Nothing only while a voice note is being recorded. It is swapped and disposed only under
    ''' voiceNoteLock.
    ''' </summary>
    Private voiceNoteBuffer As MemoryStream = Nothing
    ' Held by the capture thread while it writes the note and by the UI thread while it swaps the buffer.
    Private ReadOnly voiceNoteLock As New Object()
    ''' <summary>
    ''' While True, AudioEngine_AudioCaptured writes into voiceNoteBuffer and sends nothing.
    ''' </summary>
    Private recordingVoiceNote As Boolean = False
    ''' <summary>
    ''' Start time for the one-second call timer's elapsed display.
    ''' </summary>
    Private callStartedAt As Date
    ''' <summary>
    ''' Partial incoming voice notes keyed by note ID. The inner map is sorted by chunk index, so
    ''' walking it yields the bytes in order whatever order the chunks arrived in.
    ''' </summary>
    Private ReadOnly incomingVoiceChunks As New Dictionary(Of String, SortedDictionary(Of Integer, Byte()))()
    ''' <summary>
    ''' The chunk total announced by the first chunk of each pending note. A later chunk with a
    ''' different total discards the note.
    ''' </summary>
    Private ReadOnly incomingVoiceTotals As New Dictionary(Of String, Integer)()
    ''' <summary>
    ''' Complete PCM of sent and received voice notes, looked up by ID each time a play button is
    ''' clicked.
    ''' </summary>
    Private ReadOnly voiceNotes As New Dictionary(Of String, Byte())()
    Private ReadOnly peerLabel As New Label()
    ''' <summary>
    ''' The status label of each bubble keyed by message ID, so delivery and read receipts can
    ''' rewrite it. A repeated ID points at the newest bubble only.
    ''' </summary>
    Private ReadOnly deliveryLabels As New Dictionary(Of String, Label)()
    Private ReadOnly messageBodies As New Dictionary(Of String, String)()
    ''' <summary>
    ''' IDs of received messages not yet acknowledged as read. MarkMessagesRead sends one READ line
    ''' per entry and then clears the list.
    ''' </summary>
    Private ReadOnly incomingMessageIDs As New List(Of String)()
    ''' <summary>
    ''' Starts at Date.MinValue, so the first message of any day, the very first included, gets a
    ''' date header.
    ''' </summary>
    Private lastMessageDate As Date = Date.MinValue
    Private historyFile As String = String.Empty
    ''' <summary>
    ''' True only while LoadChatHistory replays the log. It stops the replayed messages from being
    ''' appended to the log a second time.
    ''' </summary>
    Private loadingHistory As Boolean = False
    ''' <summary>
    ''' Every call transition below sets at most one of these three flags: active call, ringing from
    ''' the peer, or our own ring awaiting an answer.
    ''' </summary>
    Private callActive As Boolean = False
    Private incomingCall As Boolean = False
    Private outgoingCallPending As Boolean = False
    ''' <summary>
    ''' Shown in the window title and reset by MarkMessagesRead.
    ''' </summary>
    Private unreadCount As Integer = 0

    ''' <summary>
    ''' The controls must exist before the theming calls, and ApplyChatTheme runs last so its
    ''' chat-specific colours override the generic theme.
    ''' </summary>
    Public Sub New()
        Text = "WELLEDEX Remote - Chat"
        Name = "frmChat"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.None
        MinimumSize = New Size(540, 620)
        Size = New Size(680, 760)
        BackColor = ThemeManager.BackgroundColor
        Font = New Font("Segoe UI", 9.0F)

        BuildInterface()

        ' Every captured audio block arrives through this handler, whether it belongs to a call or
        ' to a voice note.
        AddHandler audioEngine.AudioCaptured, AddressOf AudioEngine_AudioCaptured
        ' Ticks once a second to refresh the elapsed call time.
        callTimer.Interval = 1000
        AddHandler callTimer.Tick, AddressOf CallTimer_Tick

        AppBranding.ApplyFormIcon(Me)
        ThemeManager.ApplyTheme(Me)
        ' pnlChatShell is a direct child by now because BuildInterface added it, so the lookup of
        ' top-level panels finds it.
        RoundedPanelStyler.Apply(Controls.OfType(Of Panel)().FirstOrDefault(Function(p) p.Name = "pnlChatShell"), 20, Color.FromArgb(217, 224, 234), 1)
        AddHandler ThemeManager.ThemeChanged, AddressOf ThemeManager_ThemeChanged
        ApplyChatTheme()
    End Sub

    Private Sub BuildInterface()
        Dim headerPanel As New Panel() With {
            .Name = "pnlHeader",
            .Dock = DockStyle.Top,
            .Height = 92,
            .BackColor = ThemeManager.PrimaryColor
        }

        Dim imgLogo As New PictureBox() With {
            .Name = "picWELLEDEXLogo",
            .Size = New Size(78, 76),
            .Location = New Point(12, 8),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent
        }

        ' The logo comes from another form's resources. Any failure there leaves the picture box
        ' empty instead of stopping construction.
        Try
            Dim resources = New System.Resources.ResourceManager("ElleFen.frmRemoteFullScreen", GetType(frmRemoteFullScreen).Assembly)
            imgLogo.Image = TryCast(resources.GetObject("picWELLEDEXLogo.Image"), Image)
        Catch
        End Try

        Dim lblTitle As New Label() With {
            .Name = "lblTitle",
            .Text = "WELLEDEX Remote",
            .AutoSize = True,
            .Location = New Point(102, 10),
            .Font = New Font("Segoe UI", 18.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent
        }

        Dim lblCompanyBrand As New Label() With {
            .Name = "lblCompanyBrand",
            .Text = "by Contoso Software",
            .AutoSize = True,
            .Location = New Point(104, 57),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent
        }

        peerLabel.AutoSize = True
        peerLabel.Location = New Point(330, 31)
        peerLabel.ForeColor = Color.White
        peerLabel.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)

        ' Clicking this button only hides the form. Messages, call state and the audio engine stay
        ' alive, and OnFormClosed does not run.
        Dim closeButton As New Button() With {
            .Name = "btnCloseChat",
            .Text = "X",
            .Size = New Size(42, 42),
            .Location = New Point(Width - 50, 8),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(190, 214, 69, 69),
            .TabStop = False,
            .Cursor = Cursors.Hand
        }
        closeButton.FlatAppearance.BorderSize = 0
        closeButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(220, 214, 69, 69)
        closeButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(240, 190, 45, 45)
        AddHandler closeButton.Click, Sub() Hide()
        ' Keeps the close button 8 pixels from the right edge of the header as it resizes.
        AddHandler headerPanel.Resize, Sub()
                                           closeButton.Left = headerPanel.ClientSize.Width - closeButton.Width - 8
                                       End Sub

        headerPanel.Controls.AddRange(New Control() {imgLogo, lblTitle, lblCompanyBrand, peerLabel, closeButton})

        Dim shell As New Panel() With {
            .Name = "pnlChatShell",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10),
            .BackColor = ThemeManager.BackgroundColor
        }

        messagesPanel.Name = "flpMessages"
        messagesPanel.Dock = DockStyle.Fill
        messagesPanel.FlowDirection = FlowDirection.TopDown
        messagesPanel.WrapContents = False
        messagesPanel.AutoScroll = True
        messagesPanel.Padding = New Padding(8)
        ' This is only an initial colour. ApplyChatTheme replaces it with the themed shell colour.
        messagesPanel.BackColor = If(ThemeManager.CurrentTheme = AppTheme.Dark, Color.FromArgb(30, 35, 45), Color.FromArgb(238, 242, 246))

        callPanel.Name = "pnlCall"
        callPanel.Dock = DockStyle.Top
        callPanel.Height = 76
        callPanel.Visible = False
        callPanel.BackColor = ThemeManager.BackgroundColor

        callStatus.AutoSize = False
        callStatus.Location = New Point(12, 8)
        callStatus.Size = New Size(220, 60)
        callStatus.TextAlign = ContentAlignment.MiddleLeft
        callStatus.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        callStatus.AutoEllipsis = True

        acceptCallButton.Name = "btnAcceptCall"
        acceptCallButton.Text = "Accept"
        acceptCallButton.AccessibleName = "Accept"
        rejectCallButton.Name = "btnRejectCall"
        rejectCallButton.Text = "Reject"
        rejectCallButton.AccessibleName = "Reject"
        endCallButton.Name = "btnEndCall"
        endCallButton.Text = "End Call"
        endCallButton.AccessibleName = "End Call"
        muteButton.Name = "btnMuteCall"
        muteButton.Text = "Mute"
        muteButton.AccessibleName = "Mute"
        ' The call buttons start hidden and disabled. Every call transition later sets Visible and
        ' Enabled together for each of them.
        For Each callControlButton As Button In New Button() {acceptCallButton, rejectCallButton, endCallButton, muteButton}
            callControlButton.Size = New Size(88, 38)
            callControlButton.FlatStyle = FlatStyle.Flat
            callControlButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            callControlButton.Cursor = Cursors.Hand
            callControlButton.AccessibleRole = AccessibleRole.PushButton
            callControlButton.Visible = False
            callControlButton.Enabled = False
        Next

        AddHandler acceptCallButton.Click, AddressOf AcceptIncomingCall
        AddHandler rejectCallButton.Click, AddressOf RejectIncomingCall
        AddHandler endCallButton.Click, AddressOf EndCurrentCall
        AddHandler muteButton.Click, AddressOf ToggleMute
        AddHandler callPanel.Resize, AddressOf LayoutCallControls
        callPanel.Controls.AddRange(New Control() {callStatus, acceptCallButton, rejectCallButton,
                                                     muteButton, endCallButton})

        Dim composer As New Panel() With {
            .Name = "pnlChatComposer",
            .Dock = DockStyle.Bottom,
            .Height = 68,
            .Padding = New Padding(6),
            .BackColor = ThemeManager.BackgroundColor
        }

        messageInput.Name = "txtChatMessage"
        messageInput.TabStop = True
        messageInput.Enabled = True
        messageInput.ReadOnly = False
        ' Multiline but AcceptsReturn False. Enter is intercepted in MessageInput_KeyDown to send
        ' the message.
        messageInput.Multiline = True
        messageInput.AcceptsReturn = False
        messageInput.Location = New Point(8, 12)
        ' These positions based on the form Width are provisional. LayoutComposer recomputes them
        ' from the composer's real client width.
        messageInput.Size = New Size(Width - 270, 44)
        messageInput.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        messageInput.Font = New Font("Segoe UI", 10.0F)
        messageInput.BorderStyle = BorderStyle.FixedSingle

        emojiButton.Text = ChrW(9786)
        emojiButton.Location = New Point(Width - 260, 12)
        emojiButton.Size = New Size(38, 44)

        attachButton.Text = "+"
        attachButton.Location = New Point(Width - 218, 12)
        attachButton.Size = New Size(38, 44)

        voiceButton.Name = "btnVoiceMessage"
        ' FinishVoiceNoteRecording restores this same glyph after the button has shown "Stop".
        voiceButton.Text = Char.ConvertFromUtf32(127897)
        voiceButton.Location = New Point(Width - 176, 12)
        voiceButton.Size = New Size(38, 44)

        callButton.Name = "btnChatCall"
        callButton.Text = ChrW(9742)
        callButton.AccessibleName = "Call"
        callButton.Location = New Point(Width - 134, 12)
        callButton.Size = New Size(38, 44)

        sendButton.Name = "btnChatSend"
        sendButton.Text = "Send"
        sendButton.Location = New Point(Width - 88, 12)
        sendButton.Size = New Size(80, 44)

        For Each composerButton As Button In New Button() {emojiButton, attachButton, voiceButton, callButton, sendButton}
            composerButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            composerButton.FlatStyle = FlatStyle.Flat
            composerButton.Cursor = Cursors.Hand
            composerButton.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        Next

        AddHandler sendButton.Click, AddressOf SendCurrentMessage
        AddHandler messageInput.KeyDown, AddressOf MessageInput_KeyDown
        AddHandler emojiButton.Click, AddressOf InsertEmoji
        AddHandler attachButton.Click, Sub() RaiseEvent FileShareRequested()
        AddHandler voiceButton.Click, AddressOf ToggleVoiceNoteRecording
        AddHandler callButton.Click, Sub() RaiseEvent VoiceCallRequested()

        composer.Controls.AddRange(New Control() {messageInput, emojiButton, attachButton, voiceButton, callButton, sendButton})
        shell.Controls.Add(messagesPanel)
        shell.Controls.Add(callPanel)
        shell.Controls.Add(composer)

        Controls.Add(shell)
        Controls.Add(headerPanel)

        ' Both layouts follow the form size. They are called directly once below because no Resize
        ' has fired since the controls were added.
        AddHandler Me.Resize, AddressOf LayoutComposer
        AddHandler Me.Resize, AddressOf LayoutCallControls
        LayoutComposer(Me, EventArgs.Empty)
        LayoutCallControls(callPanel, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Clips the borderless window to a rounded rectangle and rebuilds the region on each resize.
    ''' The diameter is twice min(20, half the shorter side): 680x760 gives 40, and a 30-pixel-high
    ''' window gives 30, so the arcs never overlap.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' A region cannot be built from a window size below 2 pixels, so those sizes are skipped.
        If Width < 2 OrElse Height < 2 Then Return
        Using framePath As New GraphicsPath()
            Dim diameter As Integer = Math.Min(20, Math.Min(Width, Height) \ 2) * 2
            framePath.AddArc(0, 0, diameter, diameter, 180, 90)
            framePath.AddArc(Width - diameter, 0, diameter, diameter, 270, 90)
            framePath.AddArc(Width - diameter, Height - diameter, diameter, diameter, 0, 90)
            framePath.AddArc(0, Height - diameter, diameter, diameter, 90, 90)
            framePath.CloseFigure()
            Region = New Region(framePath)
        End Using
    End Sub

    ''' <summary>
    ''' May be raised on any thread. It posts itself back to the UI thread, and it needs a live
    ''' handle first because BeginInvoke requires one.
    ''' </summary>
    Private Sub ThemeManager_ThemeChanged(theme As AppTheme)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(CType(AddressOf ThemeManager_ThemeChanged, Action(Of AppTheme)), theme)
            Return
        End If

        ApplyChatTheme()
    End Sub

    ''' <summary>
    ''' Recolours the fixed controls and then every item in the message list. Labels there are date
    ''' headers. Panels tagged OUT or IN are bubbles, in which the bottom-docked label is the muted
    ''' status line and a button is a voice-note play button.
    ''' </summary>
    Private Sub ApplyChatTheme()
        Dim isDark As Boolean = ThemeManager.CurrentTheme = AppTheme.Dark
        Dim appBack As Color = ThemeManager.BackgroundColor
        Dim card As Color = If(isDark, Color.FromArgb(35, 43, 60), Color.White)
        Dim shell As Color = If(isDark, Color.FromArgb(26, 31, 41), Color.FromArgb(238, 242, 246))
        Dim incoming As Color = If(isDark, Color.FromArgb(49, 58, 75), Color.White)
        Dim outgoing As Color = If(isDark, Color.FromArgb(39, 83, 75), Color.FromArgb(214, 242, 218))
        Dim muted As Color = If(isDark, Color.FromArgb(190, 199, 212), Color.DimGray)

        BackColor = appBack
        ForeColor = ThemeManager.TextColor

        If Controls.ContainsKey("pnlHeader") Then Controls("pnlHeader").BackColor = ThemeManager.PrimaryColor
        If Controls.ContainsKey("pnlChatShell") Then Controls("pnlChatShell").BackColor = appBack
        messagesPanel.BackColor = shell
        callPanel.BackColor = appBack
        callStatus.ForeColor = ThemeManager.TextColor

        ' The composer sits inside the shell panel, so it is found with a recursive search rather
        ' than ContainsKey on direct children.
        Dim composer As Control = Controls.Find("pnlChatComposer", True).FirstOrDefault()
        If composer IsNot Nothing Then composer.BackColor = appBack
        messageInput.BackColor = card
        messageInput.ForeColor = ThemeManager.TextColor
        messageInput.BorderStyle = BorderStyle.FixedSingle

        For Each themedButton As Button In New Button() {emojiButton, attachButton, voiceButton, callButton, sendButton, acceptCallButton, rejectCallButton, endCallButton, muteButton}
            themedButton.FlatStyle = FlatStyle.Flat
            themedButton.FlatAppearance.BorderColor = If(isDark, Color.FromArgb(83, 96, 117), Color.FromArgb(205, 213, 224))
            themedButton.ForeColor = If(isDark, Color.White, Color.FromArgb(35, 43, 55))
            themedButton.BackColor = If(isDark, Color.FromArgb(49, 58, 75), Color.FromArgb(242, 244, 247))
        Next

        ' These colours must come after the loop, which gave every button the neutral look.
        sendButton.BackColor = ThemeManager.PrimaryColor
        sendButton.ForeColor = Color.White
        acceptCallButton.BackColor = ThemeManager.AccentColor
        acceptCallButton.ForeColor = Color.White
        rejectCallButton.BackColor = Color.FromArgb(190, 55, 55)
        rejectCallButton.ForeColor = Color.White
        endCallButton.BackColor = If(isDark, Color.FromArgb(130, 48, 55), Color.FromArgb(190, 55, 55))
        endCallButton.ForeColor = Color.White

        For Each chatControl As Control In messagesPanel.Controls
            If TypeOf chatControl Is Label Then
                chatControl.ForeColor = muted
                chatControl.BackColor = Color.Transparent
            ElseIf TypeOf chatControl Is Panel Then
                ' Panels without a tag are not bubbles and are left alone.
                Dim messageKind As String = CStr(If(chatControl.Tag, String.Empty))
                If messageKind = String.Empty Then Continue For
                chatControl.BackColor = If(messageKind = "OUT", outgoing, incoming)
                For Each messageChild As Control In chatControl.Controls
                    If TypeOf messageChild Is Label Then
                        messageChild.ForeColor = If(messageChild.Dock = DockStyle.Bottom, muted, ThemeManager.TextColor)
                    ElseIf TypeOf messageChild Is Button Then
                        messageChild.BackColor = If(isDark, Color.FromArgb(49, 58, 75), Color.FromArgb(242, 244, 247))
                        messageChild.ForeColor = ThemeManager.TextColor
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub LayoutComposer(sender As Object, e As EventArgs)
        ' Skips layout until the input has a parent to measure.
        If messageInput Is Nothing OrElse messageInput.Parent Is Nothing Then Return
        Dim composerWidth As Integer = messageInput.Parent.ClientSize.Width
        ' Buttons are 38 wide on a 42-pixel pitch, and Send is 80 wide ending 8 pixels from the
        ' right. A 660-wide composer puts the input at 8 to 398 and emoji at 400, with Send at 572
        ' to 652. The input never shrinks below 140.
        messageInput.Width = Math.Max(140, composerWidth - 270)
        emojiButton.Left = composerWidth - 260
        attachButton.Left = composerWidth - 218
        voiceButton.Left = composerWidth - 176
        callButton.Left = composerWidth - 134
        sendButton.Left = composerWidth - 88
    End Sub

    Private Sub LayoutCallControls(sender As Object, e As EventArgs)
        If callPanel Is Nothing OrElse callPanel.ClientSize.Width <= 0 Then Return
        Dim panelWidth As Integer = callPanel.ClientSize.Width
        ' 88-wide buttons on a 96-pixel pitch from the right edge, with End ending 8 pixels in. On
        ' a narrow panel the Max(12, ...) clamp piles the buttons at the left.
        acceptCallButton.Location = New Point(Math.Max(12, panelWidth - 384), 19)
        rejectCallButton.Location = New Point(Math.Max(12, panelWidth - 288), 19)
        muteButton.Location = New Point(Math.Max(12, panelWidth - 192), 19)
        endCallButton.Location = New Point(Math.Max(12, panelWidth - 96), 19)
        ' The status text fills the space up to Accept less 24. Because it starts at 12, that
        ' leaves a 12-pixel gap; a 640-wide panel puts Accept at 256 and gives a 232-wide status.
        callStatus.Width = Math.Max(100, acceptCallButton.Left - 24)
    End Sub

    ''' <summary>
    ''' Test hook. Only when both the test-text and test-log variables are set is the input
    ''' prefilled. Focus results, and any exception, go to the test log instead of being thrown.
    ''' </summary>
    Public Sub FocusMessageInput()
        If IsDisposed OrElse Not Visible Then Return
        Try
            Dim e2eText As String = Environment.GetEnvironmentVariable("ELLEFEN_E2E_CHAT_TEXT")
            If Not String.IsNullOrWhiteSpace(e2eText) AndAlso Not String.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("ELLEFEN_E2E_LOG")) Then
                messageInput.Text = e2eText
                WriteChatE2EEvent("CHAT_INPUT_TEST_TEXT_SET|" & messageInput.Text.Length.ToString())
            End If
            ' ActiveControl, Select and Focus are all used, and the outcome of the Focus call is
            ' logged right after.
            ActiveControl = messageInput
            messageInput.Select()
            Dim focusResult As Boolean = messageInput.Focus()
            WriteChatE2EEvent("CHAT_INPUT_FOCUS|CanFocus=" & messageInput.CanFocus.ToString() & "|FocusResult=" & focusResult.ToString() & "|Focused=" & messageInput.Focused.ToString())
        Catch ex As Exception
            WriteChatE2EEvent("CHAT_INPUT_FOCUS|ERROR|" & ex.GetBaseException().Message)
        End Try
    End Sub

    Public Sub SetPeer(remoteID As String)
        ' A Nothing ID becomes empty, so the Length and All checks below never see Nothing.
        PeerRemoteID = If(remoteID, String.Empty)
        peerLabel.Text = "Connected • " & PeerRemoteID
        WriteChatE2EEvent("CHAT_PEER_SET|" & If(String.IsNullOrWhiteSpace(PeerRemoteID), "EMPTY", PeerRemoteID))
        ' Cleared first, so switching to a non-numeric peer stops writing to the previous peer's
        ' log.
        historyFile = String.Empty
        ' Allowing digits only also guarantees the ID contains no path separators when it becomes
        ' the file name.
        If PeerRemoteID.Length > 0 AndAlso PeerRemoteID.All(Function(ch) Char.IsDigit(ch)) Then
            Dim historyDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ElleFen", "ChatHistory")
            ' CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(historyDirectory)
            historyFile = Path.Combine(historyDirectory, PeerRemoteID & ".log")
            ' AddMessage draws only on a window with a handle, and the caller sets the peer before Show.
            If Not IsHandleCreated Then CreateHandle()
            LoadChatHistory()
        End If
    End Sub

    ''' <summary>
    ''' Replays the log in two passes. The first collects the last valid STATUS line per message ID,
    ''' later lines overwriting earlier ones. The second rebuilds each message line with that
    ''' status. IO errors abandon the rest silently.
    ''' </summary>
    Private Sub LoadChatHistory()
        If String.IsNullOrWhiteSpace(historyFile) OrElse Not File.Exists(historyFile) Then Return
        ' AddMessage calls PersistChatMessage, which checks this flag, so replayed messages are
        ' not appended again.
        loadingHistory = True
        Try
            Dim lines = File.ReadAllLines(historyFile, Encoding.UTF8)
            Dim statuses As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each line In lines
                Dim statusParts = line.Split("|"c)
                ' STATUS lines have three fields: the literal, a 32-hex ID and Delivered or Read.
                ' For example, a message stored as Sent followed by a line STATUS|<id>|Read is
                ' shown as Read.
                If statusParts.Length = 3 AndAlso statusParts(0) = "STATUS" AndAlso statusParts(1).Length = 32 AndAlso
                   statusParts(1).All(Function(ch) Uri.IsHexDigit(ch)) AndAlso
                   (statusParts(2) = "Delivered" OrElse statusParts(2) = "Read") Then
                    statuses(statusParts(1)) = statusParts(2)
                End If
            Next
            For Each line In lines
                Dim parts = line.Split("|"c)
                Dim ticks As Long
                ' Message lines have five fields: ID, IN or OUT, local ticks, original status and
                ' base64 body. STATUS lines have only three fields, so they fail this test. The
                ' range check keeps New Date from throwing.
                If parts.Length = 5 AndAlso Long.TryParse(parts(2), ticks) AndAlso
                   ticks >= Date.MinValue.Ticks AndAlso ticks <= Date.MaxValue.Ticks Then
                    Dim body As String
                    Try
                        ' The body is base64, so it can hold pipes and newlines without breaking
                        ' the split. An undecodable body skips just that line.
                        body = Encoding.UTF8.GetString(Convert.FromBase64String(parts(4)))
                    Catch
                        Continue For
                    End Try
                    Dim sentAt As New Date(ticks)
                    Dim isOutgoing As Boolean = parts(1) = "OUT"
                    Dim status As String = parts(3)
                    Dim loadedStatus As String = Nothing
                    If statuses.TryGetValue(parts(0), loadedStatus) Then status = loadedStatus
                    AddMessage(parts(0), body, isOutgoing, sentAt, status)
                End If
            Next
        Catch
        Finally
            ' Reset in Finally so a failed replay never leaves persistence switched off.
            loadingHistory = False
        End Try
    End Sub

    Private Sub WriteChatE2EEvent(eventName As String)
        Dim logPath As String = Environment.GetEnvironmentVariable("ELLEFEN_E2E_LOG")
        ' Does nothing unless the test-log variable names a path. Write failures are swallowed.
        If String.IsNullOrWhiteSpace(logPath) Then Return
        Try
            File.AppendAllText(logPath, eventName & Environment.NewLine, Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line per message: ID, OUT or IN, ticks, status and base64 body. Later status
    ''' changes are separate STATUS lines, so the file is only ever appended to.
    ''' </summary>
    Private Sub PersistChatMessage(messageID As String, body As String, outgoing As Boolean, sentAt As Date, status As String)
        If loadingHistory OrElse String.IsNullOrWhiteSpace(historyFile) Then Return
        Try
            Dim line As String = String.Join("|", New String() {
                messageID, If(outgoing, "OUT", "IN"), sentAt.Ticks.ToString(), status, Convert.ToBase64String(Encoding.UTF8.GetBytes(body))})
            File.AppendAllText(historyFile, line & Environment.NewLine, Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SendCurrentMessage(sender As Object, e As EventArgs)
        WriteChatE2EEvent("CHAT_SEND_BUTTON_HANDLER_ENTERED")
        ' Surrounding whitespace is trimmed, and an all-whitespace input is logged and skipped.
        Dim body As String = messageInput.Text.Trim()
        WriteChatE2EEvent("CHAT_SEND_BODY_LENGTH|" & body.Length.ToString())
        If body.Length = 0 Then
            WriteChatE2EEvent("CHAT_SEND_SKIPPED|EMPTY_MESSAGE")
            Return
        End If
        ' The limit is 12000 UTF-8 bytes before base64. The encoded body can therefore reach about
        ' 16000 characters on the wire.
        If Encoding.UTF8.GetByteCount(body) > 12000 Then
            WELLEDEXMessageManager.ShowWELLEDEXMessage("Chat message is too long. Please send a shorter message.", MessageType.Warning, Me, "WELLEDEX Remote")
            Return
        End If
        ' The "N" format gives 32 hex digits, the only shape that UpdateMessageStatus and the
        ' history STATUS check accept.
        Dim messageID As String = Guid.NewGuid().ToString("N")
        Dim encodedBody As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(body))
        ' The wire carries UTC ticks, but the receiving side in this class ignores that field and
        ' stamps its own local time.
        Dim protocol As String = "CHAT|MSG|" & messageID & "|" & DateTime.UtcNow.Ticks.ToString() & "|" & encodedBody
        ' Raised before the bubble is added. The local copy starts as "Sent" until a DELIVERED or
        ' READ receipt comes back.
        RaiseEvent OutgoingProtocol(protocol)
        WriteChatE2EEvent("CHAT_SEND_PROTOCOL_RAISED")
        AddMessage(messageID, body, True, DateTime.Now, "Sent")
        messageInput.Clear()
        messageInput.Focus()
    End Sub

    Private Sub MessageInput_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso Not e.Shift Then
            ' Plain Enter sends, and SuppressKeyPress keeps the key from reaching the text box.
            ' Shift+Enter is left to the text box.
            e.SuppressKeyPress = True
            SendCurrentMessage(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub InsertEmoji(sender As Object, e As EventArgs)
        ' Replaces the selection, or inserts at the caret, with the glyph padded by a space on
        ' each side.
        messageInput.SelectedText = " " & Char.ConvertFromUtf32(128522) & " "
        messageInput.Focus()
    End Sub

    ''' <summary>
    ''' Safe to call from any thread: it posts itself to the UI thread. Before the handle exists,
    ''' messages are dropped, which is why SetPeer forces handle creation.
    ''' </summary>
    Public Sub HandleIncomingProtocol(message As String)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(CType(AddressOf HandleIncomingProtocol, Action(Of String)), message)
            Return
        End If
        ' A plain split is enough because base64 payloads contain no pipe characters.
        Dim parts As String() = message.Split("|"c)
        If parts.Length < 3 OrElse parts(0) <> "CHAT" Then Return
        Select Case parts(1)
            Case "MSG"
                ' Fields: CHAT, MSG, ID, sender ticks (not used here) and base64 body. A malformed
                ' body drops the whole message without a receipt.
                If parts.Length < 5 Then Return
                Dim body As String = String.Empty
                Try
                    body = Encoding.UTF8.GetString(Convert.FromBase64String(parts(4)))
                Catch
                    Return
                End Try
                AddMessage(parts(2), body, False, DateTime.Now, "Received")
                incomingMessageIDs.Add(parts(2))
                ' DELIVERED goes back at once for every message shown. READ follows now only if
                ' the window is visible and focused, otherwise when the host calls
                ' MarkMessagesRead.
                RaiseEvent OutgoingProtocol("CHAT|DELIVERED|" & parts(2))
                unreadCount += 1
                Text = "WELLEDEX Remote - Chat (" & unreadCount.ToString() & ")"
                If Visible AndAlso ContainsFocus Then MarkMessagesRead()
            Case "DELIVERED"
                UpdateMessageStatus(parts(2), "Delivered")
            Case "READ"
                UpdateMessageStatus(parts(2), "Read")
            Case "CALL"
                ' Always true after the length check above.
                If parts.Length < 3 Then Return
                Select Case parts(2)
                    Case "RING"
                        ' A ring from the peer clears our own pending ring and any active flag. It
                        ' shows only Accept and Reject.
                        incomingCall = True
                        outgoingCallPending = False
                        callActive = False
                        callPanel.Visible = True
                        callPanel.BringToFront()
                        callStatus.Text = "Incoming voice call"
                        acceptCallButton.Visible = True
                        rejectCallButton.Visible = True
                        acceptCallButton.Enabled = True
                        rejectCallButton.Enabled = True
                        muteButton.Visible = False
                        endCallButton.Visible = False
                        muteButton.Enabled = False
                        endCallButton.Enabled = False
                        LayoutCallControls(callPanel, EventArgs.Empty)
                        WriteChatE2EEvent("CHAT_CALL_RING_UI_READY|AcceptEnabled=" & acceptCallButton.Enabled.ToString() & "|RejectEnabled=" & rejectCallButton.Enabled.ToString() & "|PanelEnabled=" & callPanel.Enabled.ToString() & "|FormEnabled=" & Enabled.ToString() & "|AcceptVisible=" & acceptCallButton.Visible.ToString())
                    Case "ACCEPT"
                        ' ACCEPT counts only as the answer to our own RING. Any other ACCEPT is
                        ' ignored.
                        If Not outgoingCallPending Then Return
                        callActive = True
                        incomingCall = False
                        outgoingCallPending = False
                        callPanel.Visible = True
                        callPanel.BringToFront()
                        callStatus.Text = "Voice call connected • 00:00"
                        acceptCallButton.Visible = False
                        rejectCallButton.Visible = False
                        acceptCallButton.Enabled = False
                        rejectCallButton.Enabled = False
                        muteButton.Visible = True
                        endCallButton.Visible = True
                        muteButton.Enabled = True
                        endCallButton.Enabled = True
                        LayoutCallControls(callPanel, EventArgs.Empty)
                        StartVoiceCallAudio()
                    ' A remote reject or end tears down the call from any state and tells the host
                    ' through VoiceCallEnded.
                    Case "REJECT", "END"
                        StopVoiceCallAudio()
                        callActive = False
                        incomingCall = False
                        outgoingCallPending = False
                        callPanel.Visible = False
                        acceptCallButton.Visible = False
                        rejectCallButton.Visible = False
                        muteButton.Visible = False
                        endCallButton.Visible = False
                        acceptCallButton.Enabled = False
                        rejectCallButton.Enabled = False
                        muteButton.Enabled = False
                        endCallButton.Enabled = False
                        RaiseEvent VoiceCallEnded()
                End Select
            Case "AUDIO"
                If parts.Length < 3 Then Return
                Try
                    ' Each AUDIO line is one base64 PCM block handed straight to playback.
                    audioEngine.PlayPcm(Convert.FromBase64String(parts(2)))
                Catch ex As Exception
                    ' Ignore corrupt voice chunks to keep chat alive.
                End Try
            Case "VOICE"
                ' Fields: CHAT, VOICE, note ID, chunk index, chunk total and base64 chunk.
                If parts.Length < 6 Then Return
                ReceiveVoiceChunk(parts(2), parts(3), parts(4), parts(5))
            Case "ERROR"
                ' Peer-reported errors are shown in the call status label.
                If parts.Length >= 3 Then callStatus.Text = "Chat: " & parts(2)
        End Select
    End Sub

    Public Sub MarkMessagesRead()
        ' With no unread count, nothing is sent and the title is left as is.
        If unreadCount = 0 Then Return
        unreadCount = 0
        Text = "WELLEDEX Remote - Chat"
        ' Loops over a copy, so a handler that adds to the list during the loop cannot invalidate
        ' it.
        For Each messageID As String In incomingMessageIDs.ToArray()
            RaiseEvent OutgoingProtocol("CHAT|READ|" & messageID)
        Next
        incomingMessageIDs.Clear()
    End Sub

    Public Sub AddMessage(messageID As String, body As String, outgoing As Boolean, sentAt As Date, status As String)
        ' Public and safe from any thread: it posts itself to the UI thread. It silently skips
        ' when there is no handle, so replay and incoming messages need the handle first.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(CType(AddressOf AddMessage, Action(Of String, String, Boolean, DateTime, String)), messageID, body, outgoing, sentAt, status)
            Return
        End If

        ' Only the calendar date is compared. Two messages on the same day share one header, and
        ' the first message after midnight gets a new one.
        If lastMessageDate.Date <> sentAt.Date Then
            Dim dateLabel As New Label() With {
                .AutoSize = True,
                .Text = sentAt.ToString("dddd, dd MMMM yyyy"),
                .ForeColor = Color.DimGray,
                .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
                .Margin = New Padding(6, 12, 6, 4)
            }
            messagesPanel.Controls.Add(dateLabel)
            lastMessageDate = sentAt.Date
        End If

        ' The tag marks direction for ApplyChatTheme. Width follows the list minus 42, but never
        ' under 260.
        Dim bubble As New Panel() With {
            .Name = "pnlChatMessageBubble",
            .Tag = If(outgoing, "OUT", "IN"),
            .Width = Math.Max(260, messagesPanel.ClientSize.Width - 42),
            .Height = 72,
            .BackColor = If(outgoing, Color.FromArgb(214, 242, 218), Color.White),
            .Margin = New Padding(4, 5, 4, 5),
            .Padding = New Padding(10)
        }
        Dim bodyLabel As New Label() With {
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .Text = body,
            .Font = New Font("Segoe UI", 10.0F),
            .ForeColor = Color.FromArgb(35, 40, 50)
        }
        ' The text is time, two spaces, then status. UpdateMessageStatus relies on the first
        ' double space to separate the two.
        Dim statusLabel As New Label() With {
            .AutoSize = False,
            .Dock = DockStyle.Bottom,
            .Height = 18,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray,
            .Text = sentAt.ToString("hh:mm tt") & "  " & status
        }
        bubble.Controls.Add(bodyLabel)
        bubble.Controls.Add(statusLabel)
        messagesPanel.Controls.Add(bubble)
        messagesPanel.ScrollControlIntoView(bubble)
        ' Keyed by ID, so a repeated ID replaces the earlier mapping and later receipts reach only
        ' the newest bubble.
        messageBodies(messageID) = body
        deliveryLabels(messageID) = statusLabel
        ' The write is skipped during replay and when no history file is set.
        PersistChatMessage(messageID, body, outgoing, sentAt, status)
        ' New bubbles are built with light-theme colours, and this call recolours them to the
        ' current theme.
        ApplyChatTheme()
    End Sub

    Private Sub UpdateMessageStatus(messageID As String, status As String)
        ' Accepts only Delivered or Read, 32-hex IDs, and IDs whose bubble label still exists.
        ' Anything else is dropped.
        If status <> "Delivered" AndAlso status <> "Read" Then Return
        If messageID Is Nothing OrElse messageID.Length <> 32 OrElse Not messageID.All(Function(ch) Uri.IsHexDigit(ch)) Then Return
        If Not deliveryLabels.ContainsKey(messageID) OrElse deliveryLabels(messageID).IsDisposed Then Return
        Dim statusLabel As Label = deliveryLabels(messageID)
        ' Cuts at the first double space and keeps the time, so "03:15 PM  Sent" becomes "03:15 PM
        ' Delivered". Without a separator, the whole old text is kept as the prefix.
        Dim timestampEnd As Integer = statusLabel.Text.IndexOf("  ", StringComparison.Ordinal)
        Dim timestamp As String = If(timestampEnd >= 0, statusLabel.Text.Substring(0, timestampEnd), statusLabel.Text)
        statusLabel.Text = timestamp & "  " & status
        ' The log keeps the first status, and this STATUS line overrides it on the next replay.
        PersistChatStatus(messageID, status)
    End Sub

    Private Sub PersistChatStatus(messageID As String, status As String)
        If loadingHistory OrElse String.IsNullOrWhiteSpace(historyFile) Then Return
        Try
            ' LoadChatHistory applies the last STATUS line for each ID.
            File.AppendAllText(historyFile, String.Join("|", New String() {"STATUS", messageID, status}) & Environment.NewLine, Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AcceptIncomingCall(sender As Object, e As EventArgs)
        ' Acts only while an incoming ring is showing. ACCEPT is sent before local audio starts,
        ' and that start replaces "Connecting" with the connected text or a microphone failure.
        If Not incomingCall Then Return
        outgoingCallPending = False
        RaiseEvent OutgoingProtocol("CHAT|CALL|ACCEPT")
        callActive = True
        incomingCall = False
        callPanel.Visible = True
        callPanel.BringToFront()
        callStatus.Text = "Connecting voice call..."
        acceptCallButton.Visible = False
        rejectCallButton.Visible = False
        acceptCallButton.Enabled = False
        rejectCallButton.Enabled = False
        muteButton.Visible = True
        endCallButton.Visible = True
        muteButton.Enabled = True
        endCallButton.Enabled = True
        LayoutCallControls(callPanel, EventArgs.Empty)
        StartVoiceCallAudio()
    End Sub

    Private Sub RejectIncomingCall(sender As Object, e As EventArgs)
        ' Acts only while ringing. REJECT is sent first, then the local UI is reset and
        ' VoiceCallEnded is raised.
        If Not incomingCall Then Return
        RaiseEvent OutgoingProtocol("CHAT|CALL|REJECT")
        StopVoiceCallAudio()
        callActive = False
        incomingCall = False
        outgoingCallPending = False
        callPanel.Visible = False
        acceptCallButton.Visible = False
        rejectCallButton.Visible = False
        muteButton.Visible = False
        endCallButton.Visible = False
        acceptCallButton.Enabled = False
        rejectCallButton.Enabled = False
        muteButton.Enabled = False
        endCallButton.Enabled = False
        RaiseEvent VoiceCallEnded()
    End Sub

    Private Sub EndCurrentCall(sender As Object, e As EventArgs)
        ' END is sent only if some call state was set, but the local teardown and VoiceCallEnded
        ' happen every time.
        If callActive OrElse incomingCall OrElse outgoingCallPending Then RaiseEvent OutgoingProtocol("CHAT|CALL|END")
        StopVoiceCallAudio()
        callPanel.Visible = False
        callActive = False
        incomingCall = False
        outgoingCallPending = False
        acceptCallButton.Visible = False
        rejectCallButton.Visible = False
        muteButton.Visible = False
        endCallButton.Visible = False
        acceptCallButton.Enabled = False
        rejectCallButton.Enabled = False
        muteButton.Enabled = False
        endCallButton.Enabled = False
        RaiseEvent VoiceCallEnded()
    End Sub

    Public Sub BeginOutgoingCall()
        ' Ignored while any call is ringing, pending or active. Only End is offered so the caller
        ' can cancel, and RING goes out after the UI is ready.
        If callActive OrElse incomingCall OrElse outgoingCallPending Then Return
        callActive = False
        outgoingCallPending = True
        callPanel.Visible = True
        callPanel.BringToFront()
        callStatus.Text = "Calling remote computer..."
        acceptCallButton.Visible = False
        rejectCallButton.Visible = False
        acceptCallButton.Enabled = False
        rejectCallButton.Enabled = False
        muteButton.Visible = False
        muteButton.Enabled = False
        endCallButton.Visible = True
        endCallButton.Enabled = True
        LayoutCallControls(callPanel, EventArgs.Empty)
        RaiseEvent OutgoingProtocol("CHAT|CALL|RING")
    End Sub

    Private Sub StartVoiceCallAudio()
        Try
            ' Unmutes and resets the button label so a mute from an earlier call does not carry
            ' over. If capture throws, the timer never starts and the status shows the microphone
            ' failure.
            audioEngine.Muted = False
            muteButton.Text = "Mute"
            audioEngine.StartCapture()
            callStartedAt = DateTime.Now
            callTimer.Start()
            callStatus.Text = "Voice call connected • 00:00"
        Catch ex As Exception
            callStatus.Text = "Microphone unavailable"
        End Try
    End Sub

    Private Sub StopVoiceCallAudio()
        ' The timer stops before audio, so no tick rewrites the status during teardown. Engine
        ' errors are ignored.
        callTimer.Stop()
        Try
            audioEngine.StopCapture()
            audioEngine.StopPlayback()
        Catch ex As Exception
            ' Nothing else to do while closing call audio.
        End Try
    End Sub

    Private Sub AudioEngine_AudioCaptured(data As Byte())
        ' Voice-note recording takes priority over calls. Recording is refused while a call is
        ' active, so both never compete.
        If recordingVoiceNote Then
            SyncLock voiceNoteLock
                ' Checked under the lock because the UI thread may have disposed and cleared the
                ' buffer. The cap is tested before writing, so the last block can overshoot:
                ' 959000 plus a 4000-byte block ends at 963000, and later blocks are dropped.
                If voiceNoteBuffer IsNot Nothing AndAlso voiceNoteBuffer.Length < 960000L Then
                    voiceNoteBuffer.Write(data, 0, data.Length)
                End If
            End SyncLock
            Return
        End If
        ' Outside an active call, captured audio is discarded.
        If Not callActive Then Return
        Try
            RaiseEvent OutgoingProtocol("CHAT|AUDIO|" & Convert.ToBase64String(data))
        Catch ex As Exception
            ' Drop an audio packet rather than ending the chat.
        End Try
    End Sub

    Private Sub ToggleMute(sender As Object, e As EventArgs)
        ' Only the engine's Muted flag and the button label change. Capture keeps running.
        audioEngine.Muted = Not audioEngine.Muted
        muteButton.Text = If(audioEngine.Muted, "Unmute", "Mute")
    End Sub

    Private Sub CallTimer_Tick(sender As Object, e As EventArgs)
        If Not callActive Then Return
        ' Shows elapsed minutes and seconds, so 75 seconds reads "01:15".
        callStatus.Text = "Voice call connected • " & (DateTime.Now - callStartedAt).ToString("mm\:ss")
    End Sub

    Private Sub ToggleVoiceNoteRecording(sender As Object, e As EventArgs)
        ' A second press finishes the note. A new recording cannot start during a call because
        ' capture is shared.
        If recordingVoiceNote Then
            FinishVoiceNoteRecording()
            Return
        End If
        If callActive Then Return

        Try
            ' The buffer exists before the flag is set, so the capture handler never sees the flag
            ' with no buffer.
            voiceNoteBuffer = New MemoryStream
            recordingVoiceNote = True
            audioEngine.Muted = False
            audioEngine.StartCapture()
            voiceButton.Text = "Stop"
            voiceButton.BackColor = Color.FromArgb(214, 69, 69)
            voiceButton.ForeColor = Color.White
        Catch ex As Exception
            recordingVoiceNote = False
            ' Undoes the partial start so the next press tries a fresh recording.
            If voiceNoteBuffer IsNot Nothing Then voiceNoteBuffer.Dispose()
            voiceNoteBuffer = Nothing
            WELLEDEXMessageManager.ShowWELLEDEXMessage("Unable to record voice message: " & ex.GetBaseException().Message, MessageType.Warning, Me, "WELLEDEX Remote")
        End Try
    End Sub

    Private Sub FinishVoiceNoteRecording()
        ' The flag is cleared before capture stops, so late blocks take the call path, which drops
        ' them when no call is active.
        recordingVoiceNote = False
        audioEngine.StopCapture()
        voiceButton.Text = Char.ConvertFromUtf32(127897)
        voiceButton.BackColor = SystemColors.Control
        Dim pcm As Byte() = Nothing
        ' Takes the bytes and releases the buffer under the same lock the capture handler holds
        ' while writing.
        SyncLock voiceNoteLock
            If voiceNoteBuffer IsNot Nothing Then
                pcm = voiceNoteBuffer.ToArray()
                voiceNoteBuffer.Dispose()
                voiceNoteBuffer = Nothing
            End If
        End SyncLock
        ' An empty recording produces no message at all.
        If pcm Is Nothing OrElse pcm.Length = 0 Then Return
        Dim voiceID As String = Guid.NewGuid().ToString("N")
        ' Chunks are sent first, then the note is kept for playback and shown locally. Voice notes
        ' are not written to the history file.
        SendVoiceNoteChunks(voiceID, pcm)
        voiceNotes(voiceID) = pcm
        AddVoiceMessage(voiceID, pcm, True, DateTime.Now)
    End Sub

    Private Sub SendVoiceNoteChunks(id As String, pcm As Byte())
        ' Splits into 18000-byte chunks, so 40000 bytes gives 3 chunks of 18000, 18000 and 4000.
        ' An 18000-byte chunk is exactly 24000 base64 characters, the receiver's limit.
        Dim totalChunks As Integer = CInt(Math.Ceiling(pcm.Length / 18000.0))
        For index As Integer = 0 To totalChunks - 1
            Dim offset As Integer = index * 18000
            ' Only the last chunk can be shorter than 18000 bytes.
            Dim count As Integer = Math.Min(18000, pcm.Length - offset)
            Dim part As Byte() = New Byte(count - 1) {}
            Buffer.BlockCopy(pcm, offset, part, 0, count)
            RaiseEvent OutgoingProtocol("CHAT|VOICE|" & id & "|" & index.ToString() & "|" & totalChunks.ToString() & "|" & Convert.ToBase64String(part))
        Next
    End Sub

    Private Sub ReceiveVoiceChunk(id As String, indexText As String, totalText As String, payload As String)
        ' Accepts only 32-hex note IDs and non-empty payloads of at most 24000 characters.
        If String.IsNullOrWhiteSpace(id) OrElse id.Length <> 32 OrElse Not id.All(Function(ch) Uri.IsHexDigit(ch)) OrElse
           String.IsNullOrEmpty(payload) OrElse payload.Length > 24000 Then Return
        Dim index As Integer, total As Integer
        ' The total must be 1 to 54 and the index must lie within it. That total ceiling, at 18000
        ' bytes per chunk, covers the 960000-byte note cap.
        If Not Integer.TryParse(indexText, index) OrElse Not Integer.TryParse(totalText, total) OrElse
           index < 0 OrElse total < 1 OrElse total > 54 OrElse index >= total Then Return
        Dim part As Byte()
        Try
            part = Convert.FromBase64String(payload)
        Catch
            Return
        End Try
        ' Decoded chunks must hold 1 to 18000 bytes.
        If part.Length = 0 OrElse part.Length > 18000 Then Return
        If Not incomingVoiceChunks.ContainsKey(id) Then
            ' Keeps at most 20 unfinished notes. When full, the first key the dictionary
            ' enumerates is dropped with its total.
            If incomingVoiceChunks.Count >= 20 Then
                Dim staleID As String = incomingVoiceChunks.Keys.First()
                incomingVoiceChunks.Remove(staleID)
                incomingVoiceTotals.Remove(staleID)
            End If
            incomingVoiceChunks(id) = New SortedDictionary(Of Integer, Byte())()
            incomingVoiceTotals(id) = total
        Else
            Dim expectedTotal As Integer = 0
            ' A chunk whose total disagrees with the first chunk's discards the whole note.
            If Not incomingVoiceTotals.TryGetValue(id, expectedTotal) OrElse expectedTotal <> total Then
                incomingVoiceChunks.Remove(id)
                incomingVoiceTotals.Remove(id)
                Return
            End If
        End If
        ' A repeated index overwrites its slot, so the count reaches the total only when every
        ' distinct index has arrived.
        incomingVoiceChunks(id)(index) = part
        If incomingVoiceChunks(id).Count <> total Then Return
        Using stream As New MemoryStream()
            For Each chunk In incomingVoiceChunks(id)
                ' The assembled note is capped at 960000 bytes. Crossing it throws away the whole
                ' note.
                If stream.Length + chunk.Value.Length > 960000L Then
                    incomingVoiceChunks.Remove(id)
                    incomingVoiceTotals.Remove(id)
                    Return
                End If
                stream.Write(chunk.Value, 0, chunk.Value.Length)
            Next
            Dim pcm As Byte() = stream.ToArray()
            voiceNotes(id) = pcm
            AddVoiceMessage(id, pcm, False, DateTime.Now)
        End Using
        ' A finished note's chunks are removed, so a late duplicate chunk starts a new pending
        ' entry.
        incomingVoiceChunks.Remove(id)
        incomingVoiceTotals.Remove(id)
    End Sub

    Private Sub AddVoiceMessage(id As String, pcm As Byte(), outgoing As Boolean, sentAt As Date)
        ' Callers are already on the UI thread: the voice button click, or HandleIncomingProtocol
        ' after it marshals. The date-header rule matches AddMessage.
        If lastMessageDate.Date <> sentAt.Date Then
            Dim dateLabel As New Label() With {
                .AutoSize = True,
                .Text = sentAt.ToString("dddd, dd MMMM yyyy"),
                .ForeColor = Color.DimGray,
                .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
                .Margin = New Padding(6, 12, 6, 4)
            }
            messagesPanel.Controls.Add(dateLabel)
            lastMessageDate = sentAt.Date
        End If

        ' The same tag and width rules as text bubbles, so ApplyChatTheme colours it and themes
        ' its play button.
        Dim bubble As New Panel() With {
            .Name = "pnlChatMessageBubble",
            .Tag = If(outgoing, "OUT", "IN"),
            .Width = Math.Max(260, messagesPanel.ClientSize.Width - 42),
            .Height = 56,
            .BackColor = If(outgoing, Color.FromArgb(214, 242, 218), Color.White),
            .Margin = New Padding(4, 5, 4, 5),
            .Padding = New Padding(8)
        }
        Dim playButton As New Button() With {
            .Text = ChrW(9654) & "  Voice message",
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Looks up the PCM by ID at click time. Playback errors become a warning box.
        AddHandler playButton.Click, Sub()
                                         Try
                                             audioEngine.PlayPcm(voiceNotes(id))
                                         Catch ex As Exception
                                             WELLEDEXMessageManager.ShowWELLEDEXMessage("Unable to play voice message: " & ex.Message, MessageType.Warning, Me, "WELLEDEX Remote")
                                         End Try
                                     End Sub
        bubble.Controls.Add(playButton)
        messagesPanel.Controls.Add(bubble)
        messagesPanel.ScrollControlIntoView(bubble)
        ' Voice notes get a placeholder body and no delivery label, so receipts never touch them.
        messageBodies(id) = "[Voice message]"
        ApplyChatTheme()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Runs only on a real close, not on Hide. Any call state tells the peer the call is over.
        If callActive OrElse incomingCall OrElse outgoingCallPending Then
            RaiseEvent OutgoingProtocol("CHAT|CALL|END")
        End If
        ' The theme event source outlives the form, so it is unhooked here to stop callbacks into
        ' a closed window.
        RemoveHandler ThemeManager.ThemeChanged, AddressOf ThemeManager_ThemeChanged
        callTimer.Stop()
        If recordingVoiceNote Then
            recordingVoiceNote = False
            audioEngine.StopCapture()
        End If
        ' Capture is stopped before the engine is disposed, and the note buffer is released last.
        audioEngine.Dispose()
        If voiceNoteBuffer IsNot Nothing Then voiceNoteBuffer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class
