Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Text
Imports ElleFen.Stubs

''' <summary>
''' The relay stand-in on 127.0.0.1:9000, the port frmMain always dials, with the environment the
''' main forms read: the relay host, and a peer list that does not exist (no direct channel).
''' </summary>
Public Class RelayFixture
    Implements IDisposable

    ''' <summary>
    ''' Port 9000 is fixed here because frmMain always dials it; the fixture is shared by every test
    ''' in SessionTests.
    ''' </summary>
    Private ReadOnly Relay As New RelayServer(9000)
    ''' <summary>
    ''' A fresh GUID path in the temp directory, which no file occupies.
    ''' </summary>
    Private ReadOnly settings As New Dictionary(Of String, String) From {
        {"ELLEFEN_RELAY_HOST", "127.0.0.1"}, {"ELLEFEN_TEST_PEER_STORE_PATH", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))}}

    Public Sub New()
        Relay.Start()
        For Each setting In settings
            Environment.SetEnvironmentVariable(setting.Key, setting.Value)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Relay.Stop()
        ' Also clears the variables the tests themselves set, so nothing leaks into later test
        ' classes.
        For Each name In settings.Keys.Concat({"ELLEFEN_TEST_ID", "ELLEFEN_E2E_LOG", "ELLEFEN_E2E_NO_MODAL_MESSAGES"})
            Environment.SetEnvironmentVariable(name, Nothing)
        Next
    End Sub
End Class

''' <summary>
''' Session jobs as the program runs them: RelayClient against the relay stand-in, and two main forms
''' (requester A, acceptor B) on one message loop, driven through their buttons.
''' </summary>
Public Class SessionTests
    Implements IClassFixture(Of RelayFixture)

    ''' <summary>
    ''' IDs count up from here, giving nine-digit values from 100000001; Interlocked keeps them
    ''' unique across threads, and the relay refuses a second registration of one ID.
    ''' </summary>
    Private Shared lastId As Integer = 100000000

    Private Shared Function NewId() As String
        Return Interlocked.Increment(lastId).ToString()
    End Function

    ''' <summary>
    ''' Assumes the next line the client receives is the reply to this message.
    ''' </summary>
    Private Shared Async Function Ask(client As RelayClient, message As String) As Task(Of String)
        Await client.SendMessageAsync(message)
        Return Await client.ReceiveMessageAsync()
    End Function

    <Fact>
    Public Async Function RelayClientRegistersOnceAndExchangesLinesWithItsPartner() As Task
        ' Its own server on port 0, so the system picks a free port, read back from server.Port.
        Dim server As New RelayServer(0)
        server.Start()
        Dim a As New RelayClient(), b As New RelayClient(), twin As New RelayClient()
        Try
            For Each client In {a, b, twin}
                Await client.ConnectAsync("127.0.0.1", server.Port)
            Next
            Assert.Equal("REGISTER_SUCCESS", Await Ask(a, "REGISTER|301000001"))
            Assert.Equal("REGISTER_SUCCESS", Await Ask(b, "REGISTER|301000002"))
            ' A second registration of an ID already taken fails.
            Assert.Equal("REGISTER_FAILED", Await Ask(twin, "REGISTER|301000001"))
            ' Handshake order: the requester's CONNECT reaches the target as INCOMING, and the
            ' target's ACCEPT reaches the requester as CONNECTION_ACCEPTED.
            Assert.Equal("CONNECT_SENT", Await Ask(a, "CONNECT|301000002"))
            Assert.Equal("INCOMING|301000001", Await b.ReceiveMessageAsync())
            Assert.Equal("ACCEPT_CONFIRMED", Await Ask(b, "ACCEPT|301000001"))
            Assert.Equal("CONNECTION_ACCEPTED|301000002", Await a.ReceiveMessageAsync())

            ' From here a listens in the background and raises MessageReceived; the
            ' BlockingCollection lets the test wait for each line with a timeout.
            Dim received As New BlockingCollection(Of String)()
            AddHandler a.MessageReceived, Sub(message) received.Add(message)
            Dim listening = a.StartListeningAsync()
            Dim frame As Byte() = {255, 216, 1, 2, 3}
            ' Sends only the first 4 bytes of the 5-byte array.
            Await b.SendScreenFrameAsync(frame, 4)
            Await b.SendMessageAsync("DISCONNECT_REMOTE")
            Dim line As String = Nothing
            Assert.True(received.TryTake(line, 5000))
            Dim parts = line.Split("|"c)
            ' Field 0 must be SCREEN and field 2 the base64 of those 4 bytes; field 1 is not
            ' checked.
            Assert.Equal({"SCREEN", Convert.ToBase64String(frame, 0, 4)}, {parts(0), parts(2)})
            Assert.True(received.TryTake(line, 5000))
            ' b's DISCONNECT_REMOTE reaches a as REMOTE_USER_ENDED.
            Assert.Equal("REMOTE_USER_ENDED", line)
            ' Stopping the relay makes a's listener report CONNECTION_ERROR and then end, which
            ' the Wait checks.
            server.Stop()
            Assert.True(received.TryTake(line, 5000))
            Assert.StartsWith("CONNECTION_ERROR|", line)
            Assert.True(listening.Wait(5000))
        Finally
            ' Runs on failure too, so the server and all three clients are shut down whichever
            ' assertion threw.
            server.Stop()
            For Each client In {a, b, twin}
                client.DisconnectAsync().Wait()
            Next
        End Try
    End Function

    ''' <summary>
    ''' Set by RunPair for each pair and read back by LogText.
    ''' </summary>
    Private logPath As String

    Private Function LogText() As String
        Return File.ReadAllText(logPath)
    End Function

    ''' <summary>
    ''' Opens A and B registered under new IDs, with their own event log, and runs body with them and
    ''' the notices shown. Notices stay off (ELLEFEN_E2E_NO_MODAL_MESSAGES) unless body turns them on:
    ''' both sides share one process and loop here, and Mono leaves one side's notice disabled when the
    ''' other's dialog shown over it closes. A timer closes notices and answers B's request dialog.
    ''' </summary>
    Private Sub RunPair(accept As Boolean, body As Action(Of frmMain, frmMain, List(Of String)))
        logPath = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("ELLEFEN_E2E_LOG", logPath)
        Environment.SetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES", "1")
        UiThread.Run(Sub(host)
                         Dim shown As New List(Of String)()
                         ' A Windows Forms timer ticks on this UI thread every 50 ms, so it
                         ' handles the dialogs on the same loop as the forms.
                         Dim answerer As New System.Windows.Forms.Timer() With {.Interval = 50}
                         AddHandler answerer.Tick, Sub()
                                                       For Each box In Application.OpenForms.OfType(Of frmWELLEDEXMessageBox)().Where(Function(f) f.Visible).ToList()
                                                           ' The text is kept in the order shown, which the
                                                           ' tests compare.
                                                           shown.Add(box.lblMessage.Text)
                                                           box.Close()
                                                       Next
                                                       For Each request In Application.OpenForms.OfType(Of frmIncomingRequest)().Where(Function(f) f.Visible).ToList()
                                                           ' accept picks the button for every incoming request
                                                           ' the timer finds.
                                                           If accept Then request.btnAccept.PerformClick() Else request.btnDecline.PerformClick()
                                                       Next
                                                   End Sub
                         answerer.Start()
                         Dim forms As New List(Of frmMain)()
                         Try
                             For Each side In {"A", "B"}
                                 ' A new ID per side, set just before that form is created.
                                 Environment.SetEnvironmentVariable("ELLEFEN_TEST_ID", NewId())
                                 Dim form As New frmMain()
                                 forms.Add(form)
                                 form.Show()
                                 ' B is only created once A has registered with the relay.
                                 Assert.True(UiThread.WaitFor(Function() form.lblConnectionStatus.Text = "● Registered Successfully"), side & " did not register")
                             Next
                             body(forms(0), forms(1), shown)
                         Finally
                             ' A form still disabled by a notice that just closed ignores Close.
                             UiThread.WaitFor(Function() forms.All(Function(form) form.Enabled))
                             forms.ForEach(Sub(form) form.Close())
                             ' Up to 10 s for both main forms to dispose; viewers, chats and other
                             ' windows still open are closed next, all but host.
                             UiThread.WaitFor(Function() forms.All(Function(form) form.IsDisposed), 10000)
                             For Each leftover In Application.OpenForms.Cast(Of Form)().Where(Function(form) form IsNot host).ToList()
                                 leftover.Close()
                             Next
                             answerer.Dispose()
                             host.Close()
                         End Try
                     End Sub, 60000)
    End Sub

    Private Shared Sub Dial(requester As frmMain, targetID As String)
        ' PerformClick does nothing on a disabled button, so the click waits until it is enabled.
        UiThread.WaitFor(Function() requester.btnConnectNow.Enabled)
        requester.txtConnectID.Text = targetID
        requester.btnConnectNow.PerformClick()
    End Sub

    ''' <summary>
    ''' A dials B, B accepts; returns A's viewer once it shows B's screen.
    ''' </summary>
    Private Shared Function Connect(a As frmMain, b As frmMain) As frmRemoteFullScreen
        ' B's own ID is read from its txtRemoteID.
        Dial(a, b.txtRemoteID.Text)
        Assert.True(UiThread.WaitFor(Function() a.lblConnectionStatus.Text = "● Connected" AndAlso b.lblConnectionStatus.Text = "● Connected"))
        ' The viewer is a form owned by A; exactly one must exist.
        Dim viewer = a.OwnedForms.OfType(Of frmRemoteFullScreen)().Single()
        Assert.True(UiThread.WaitFor(Function() viewer.picFullScreen.Image IsNot Nothing), "no frame from the acceptor")
        Return viewer
    End Function

    <Fact>
    Public Sub ConnectRefusalsShowTheirNoticesAndADeclineReachesBothSides()
        RunPair(False, Sub(a, b, shown)
                           Environment.SetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES", Nothing)
                           ' A five-digit ID, A's own ID and a nine-digit ID nobody registered,
                           ' each expected to give one notice in that order.
                           For Each attempt In {"12345", a.txtRemoteID.Text, "999999999"}
                               ' Counting before each attempt lets the wait see that attempt's own
                               ' notice.
                               Dim noticesBefore = shown.Count
                               Dial(a, attempt)
                               Assert.True(UiThread.WaitFor(Function() shown.Count > noticesBefore), attempt)
                           Next
                           Assert.Equal({"Please Enter Valid Remote ID", "You Cannot Connect To Your Own Remote ID", "Remote Computer Not Found"}, shown.ToArray())
                           ' With notices off again, the log must record that the notice for
                           ' CONNECT_SENT was suppressed.
                           Environment.SetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES", "1")
                           Dial(a, b.txtRemoteID.Text)
                           ' The timer declines B's request, and both status labels must show it.
                           Assert.True(UiThread.WaitFor(Function() a.lblConnectionStatus.Text = "● Connection Declined" AndAlso b.lblConnectionStatus.Text = "● Connection Declined"))
                           Assert.Contains("|CONNECT_SENT_MODAL_SUPPRESSED", LogText())
                       End Sub)
    End Sub

    <Fact>
    Public Sub AcceptedRequestConnectsBothSidesAndStreamsTheAcceptorScreen()
        RunPair(True, Sub(a, b, shown)
                          Dim viewer = Connect(a, b)
                          Assert.True(viewer.btnReverseShare.Visible)
                          ' The streamed image keeps the size of the primary screen.
                          Assert.Equal(Screen.PrimaryScreen.Bounds.Size, viewer.picFullScreen.Image.Size)
                      End Sub)
    End Sub

    <Fact>
    Public Sub ViewerMouseMoveAndClickReachTheAcceptor()
        RunPair(True, Sub(a, b, shown)
                          Dim picture = Connect(a, b).picFullScreen
                          ' The displayed image's bottom-right pixel, a screen corner no window covers.
                          Dim scale = Math.Min(picture.ClientSize.Width / picture.Image.Width, picture.ClientSize.Height / picture.Image.Height)
                          Dim x = CInt(Math.Floor((picture.ClientSize.Width + picture.Image.Width * scale) / 2)) - 1
                          Dim y = CInt(Math.Floor((picture.ClientSize.Height + picture.Image.Height * scale) / 2)) - 1
                          For Each handler In {"OnMouseMove", "OnMouseDown"}
                              ' Reflection calls the protected OnMouseMove and OnMouseDown,
                              ' raising the picture box's events with a right-button click at (x,
                              ' y) without moving the real pointer.
                              GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(picture, {New MouseEventArgs(MouseButtons.Right, 1, x, y, 0)})
                          Next
                          ' The shared event log must show both the move and the right click as
                          ' received.
                          Assert.True(UiThread.WaitFor(Function() LogText().Contains("|MOUSE_MOVE_RECEIVED|MOUSE|MOVE|") AndAlso LogText().Contains("|MOUSE_CLICK_RECEIVED|MOUSE|CLICK|RIGHT|")))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ReverseShareShowsTheRequesterScreenToTheAcceptorUntilStopped()
        RunPair(True, Sub(a, b, shown)
                          Dim viewer = Connect(a, b)
                          ' The first click starts the reverse share, the second stops it.
                          viewer.btnReverseShare.PerformClick()
                          Assert.True(UiThread.WaitFor(Function() b.OwnedForms.OfType(Of frmRemoteFullScreen)().Any(Function(reverse) reverse.picFullScreen.Image IsNot Nothing)))
                          viewer.btnReverseShare.PerformClick()
                          ' Stopped once no reverse viewer on B is visible.
                          Assert.True(UiThread.WaitFor(Function() Not b.OwnedForms.OfType(Of frmRemoteFullScreen)().Any(Function(reverse) reverse.Visible)))
                          ' The acceptor's own desktop is streamed again, with its main window still minimised.
                          Assert.Equal(FormWindowState.Minimized, b.WindowState)
                      End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheViewerEndsTheSessionOnBothSides()
        RunPair(True, Sub(a, b, shown)
                          Dim viewer = Connect(a, b)
                          ' Notices are turned on here so the end-of-session notice is captured.
                          Environment.SetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES", Nothing)
                          viewer.btnCloseFullScreen.PerformClick()
                          Assert.True(UiThread.WaitFor(Function() shown.Contains("Session Ended")))
                          Assert.Equal("● Disconnected", a.lblConnectionStatus.Text)
                          Assert.Equal("● Disconnected", b.lblConnectionStatus.Text)
                      End Sub)
    End Sub

    ''' <summary>
    ''' Each bubble of a chat window as "body|status".
    ''' </summary>
    Private Shared Function Bubbles(chat As frmChat) As String()
        ' Find with True searches nested controls; Controls(0) holds the body and Controls(1) a
        ' line whose status follows the first double space, e.g. "x  Read" gives "Read".
        Return chat.Controls.Find("pnlChatMessageBubble", True).Select(
            Function(bubble) bubble.Controls(0).Text & "|" & bubble.Controls(1).Text.Substring(bubble.Controls(1).Text.IndexOf("  ") + 2)).ToArray()
    End Function

    Private Shared Sub Send(chat As frmChat, text As String, Optional withEmoji As Boolean = False)
        Dim input = CType(chat.Controls.Find("txtChatMessage", True)(0), TextBox)
        input.Text = text
        ' Caret at the end, so the composer button's insertion lands after the typed text; "Hi"
        ' becomes "Hi " followed by the character in smile, as the chat test expects.
        input.SelectionStart = input.TextLength
        If withEmoji Then chat.Controls.Find("pnlChatComposer", True)(0).Controls.OfType(Of Button)().First(Function(button) button.Text = ChrW(9786)).PerformClick()
        CType(chat.Controls.Find("btnChatSend", True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub ChatMessagesGoBothWaysWithDeliveredAndReadReceipts()
        Dim smile As String = Char.ConvertFromUtf32(128522)
        RunPair(True, Sub(a, b, shown)
                          Dim viewer = Connect(a, b)
                          ' Opens A's chat with B from the viewer.
                          viewer.ChatAction.Invoke()
                          ' A lazy query over Application.OpenForms, so each later use sees
                          ' windows opened since.
                          Dim chats = Application.OpenForms.OfType(Of frmChat)()
                          Dim chatA = chats.Single(Function(chat) chat.PeerRemoteID = b.txtRemoteID.Text)
                          Send(chatA, "Hi", True)
                          Dim chatB As frmChat = Nothing
                          Assert.True(UiThread.WaitFor(Function()
                                                           ' B's chat window appears only once A's first
                                                           ' message arrives there.
                                                           chatB = chats.FirstOrDefault(Function(chat) chat.PeerRemoteID = a.txtRemoteID.Text)
                                                           Return chatB IsNot Nothing AndAlso Bubbles(chatB).Length = 1
                                                       End Function))
                          ' Each side then opens its chat as its user would: B from its toolbar, A from the viewer.
                          Application.OpenForms.OfType(Of frmChatToolbar)().Single().Controls.OfType(Of Button)().Single().PerformClick()
                          Send(chatB, "Hello back")
                          Assert.True(UiThread.WaitFor(Function() Bubbles(chatA).Length = 2))
                          ' A opens its chat again after B's reply arrived, which lets that reply
                          ' count as read.
                          viewer.ChatAction.Invoke()
                          Assert.True(UiThread.WaitFor(Function() Bubbles(chatA)(0).EndsWith("|Read") AndAlso Bubbles(chatB)(1).EndsWith("|Read")))
                          ' On each side its own message shows the other's receipt, Read, and the
                          ' message it received shows Received.
                          Assert.Equal({"Hi " & smile & "|Read", "Hello back|Received"}, Bubbles(chatA))
                          Assert.Equal({"Hi " & smile & "|Received", "Hello back|Read"}, Bubbles(chatB))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ChatHistoryIsShownWhenTheChatOpensAgain()
        ' A new window reads only the history file, as after a restart.
        Dim peer = NewId(), sentID = Guid.NewGuid().ToString("N"), receivedID = Guid.NewGuid().ToString("N")
        UiThread.Run(Sub(host)
                         Using first As New frmChat()
                             first.SetPeer(peer)
                             ' An outgoing message saved as Sent, raised to Delivered by the
                             ' receipt, then an incoming message whose body is base64 UTF-8.
                             first.AddMessage(sentID, "Hi", True, Date.Now, "Sent")
                             first.HandleIncomingProtocol("CHAT|DELIVERED|" & sentID)
                             first.HandleIncomingProtocol("CHAT|MSG|" & receivedID & "|0|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("Hello back")))
                         End Using
                         Using reopened As New frmChat()
                             ' Same peer, so the new window loads the history the first one
                             ' stored.
                             reopened.SetPeer(peer)
                             Assert.Equal({"Hi|Delivered", "Hello back|Received"}, Bubbles(reopened))
                         End Using
                         host.Close()
                     End Sub)
    End Sub

    <Fact>
    Public Sub CopyIdFillsTheClipboardAndTheThemeToggleKeepsTheStatus()
        RunPair(True, Sub(a, b, shown)
                          Environment.SetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES", Nothing)
                          a.btnCopyID.PerformClick()
                          Assert.True(UiThread.WaitFor(Function() shown.Contains("Remote ID Copied Successfully")))
                          Assert.Equal(a.txtRemoteID.Text, Clipboard.GetText())
                          a.btnTheme.PerformClick()
                          ' One toggle switches the shared theme to Dark, makes the button offer
                          ' Light Mode and leaves the status text as it was.
                          Assert.Equal({"Dark", "Light Mode", "● Registered Successfully"}, {ThemeManager.CurrentTheme.ToString(), a.btnTheme.Text, a.lblConnectionStatus.Text})
                          a.btnTheme.PerformClick()
                          ' The second toggle returns to Light, leaving ThemeManager's shared
                          ' theme in Light for later tests.
                          Assert.Equal({"Light", "Dark Mode"}, {ThemeManager.CurrentTheme.ToString(), a.btnTheme.Text})
                      End Sub)
    End Sub

End Class
