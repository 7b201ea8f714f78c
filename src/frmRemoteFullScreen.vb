' Shows a remote screen image in a resizable full-screen window and forwards local mouse and
' keyboard input to the remote side through a RelayClient. Frames arrive through
' UpdateRemoteImage, which keeps a private copy in the picture box. Mouse handlers map picture-box
' coordinates back to remote image pixels with TryGetRemoteScreenPoint, then send pipe-delimited
' MOUSE messages. On Shown, the window excludes itself from screen capture, attaches the keyboard
' controller and subscribes to its messages; closing releases keys first, then unsubscribes and
' disposes it. Header buttons call Action properties the owner supplies, and the reverse-share
' button asks the owner to toggle state through an event.
Imports System.Runtime.InteropServices

Partial Public Class frmRemoteFullScreen
    Private Const WDA_NONE As UInteger = &H0UI
    Private Const WDA_MONITOR As UInteger = &H1UI
    Private Const WDA_EXCLUDEFROMCAPTURE As UInteger = &H11UI

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowDisplayAffinity(hWnd As IntPtr, dwAffinity As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Checks IsHandleCreated first because reading Handle on a form without one would create it.
    ''' The fallback call's result is not checked, so the window may end up with no affinity set at
    ''' all.
    ''' </summary>
    Private Sub ProtectWindowFromRecursiveCapture()
        If Not IsHandleCreated OrElse IsDisposed Then
            Return
        End If

        If Not SetWindowDisplayAffinity(Handle, WDA_EXCLUDEFROMCAPTURE) Then
            ' Some Windows versions reject exclusion; monitor-only capture is the best fallback.
            SetWindowDisplayAffinity(Handle, WDA_MONITOR)
        End If
    End Sub

    Public Property RemoteImage As Image
    Public Property Relay As RelayClient
    Public Property FileTransferAction As Action
    Public Property ChatAction As Action
    Private _fileTransferButton As Button = Nothing
    Private _chatButton As Button = Nothing

    Public Event ReverseShareToggleRequested(isActive As Boolean)

    Private _canToggleReverseShare As Boolean = False
    Private _reverseShareActive As Boolean = False
    Private ReadOnly _fullScreenKeyboardController As New KeyboardController()

    ''' <summary>
    ''' The setter also shows or hides the button. The Nothing check covers the designer field not
    ''' existing yet.
    ''' </summary>
    Public Property CanToggleReverseShare As Boolean
        Get
            Return _canToggleReverseShare
        End Get
        Set(value As Boolean)
            _canToggleReverseShare = value
            If btnReverseShare IsNot Nothing Then
                btnReverseShare.Visible = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This method is the only place that changes _reverseShareActive. A click only requests a
    ''' change, and the owner confirms the new state here. The active state gets a solid highlight
    ''' colour and the inactive state is transparent.
    ''' </summary>
    Public Sub SetReverseShareActive(isActive As Boolean)
        _reverseShareActive = isActive
        If btnReverseShare IsNot Nothing Then
            btnReverseShare.BackColor = If(isActive, Color.FromArgb(22, 134, 92), Color.Transparent)
            btnReverseShare.ForeColor = Color.White
        End If
    End Sub

    ''' <summary>
    ''' The injected buttons are guarded by their fields, so running Load again does not add
    ''' duplicates to pnlHeader. Both buttons are anchored top-right at x=385 and x=499. The second
    ''' starts 4 pixels after the first one's 110-pixel width ends, so the pair keeps its spacing as
    ''' the header resizes.
    ''' </summary>
    Private Sub frmRemoteFullScreen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AppBranding.ApplyFormIcon(Me)
        AcceptButton = Nothing

        ' Inject File Transfer button only ONCE
        If _fileTransferButton Is Nothing Then
            _fileTransferButton = New Button()
            _fileTransferButton.Name = "btnFileTransferFullScreen"
            _fileTransferButton.Text = "File Transfer"
            _fileTransferButton.Size = New Size(110, 36)
            _fileTransferButton.Location = New Point(385, 0)
            _fileTransferButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            _fileTransferButton.FlatStyle = FlatStyle.Flat
            _fileTransferButton.FlatAppearance.BorderSize = 0
            _fileTransferButton.BackColor = Color.Transparent
            _fileTransferButton.ForeColor = Color.White
            _fileTransferButton.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            _fileTransferButton.Cursor = Cursors.Hand
            _fileTransferButton.TabStop = False
            ' The lambda reads FileTransferAction when the button is clicked, so the owner can
            ' assign or replace the action after Load.
            AddHandler _fileTransferButton.Click, Sub()
                                                      If FileTransferAction IsNot Nothing Then FileTransferAction.Invoke()
                                                  End Sub
            pnlHeader.Controls.Add(_fileTransferButton)
            _fileTransferButton.BringToFront()
        End If
        If _chatButton Is Nothing Then
            _chatButton = New Button()
            _chatButton.Name = "btnChatFullScreen"
            _chatButton.Text = "Chat"
            _chatButton.Size = New Size(62, 36)
            _chatButton.Location = New Point(499, 0)
            _chatButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            _chatButton.FlatStyle = FlatStyle.Flat
            _chatButton.FlatAppearance.BorderSize = 0
            _chatButton.BackColor = Color.Transparent
            _chatButton.ForeColor = Color.White
            _chatButton.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            _chatButton.Cursor = Cursors.Hand
            _chatButton.TabStop = False
            AddHandler _chatButton.Click, Sub()
                                              If ChatAction IsNot Nothing Then ChatAction.Invoke()
                                          End Sub
            pnlHeader.Controls.Add(_chatButton)
            _chatButton.BringToFront()
        End If

        ' Runs after the buttons are injected, so they are already on the form when the theme is
        ' applied.
        ThemeManager.ApplyTheme(Me)
    End Sub
    ''' <summary>
    ''' Copies the frame with New Bitmap, so the caller keeps ownership of sourceImage and may
    ''' dispose it. The old image is disposed only after the new one is assigned, so the picture box
    ''' never holds a disposed bitmap.
    ''' </summary>
    Public Sub UpdateRemoteImage(sourceImage As Image)
        If sourceImage Is Nothing Then
            Return
        End If

        Dim previewImage = New Bitmap(sourceImage)
        Dim previousImage = picFullScreen.Image
        picFullScreen.Image = previewImage
        If previousImage IsNot Nothing Then
            previousImage.Dispose()
        End If
    End Sub

    Public Sub ClearRemoteImage()
        Dim previousImage = picFullScreen.Image
        picFullScreen.Image = Nothing
        If previousImage IsNot Nothing Then
            previousImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Assumes the image is drawn uniformly scaled and centred. Example: a 1920x1000 client and a
    ''' 1280x720 image give scale min(1.5, 1.389)=1.389, so the image is shown 1777.8x1000 with
    ''' offsetX 71.1. A click at x=960 maps to (960-71.1)/1.389 = 640. A click left of 71.1 falls in
    ''' the side bars and returns False.
    ''' </summary>
    Private Function TryGetRemoteScreenPoint(imageX As Integer, imageY As Integer, ByRef remotePoint As Point) As Boolean
        remotePoint = Point.Empty

        If picFullScreen.Image Is Nothing Then
            Return False
        End If

        Dim imageWidth = picFullScreen.Image.Width
        Dim imageHeight = picFullScreen.Image.Height
        If picFullScreen.ClientSize.Width <= 0 OrElse picFullScreen.ClientSize.Height <= 0 OrElse imageWidth <= 0 OrElse imageHeight <= 0 Then
            Return False
        End If

        Dim scale = Math.Min(CDbl(picFullScreen.ClientSize.Width) / CDbl(imageWidth), CDbl(picFullScreen.ClientSize.Height) / CDbl(imageHeight))
        If scale <= 0 Then
            Return False
        End If

        Dim displayedWidth = imageWidth * scale
        Dim displayedHeight = imageHeight * scale
        Dim offsetX = (picFullScreen.ClientSize.Width - displayedWidth) / 2
        Dim offsetY = (picFullScreen.ClientSize.Height - displayedHeight) / 2

        If imageX < offsetX OrElse imageX >= offsetX + displayedWidth OrElse imageY < offsetY OrElse imageY >= offsetY + displayedHeight Then
            Return False
        End If

        ' CInt rounds to nearest, so a point just inside the right or bottom edge can round up to
        ' imageWidth or imageHeight. The clamps below pull such a value back to the last pixel,
        ' for example 1280 becomes 1279.
        Dim remoteX = CInt((imageX - offsetX) / scale)
        Dim remoteY = CInt((imageY - offsetY) / scale)
        remoteX = Math.Max(0, Math.Min(remoteX, imageWidth - 1))
        remoteY = Math.Max(0, Math.Min(remoteY, imageHeight - 1))
        remotePoint = New Point(remoteX, remoteY)
        Return True
    End Function

    ''' <summary>
    ''' Requests the opposite of the last confirmed state without flipping it locally. Repeated
    ''' clicks before the owner calls SetReverseShareActive all request the same value.
    ''' </summary>
    Private Sub btnReverseShare_Click(sender As Object, e As EventArgs) Handles btnReverseShare.Click
        WriteReverseShareE2EEvent("REVERSE_SHARE_BUTTON_CLICKED")
        If Not _canToggleReverseShare Then
            WriteReverseShareE2EEvent("REVERSE_SHARE_BUTTON_REJECTED|CanToggle=False")
            Return
        End If

        WriteReverseShareE2EEvent("REVERSE_SHARE_BUTTON_EVENT_RAISED")
        RaiseEvent ReverseShareToggleRequested(Not _reverseShareActive)
    End Sub

    ''' <summary>
    ''' Logging happens only when ELLEFEN_E2E_LOG is set. Write failures are ignored so logging can
    ''' never affect the button. Each line is a UTC round-trip timestamp, then "|" and the event
    ''' text.
    ''' </summary>
    Private Sub WriteReverseShareE2EEvent(eventText As String)
        Dim logPath = Environment.GetEnvironmentVariable("ELLEFEN_E2E_LOG")
        If String.IsNullOrWhiteSpace(logPath) Then
            Return
        End If

        ' An empty catch, so an unwritable log path is silently skipped.
        Try
            System.IO.File.AppendAllText(logPath, DateTime.UtcNow.ToString("O") & "|" & eventText & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnCloseFullScreen_Click(sender As Object, e As EventArgs) Handles btnCloseFullScreen.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Everything is in one Try, so a failure in AttachToForm skips the focus and handler
    ''' subscriptions that follow it. TabStop is enabled so the picture box can take focus and
    ''' receive keystrokes.
    ''' </summary>
    Private Sub frmRemoteFullScreen_KeyboardIntegration_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' Exclude this window from recursive capture. If the Windows version
            ' rejects exclusion, fall back to monitor-content capture mode.
            ProtectWindowFromRecursiveCapture()

            ' Attach keyboard and focus
            _fullScreenKeyboardController.AttachToForm(Me)
            picFullScreen.TabStop = True
            picFullScreen.Focus()
            ' Only subscribe to the event; keyboard remains attached for the window's lifetime
            AddHandler _fullScreenKeyboardController.KeyboardMessageReady, AddressOf FullScreenKeyboard_KeyboardMessageReady
            ' Ensure keyboard is detached and keys released when form closes
            AddHandler Me.FormClosing, AddressOf FullScreenKeyboard_FormClosing
            AddHandler Me.FormClosed, AddressOf FullScreenKeyboard_FormClosed
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs in FormClosing, before FormClosed removes the KeyboardMessageReady handler, so any
    ''' messages raised while keys are released can still reach the relay.
    ''' </summary>
    Private Sub FullScreenKeyboard_FormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            _fullScreenKeyboardController.ReleaseLocalKeys()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unsubscribes before disposing, so the disposed controller cannot call back into this form.
    ''' </summary>
    Private Sub FullScreenKeyboard_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            RemoveHandler _fullScreenKeyboardController.KeyboardMessageReady, AddressOf FullScreenKeyboard_KeyboardMessageReady
            _fullScreenKeyboardController.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnMinimizeFullScreen_Click(sender As Object, e As EventArgs) Handles btnMinimizeFullScreen.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub btnMaximizeFullScreen_Click(sender As Object, e As EventArgs) Handles btnMaximizeFullScreen.Click
        ' The button glyph shows the action the next click will perform: restore while maximized,
        ' maximize while normal.
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            btnMaximizeFullScreen.Text = "□"
        Else
            Me.WindowState = FormWindowState.Maximized
            btnMaximizeFullScreen.Text = "❐"
        End If
    End Sub

    ''' <summary>
    ''' Sends MOUSE|MOVE|x|y|width|height, where width and height are the current image size in
    ''' pixels. Invariant culture keeps the numbers free of locale group separators. Points in the
    ''' letterbox bars, and send failures, are silently dropped.
    ''' </summary>
    Private Async Sub picFullScreen_MouseMove(sender As Object, e As MouseEventArgs) Handles picFullScreen.MouseMove
        ' Forward all mouse movement to the remote side (client)
        If Relay IsNot Nothing AndAlso Relay.IsConnected AndAlso picFullScreen.Image IsNot Nothing Then
            Dim remotePoint As Point
            If TryGetRemoteScreenPoint(e.X, e.Y, remotePoint) Then
                Try
                    Await Relay.SendMessageAsync("MOUSE|MOVE|" & remotePoint.X.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & remotePoint.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & picFullScreen.Image.Width.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & picFullScreen.Image.Height.ToString(Globalization.CultureInfo.InvariantCulture))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only left and right buttons are forwarded, as MOUSE|CLICK|button|x|y on button down. Other
    ''' buttons, and clicks outside the displayed image, send nothing.
    ''' </summary>
    Private Async Sub picFullScreen_MouseDown(sender As Object, e As MouseEventArgs) Handles picFullScreen.MouseDown
        ' Forward mouse clicks (left/right) to the remote side (client)
        If Relay IsNot Nothing AndAlso Relay.IsConnected AndAlso picFullScreen.Image IsNot Nothing Then
            Dim remotePoint As Point
            If Not TryGetRemoteScreenPoint(e.X, e.Y, remotePoint) Then
                Return
            End If

            Dim mouseButton As String = Nothing
            If e.Button = MouseButtons.Left Then
                mouseButton = "LEFT"
            ElseIf e.Button = MouseButtons.Right Then
                mouseButton = "RIGHT"
            End If

            If mouseButton IsNot Nothing Then
                Try
                    Await Relay.SendMessageAsync("MOUSE|CLICK|" & mouseButton & "|" & remotePoint.X.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & remotePoint.Y.ToString(Globalization.CultureInfo.InvariantCulture))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the controller's message text through unchanged. It is dropped when the relay is
    ''' missing or disconnected.
    ''' </summary>
    Private Async Sub FullScreenKeyboard_KeyboardMessageReady(message As String)
        If Relay IsNot Nothing AndAlso Relay.IsConnected Then
            Try
                Await Relay.SendMessageAsync(message)
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
