''' <summary>
''' VoiceAudioEngine against the winmm stand-in (stubs/native, LD_LIBRARY_PATH): the microphone reads
''' ELLEFEN_MIC_FILE and the speaker appends to ELLEFEN_SPEAKER_FILE, both read when a device opens.
''' </summary>
Public Class VoiceAudioEngineTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary files
    ''' and its own engine.
    ''' </summary>
    Private ReadOnly micFile As String = Path.GetTempFileName()
    Private ReadOnly speakerFile As String = Path.GetTempFileName()
    Private ReadOnly engine As New VoiceAudioEngine()

    Public Sub New()
        ' Both variables are set before any test opens a device, so the engine reads this
        ' instance's files.
        Environment.SetEnvironmentVariable("ELLEFEN_MIC_FILE", micFile)
        Environment.SetEnvironmentVariable("ELLEFEN_SPEAKER_FILE", speakerFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The engine is disposed before its files are deleted, so no open device still uses them.
        engine.Dispose()
        File.Delete(micFile)
        File.Delete(speakerFile)
    End Sub

    <Fact>
    Public Sub CapturedMicrophoneAudioPlaysBackByteForByte()
        ' 6400 seeded random bytes make the capture check repeatable.
        Dim spoken(6399) As Byte
        Call New Random(7).NextBytes(spoken)
        File.WriteAllBytes(micFile, spoken)
        Dim captured As New MemoryStream()
        AddHandler engine.AudioCaptured, Sub(data)
                                             ' Blocks arrive on the engine's thread, so writes to
                                             ' the stream are locked.
                                             SyncLock captured
                                                 captured.Write(data, 0, data.Length)
                                             End SyncLock
                                         End Sub
        engine.StartCapture()
        Assert.True(UiThread.WaitFor(Function() captured.Length >= 9600))
        engine.StopCapture()
        Dim pcm As Byte() = captured.ToArray()
        Assert.Equal(spoken, pcm.Take(6400).ToArray())
        Assert.True(pcm.Skip(6400).All(Function(b) b = 0), "silence after the microphone file ends")
        Dim sent As Byte() = CType(pcm.Clone(), Byte())
        engine.PlayPcm(pcm)
        Assert.Equal(sent, pcm)
        ' The speaker file is written asynchronously, so the test polls its length first.
        Assert.True(UiThread.WaitFor(Function() New FileInfo(speakerFile).Length >= pcm.Length))
        Assert.Equal(pcm, File.ReadAllBytes(speakerFile))
    End Sub

    <Fact>
    Public Sub MutedCaptureRaisesNothing()
        Dim raised As Integer = 0
        AddHandler engine.AudioCaptured, Sub(data) Interlocked.Increment(raised)
        engine.Muted = True
        engine.StartCapture()
        Thread.Sleep(350)
        engine.StopCapture()
        Assert.Equal(0, raised)
    End Sub

    <Fact>
    Public Sub NoAudioCapturedAfterStopCaptureReturns()
        Dim raised As Integer = 0
        ' The handler sets this flag for its 80 ms sleep, so it is still true if StopCapture
        ' returns while a block is being handled.
        Dim handling As Boolean = False
        AddHandler engine.AudioCaptured, Sub(data)
                                             handling = True
                                             Interlocked.Increment(raised)
                                             Thread.Sleep(80)
                                             handling = False
                                         End Sub
        engine.StartCapture()
        Assert.True(UiThread.WaitFor(Function() raised > 0))
        engine.StopCapture()
        Assert.False(handling, "StopCapture waits for a block being handled")
        Dim atStop As Integer = raised
        Thread.Sleep(300)
        ' Calling StopCapture a second time after 300 ms must not throw, and the count must not
        ' have grown.
        engine.StopCapture()
        Assert.Equal(atStop, raised)
    End Sub

    <Fact>
    Public Sub StartCaptureThrowsWithoutMicrophone()
        ' A path under a file cannot exist, so opening the microphone fails.
        Environment.SetEnvironmentVariable("ELLEFEN_MIC_FILE", Path.Combine(micFile, "absent"))
        Assert.Throws(Of InvalidOperationException)(Sub() engine.StartCapture())
    End Sub

    <Fact>
    Public Sub StopPlaybackDropsAudioNotYetPlayed()
        Dim first As Byte() = Enumerable.Repeat(CByte(1), 3200).ToArray()
        engine.PlayPcm(first)
        engine.PlayPcm(Enumerable.Repeat(CByte(2), 32000).ToArray())
        Assert.True(UiThread.WaitFor(Function() New FileInfo(speakerFile).Length > 0))
        engine.StopPlayback()
        Thread.Sleep(1200)
        ' Only the 3200-byte first buffer reaches the speaker; the 32000 bytes queued behind it
        ' are dropped.
        Assert.Equal(first, File.ReadAllBytes(speakerFile))
    End Sub

End Class
