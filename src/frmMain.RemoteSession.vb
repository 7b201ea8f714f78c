' Closing runs in two passes. The first FormClosing cancels the close and asynchronously shuts
' down chat, the direct channel, the clipboard monitor, the peer listener, the screen timer, the
' relay and the capture resources. It then sets isSafeClosing and calls Close again, and the
' second pass lets the form close. DisconnectRemoteAsync asks the relay to end the remote session.
Imports System.Threading.Tasks

Partial Public Class frmMain


    Private Async Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If isSafeClosing Then
            Return
        End If

        e.Cancel = True

        ' Further close attempts during the teardown stay cancelled and do nothing more.
        If isClosing Then Return

        isClosing = True

        CloseChatUi()

        StopDirectFileSession()

        If clipboardMonitor IsNot Nothing Then
            clipboardMonitor.Dispose()
            clipboardMonitor = Nothing
        End If

        If directPeerService IsNot Nothing Then
            Try
                Await directPeerService.StopAsync()
            Catch
            End Try
            directPeerService.Dispose()
            directPeerService = Nothing
        End If

        screenTimer.Stop()

        Try
            Await relay.DisconnectAsync()
        Catch
        End Try

        Try
            ScreenCapture.ReleaseResources()
        Catch
        End Try

        isSafeClosing = True
        Me.Close()

    End Sub

    Public Async Function DisconnectRemoteAsync() As Task

        Try

            Await relay.SendMessageAsync("DISCONNECT_REMOTE")

        Catch ex As Exception

            WELLEDEXMessageManager.ShowWELLEDEXMessage(
                "Unable to disconnect remote PC: " & ex.Message,
                MessageType.Error,
                Me,
                "WELLEDEX Remote")

        End Try

    End Function

End Class
