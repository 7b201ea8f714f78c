Imports System.Drawing

''' <summary>
''' Reverse share capture and chat voice through the program's own classes, under Xvfb with the user32
''' and winmm stand-ins (stubs/native, LD_LIBRARY_PATH). Two frmChat windows are joined the way frmMain
''' joins a chat to the relay: one window's OutgoingProtocol goes to the other's HandleIncomingProtocol.
''' </summary>
Public Class RemoteInputVoiceTests
    Implements IDisposable

    ''' <summary>
    ''' Per-test temporary files: the recording side reads microphone bytes from micFile and
    ''' playback writes into speakerFile, as the tests below check.
    ''' </summary>
    Private ReadOnly micFile As String = Path.GetTempFileName()
    Private ReadOnly speakerFile As String = Path.GetTempFileName()

    Public Sub New()
        ' xUnit builds a new instance per test, so each test sets its own pair of files here.
        Environment.SetEnvironmentVariable("ELLEFEN_MIC_FILE", micFile)
        Environment.SetEnvironmentVariable("ELLEFEN_SPEAKER_FILE", speakerFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(micFile)
        File.Delete(speakerFile)
    End Sub

    Private Shared Function FindButton(form As Form, match As Func(Of Button, Boolean)) As Button
        ' Depth-first over nested controls with an explicit stack; children are pushed in order
        ' and popped last first, so match should pick out one button only.
        Dim pending As New Stack(Of Control)({form})
        Do While pending.Count > 0
            Dim control As Control = pending.Pop()
            Dim button = TryCast(control, Button)
            If button IsNot Nothing AndAlso match(button) Then Return button
            For Each child As Control In control.Controls
                pending.Push(child)
            Next
        Loop
        Return Nothing
    End Function

    ''' <summary>Shows two chat windows joined both ways; each sent line is also kept in a list.</summary>
    Private Shared Function Join(sender As frmChat, receiver As frmChat) As List(Of String)
        Dim sent As New List(Of String)()
        AddHandler sender.OutgoingProtocol, Sub(message)
                                                ' Locked because the audio counter below reads the
                                                ' list while call audio is being added.
                                                SyncLock sent
                                                    sent.Add(message)
                                                End SyncLock
                                                ' Handed straight to the other window, as the relay
                                                ' would pass it on.
                                                receiver.HandleIncomingProtocol(message)
                                            End Sub
        ' Only the sending side is shown; joining both ways shows both.
        sender.Show()
        Return sent
    End Function

    <Fact>
    Public Sub ViewerWindowIsBlackedOutOfTheReverseShareFrame()
        UiThread.Run(Sub(host)
                         Using viewer As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(100, 100), .Size = New Size(300, 200), .BackColor = Color.White}
                             viewer.Show()
                             ' Gives the window time to be mapped and painted before the capture.
                             UiThread.WaitFor(Function() False, 500)
                             Dim frame As CapturedScreenFrame = ScreenCapture.CaptureScreenFrame(True, viewer.Handle)
                             ' The frame is encoded image bytes; only the first Length bytes of
                             ' the buffer belong to it.
                             Using picture As New Bitmap(New MemoryStream(frame.Buffer, 0, frame.Length))
                                 ' The form spans screen x 100 to 400 and y 100 to 300, so (250,
                                 ' 200) lies inside it; the form's own white would fail the
                                 ' near-black check.
                                 Dim inside As Color = picture.GetPixel(250, 200)
                                 Assert.True(inside.R < 30 AndAlso inside.G < 30 AndAlso inside.B < 30, "viewer area " & inside.ToString())
                             End Using
                         End Using
                         host.Close()
                     End Sub)
    End Sub

    <Fact>
    Public Sub RecordedVoiceNoteArrivesInChunksAndPlaysByteForByte()
        Dim spoken(19999) As Byte
        ' A fixed seed gives the same 20000 bytes on every run.
        Call New Random(5).NextBytes(spoken)
        File.WriteAllBytes(micFile, spoken)
        UiThread.Run(Sub(host)
                         Using a As New frmChat(), b As New frmChat()
                             Dim sent = Join(a, b)
                             Join(b, a)
                             Dim record = FindButton(a, Function(x) x.Name = "btnVoiceMessage")
                             ' Two clicks 1.5 s apart start and stop the recording.
                             record.PerformClick()
                             UiThread.WaitFor(Function() False, 1500)
                             record.PerformClick()
                             Assert.True(sent.Count > 1, "more than one CHAT|VOICE chunk")
                             ' Field 5 of each CHAT|VOICE line holds a base64 chunk; the chunks
                             ' are joined in send order.
                             Dim note As Byte() = sent.Where(Function(line) line.StartsWith("CHAT|VOICE|")).SelectMany(Function(line) Convert.FromBase64String(line.Split("|"c)(5))).ToArray()
                             ' The note may run past the spoken bytes, so only its first 20000
                             ' must match.
                             Assert.Equal(spoken, note.Take(spoken.Length).ToArray())
                             FindButton(b, Function(x) x.Text.EndsWith("Voice message")).PerformClick()
                             ' Playback fills speakerFile; once it holds as many bytes as the
                             ' note, both must be equal.
                             Assert.True(UiThread.WaitFor(Function() New FileInfo(speakerFile).Length >= note.Length, 5000))
                             Assert.Equal(note, File.ReadAllBytes(speakerFile))
                             a.Close() : b.Close()
                         End Using
                         host.Close()
                     End Sub)
    End Sub

    <Fact>
    Public Sub CallCarriesAudioBothWaysUntilMuted()
        UiThread.Run(Sub(host)
                         Using a As New frmChat(), b As New frmChat()
                             Dim fromA = Join(a, b)
                             Dim fromB = Join(b, a)
                             ' Counts CHAT|AUDIO lines under the list's lock, since audio keeps
                             ' arriving during the call.
                             Dim audio = Function(lines As List(Of String))
                                             SyncLock lines
                                                 Return lines.Where(Function(line) line.StartsWith("CHAT|AUDIO|")).Count()
                                             End SyncLock
                                         End Function
                             a.BeginOutgoingCall()
                             FindButton(b, Function(x) x.Name = "btnAcceptCall").PerformClick()
                             ' Both sides must have sent audio and something must have been
                             ' played.
                             Assert.True(UiThread.WaitFor(Function() audio(fromA) > 0 AndAlso audio(fromB) > 0 AndAlso New FileInfo(speakerFile).Length > 0))
                             FindButton(a, Function(x) x.Name = "btnMuteCall").PerformClick()
                             ' Lets chunks already under way before the mute arrive, then takes
                             ' both counts.
                             UiThread.WaitFor(Function() False, 200)
                             Dim mutedA As Integer = audio(fromA), beforeB As Integer = audio(fromB)
                             UiThread.WaitFor(Function() False, 600)
                             ' Over the next 600 ms the muted side adds no audio lines while the
                             ' other keeps sending.
                             Assert.Equal(mutedA, audio(fromA))
                             Assert.True(audio(fromB) > beforeB, "the unmuted side still sends")
                             FindButton(a, Function(x) x.Name = "btnEndCall").PerformClick()
                             a.Close() : b.Close()
                         End Using
                         host.Close()
                     End Sub)
    End Sub

End Class
