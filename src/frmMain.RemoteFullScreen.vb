' Handles the reverse-share toggle, in which the requester streams its own screen to the acceptor,
' and the closing of the full-screen viewer. Each side flips isReverseShareActive and starts or
' stops screenTimer. Before sending SCREEN_STOP, each stop path waits until isSendingScreen is
' False, so no frame follows the stop. When the requester closes the viewer, the whole remote
' session ends. When the acceptor closes it during reverse share, the acceptor goes back to
' streaming its own desktop and sends REVERSE_SHARE_STOPPED.
Partial Public Class frmMain
        ''' <summary>
        ''' Raised by the viewer's toggle. Only a requester with a live session and relay may act;
        ''' in every other case the viewer's toggle is forced back off.
        ''' </summary>
        Private Async Sub FullScreenForm_ReverseShareToggleRequested(requestedActive As Boolean)
            WriteE2EEvent("REVERSE_SHARE_TOGGLE_HANDLER_ENTERED|" & requestedActive.ToString())

            If Not isRequester OrElse
           Not isRemoteConnected OrElse
           isClosing OrElse
           isEndingSession OrElse
           relay Is Nothing OrElse
           Not relay.IsConnected Then

                WriteE2EEvent("REVERSE_SHARE_TOGGLE_REJECTED|" &
                          "Requester=" & isRequester.ToString() &
                          "|Connected=" & isRemoteConnected.ToString() &
                          "|Closing=" & isClosing.ToString() &
                          "|Ending=" & isEndingSession.ToString() &
                          "|RelayConnected=" & If(relay Is Nothing, "False", relay.IsConnected.ToString()))

                If fullScreenForm IsNot Nothing AndAlso Not fullScreenForm.IsDisposed Then
                    fullScreenForm.SetReverseShareActive(False)
                End If

                Return
            End If

            Try
                If requestedActive Then

                    ' The peer is told first. If the send throws, the Catch below leaves sharing
                    ' off instead of streaming to a peer that was never informed.
                    Await relay.SendMessageAsync("REVERSE_SHARE_START")

                    isReverseShareActive = True
                    ' forceNextScreenFrame makes the next tick use fast capture, and 50 ms is the
                    ' normal tick interval.
                    forceNextScreenFrame = True
                    screenTimer.Interval = 50
                    If fullScreenForm IsNot Nothing AndAlso Not fullScreenForm.IsDisposed Then
                        fullScreenForm.SetReverseShareActive(True)
                    End If

                    If Not screenTimer.Enabled Then
                        screenTimer.Start()
                    End If

                    WriteE2EEvent("REVERSE_SHARE_REQUESTED")

                Else

                    isReverseShareActive = False
                    screenTimer.Stop()

                    ' Polls every 10 ms until the current tick has finished sending, so
                    ' SCREEN_STOP is the last screen message the peer receives.
                    While isSendingScreen AndAlso Not isClosing
                        Await Task.Delay(10)
                    End While

                    ' SCREEN_STOP makes the peer clear its image before REVERSE_SHARE_STOP closes
                    ' its viewer.
                    Await relay.SendMessageAsync("SCREEN_STOP")

                    Await relay.SendMessageAsync("REVERSE_SHARE_STOP")
                    If fullScreenForm IsNot Nothing AndAlso Not fullScreenForm.IsDisposed Then
                        fullScreenForm.SetReverseShareActive(False)
                    End If
                    WriteE2EEvent("REVERSE_SHARE_STOP_REQUESTED")

                End If

            Catch
                ' Any send failure leaves sharing off, both in the flag and in the viewer's
                ' toggle.
                isReverseShareActive = False
                screenTimer.Stop()
                If fullScreenForm IsNot Nothing AndAlso Not fullScreenForm.IsDisposed Then
                    fullScreenForm.SetReverseShareActive(False)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the requester when the acceptor reports REVERSE_SHARE_STOPPED. It stops
        ''' streaming, waits out a frame in flight, and clears the peer's screen if the relay is
        ''' still up.
        ''' </summary>
        Private Async Sub StopReverseShareFromPeerAsync()
            isReverseShareActive = False
            screenTimer.Stop()

            While isSendingScreen AndAlso Not isClosing
                Await Task.Delay(10)
            End While

            Try
                If relay IsNot Nothing AndAlso relay.IsConnected Then
                    Await relay.SendMessageAsync("SCREEN_STOP")
                End If
            Catch
            End Try

            If fullScreenForm IsNot Nothing AndAlso Not fullScreenForm.IsDisposed Then
                fullScreenForm.SetReverseShareActive(False)
            End If

            WriteE2EEvent("REVERSE_SHARE_STOPPED_BY_PEER")
        End Sub

        ''' <summary>
        ''' Runs on the acceptor for REVERSE_SHARE_START. It stops sending its own desktop, waits
        ''' out any frame in flight, then opens a viewer to show the requester's screen.
        ''' </summary>
        Private Async Sub BeginReverseShareReceiverAsync()
            isReverseShareActive = True
            screenTimer.Stop()

            ' The wait also ends when the session is being ended, so a teardown is never held up
            ' by it.
            While isSendingScreen AndAlso Not isClosing AndAlso Not isEndingSession
                Await Task.Delay(10)
            End While

            ' The session may have ended during the wait; no viewer is opened then.
            If Not isClosing AndAlso Not isEndingSession AndAlso isRemoteConnected Then
                WriteE2EEvent("REVERSE_SHARE_OPENED")
                OpenRemoteFullScreen(True)

                If fullScreenForm IsNot Nothing AndAlso
           fullScreenForm.WindowState = FormWindowState.Maximized Then

                    WriteE2EEvent("REVERSE_SHARE_FULLSCREEN_MAXIMIZED")
                End If
            End If
        End Sub

        Private Async Sub FullScreenForm_FormClosed(sender As Object, e As FormClosedEventArgs)
            ' Cleared first, so later calls to ClearRemoteScreen, GetChatDialogOwner and
            ' OpenRemoteFullScreen ignore the closed window.
            fullScreenForm = Nothing

            ' On the requester, closing the viewer means disconnecting. This repeats
            ' EndRemoteSession's teardown without the notice. isEndingSession is set for the
            ' duration so relay messages arriving meanwhile cannot start a second teardown.
            If isRequester AndAlso
           isRemoteConnected AndAlso
           Not isEndingSession AndAlso
           Not isClosing Then

                isEndingSession = True
                CloseChatUi()
                pendingRemoteID = String.Empty
                screenTimer.Stop()
                ClearRemoteScreen()
                StopDirectFileSession()

                Try
                    ' A failed send is ignored; local state is reset either way.
                    Await relay.SendMessageAsync("DISCONNECT_REMOTE")
                Catch
                End Try

                isReverseShareActive = False
                isRemoteConnected = False
                UpdateConnectionUI("● Disconnected", Color.FromArgb(214, 69, 69), True)
                Me.WindowState = FormWindowState.Maximized
                Me.Show()
                Me.Activate()
                isRequester = False
                isEndingSession = False
                WriteE2EEvent("REQUESTER_FULLSCREEN_CLOSED_SESSION_DISCONNECTED")

                WriteE2EEvent("REQUESTER_MAIN_RESTORED_AFTER_FULLSCREEN_CLOSE")
                Return

            End If

            ' On the acceptor, closing the reverse-share viewer while still connected resumes
            ' streaming of its own desktop.
            If Not isRequester AndAlso
           isReverseShareActive AndAlso
           Not isEndingSession AndAlso
           Not isClosing Then

                isReverseShareActive = False

                Me.WindowState = FormWindowState.Maximized
                Me.Show()
                Me.Activate()

                If isRemoteConnected AndAlso Not isClosing AndAlso Not isEndingSession Then
                    forceNextScreenFrame = True
                    screenTimer.Interval = 50

                    If Not screenTimer.Enabled Then
                        screenTimer.Start()
                    End If
                End If

                Try
                    If relay IsNot Nothing AndAlso relay.IsConnected Then
                        ' The requester reacts to this message with StopReverseShareFromPeerAsync.
                        Await relay.SendMessageAsync("REVERSE_SHARE_STOPPED")
                    End If
                Catch
                End Try
            End If
        End Sub
End Class
