' Sends this machine's screen to the peer on each screenTimer tick. isSendingScreen keeps ticks
' from overlapping, and capture runs on a worker thread. The interval backs off to 100 ms when no
' frame is produced and returns to 50 ms after a capture; a send error stops the timer.
Imports System.Threading.Tasks

Partial Public Class frmMain


    Private Async Sub ScreenTimer_Tick(sender As Object, e As EventArgs)

        If isSendingScreen OrElse
           relay Is Nothing OrElse
          Not relay.IsConnected Then

            Return

        End If

        isSendingScreen = True

        Try

            ' The one-shot request is taken and reset here, so only this tick uses fast capture.
            Dim useFastCapture As Boolean =
            forceNextScreenFrame

            forceNextScreenFrame = False

            Dim targetWindowHandle As IntPtr =
             IntPtr.Zero

            ' The visible viewer's window handle is passed to the capture; IntPtr.Zero is passed
            ' when no viewer is shown.
            If fullScreenForm IsNot Nothing AndAlso
              Not fullScreenForm.IsDisposed AndAlso
              fullScreenForm.IsHandleCreated AndAlso
              fullScreenForm.Visible Then

                targetWindowHandle =
                fullScreenForm.Handle

            End If

            Dim capturedFrame As CapturedScreenFrame =
            Await Task.Run(Function() ScreenCapture.CaptureScreenFrame(useFastCapture,
                                                                       targetWindowHandle))

            If capturedFrame Is Nothing Then
                screenTimer.Interval = 100
                Return
            End If
            screenTimer.Interval = 50

            Await relay.SendScreenFrameAsync(capturedFrame.Buffer, capturedFrame.Length)
            If Not e2eScreenSentLogged Then
                e2eScreenSentLogged = True
                WriteE2EEvent("SCREEN_SENT|" & capturedFrame.Length.ToString())
            End If

        Catch ex As Exception

            screenTimer.Stop()

            WELLEDEXMessageManager.ShowWELLEDEXMessage(
                "Screen Sending Error: " & ex.Message,
                MessageType.Error,
                Me,
                "WELLEDEX Remote")

        Finally

            ' Cleared in Finally so a failed tick never blocks later ticks or the stop loops that
            ' wait on this flag.
            isSendingScreen = False

        End Try

    End Sub
End Class
