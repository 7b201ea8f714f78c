' Registers this computer's 9-digit ID with the relay server and sends connection requests over
' the same RelayClient. RegisterWithRelayServerAsync loops: connect, send REGISTER, read one
' reply, and on success await StartListeningAsync. When listening ends or any step throws, it
' waits five seconds and registers again, until the form is closing or the relay answers
' REGISTER_FAILED. btnConnectNow_Click requires a completed registration and a connected relay,
' then sends CONNECT and records pendingRemoteID; the relay's reply arrives later through the
' relay message handler.
Partial Public Class frmMain


    Private Async Function RegisterWithRelayServerAsync() As Task

        Dim remoteIDText As String = txtRemoteID.Text.Trim()

        ' A malformed own ID is reported once and registration is never attempted.
        If remoteIDText.Length <> 9 OrElse Not remoteIDText.All(AddressOf Char.IsDigit) Then

            WELLEDEXMessageManager.ShowWELLEDEXMessage("Invalid Remote ID", MessageType.Warning, Me, "WELLEDEX Remote")

            Return

        End If

        Do While Not isClosing

            Try

                UpdateConnectionUI("● Connecting...", Color.FromArgb(217, 154, 34), False)

                ' The relay host comes from an environment variable when it is set, otherwise from
                ' a built-in default; the port is always 9000.
                Dim relayHost As String = Environment.GetEnvironmentVariable("ELLEFEN_RELAY_HOST")

                If String.IsNullOrWhiteSpace(relayHost) Then
                    relayHost = "192.168.1.64"
                End If

                Await relay.ConnectAsync(relayHost.Trim(), 9000)

                Await relay.SendMessageAsync("REGISTER|" & remoteIDText)

                Dim response As String = Await relay.ReceiveMessageAsync()

                ' Exactly one reply is read. Anything other than the two known strings is thrown
                ' and retried like a network failure.
                Select Case response

                    Case "REGISTER_SUCCESS"

                        myRegisteredID = remoteIDText

                        WriteE2EEvent("REGISTERED|" & myRegisteredID)

                        UpdateConnectionUI("● Registered Successfully", Color.FromArgb(22, 134, 92), True)

                        ' Returns only when listening stops; the loop then waits and registers
                        ' again on a new connection.
                        Await relay.StartListeningAsync()

                    Case "REGISTER_FAILED"

                        UpdateConnectionUI("● Registration Failed", Color.FromArgb(214, 69, 69), False)

                        WELLEDEXMessageManager.ShowWELLEDEXMessage(
                            "Remote ID Already Registered",
                            MessageType.Warning,
                            Me,
                            "WELLEDEX Remote")

                        ' An ID that another client already holds is not retried.
                        Exit Do

                    Case Else

                        Throw New Exception("Registration Error: " & response)

                End Select

            Catch ex As Exception

                If isClosing Then

                    Exit Do

                End If

                UpdateConnectionUI("● Reconnecting...", Color.FromArgb(217, 154, 34), False)

            End Try

            If isClosing Then

                Exit Do

            End If

            Await Task.Delay(5000)

        Loop

    End Function

    ''' <summary>
    ''' Throws when the relay is down instead of failing silently, so the caller decides how to
    ''' report it.
    ''' </summary>
    Public Async Function SendConnectionResponseAsync(message As String) As Task

        If Not relay.IsConnected Then

            Throw New Exception("Relay Server Not Connected")

        End If

        Await relay.SendMessageAsync(message)

    End Function

    Private Async Sub btnConnectNow_Click(sender As Object, e As EventArgs) Handles btnConnectNow.Click

        Try

            Dim remoteID As String = txtConnectID.Text.Trim()

            If remoteID.Length <> 9 OrElse Not remoteID.All(AddressOf Char.IsDigit) Then

                WELLEDEXMessageManager.ShowWELLEDEXMessage(
        "Please Enter Valid Remote ID",
        MessageType.Warning,
        Me,
        "WELLEDEX Remote")

                Return

            End If

            If String.IsNullOrWhiteSpace(myRegisteredID) OrElse relay Is Nothing OrElse Not relay.IsConnected Then

                WELLEDEXMessageManager.ShowWELLEDEXMessage(
                    "Relay Server Registration Not Available",
                    MessageType.Warning,
                    Me,
                    "WELLEDEX Remote")

                Return

            End If

            ' The stored ID is trimmed before comparing, so stray whitespace cannot let a
            ' connection to oneself through.
            If remoteID = myRegisteredID.Trim() Then

                WELLEDEXMessageManager.ShowWELLEDEXMessage(
                    "You Cannot Connect To Your Own Remote ID",
                    MessageType.Warning,
                    Me,
                    "WELLEDEX Remote")

                Return

            End If

            UpdateConnectionUI("● Connecting...", Color.FromArgb(217, 154, 34), False)

            Await relay.SendMessageAsync("CONNECT|" & remoteID)

            ' Set only after the send succeeds. The requester later uses it as the peer ID for
            ' chat and for the direct file channel.
            pendingRemoteID = remoteID

            WriteE2EEvent("CONNECTION_REQUEST_SENT|" & remoteID)

        Catch ex As Exception

            ' Cleared so a failed request leaves no stale peer ID for the chat or file code.
            pendingRemoteID = String.Empty

            UpdateConnectionUI("● Disconnected", Color.Gray, True)

            WELLEDEXMessageManager.ShowWELLEDEXMessage(
                "Connection Error: " & ex.Message,
                MessageType.Error,
                Me,
                "WELLEDEX Remote")

        End Try

    End Sub

End Class
