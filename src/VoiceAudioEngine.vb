Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Microphone capture and speaker playback for voice calls and voice notes, through the Windows
''' wave API (winmm.dll) with a function callback. Capture and playback use one fixed headerless
''' format: 16 kHz, 16-bit, mono PCM. Captured audio arrives in 3200-byte blocks (100 ms), a size
''' that divides the 960000-byte voice note cap.
''' </summary>
Public Class VoiceAudioEngine
    Implements IDisposable

    Private Const SampleRate As Integer = 16000
    Private Const CaptureBlockBytes As Integer = 3200
    Private Const CaptureBufferCount As Integer = 4
    Private Const WaveMapper As Integer = -1
    Private Const CallbackFunction As Integer = &H30000
    Private Const WimData As Integer = &H3C0
    Private Const WhdrDone As Integer = 1

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Private Structure WAVEFORMATEX
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
        Public nBlockAlign As Short
        Public wBitsPerSample As Short
        Public cbSize As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure WAVEHDR
        Public lpData As IntPtr
        Public dwBufferLength As Integer
        Public dwBytesRecorded As Integer
        Public dwUser As IntPtr
        Public dwFlags As Integer
        Public dwLoops As Integer
        Public lpNext As IntPtr
        Public reserved As IntPtr
    End Structure

    Private Delegate Sub WaveCallback(handle As IntPtr, message As Integer, instance As IntPtr, param1 As IntPtr, param2 As IntPtr)

    <DllImport("winmm.dll")>
    Private Shared Function waveInOpen(ByRef handle As IntPtr, deviceID As Integer, ByRef format As WAVEFORMATEX, callback As WaveCallback, instance As IntPtr, flags As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveInPrepareHeader(handle As IntPtr, header As IntPtr, size As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveInUnprepareHeader(handle As IntPtr, header As IntPtr, size As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveInAddBuffer(handle As IntPtr, header As IntPtr, size As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveInStart(handle As IntPtr) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveInReset(handle As IntPtr) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveInClose(handle As IntPtr) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveOutOpen(ByRef handle As IntPtr, deviceID As Integer, ByRef format As WAVEFORMATEX, callback As WaveCallback, instance As IntPtr, flags As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveOutPrepareHeader(handle As IntPtr, header As IntPtr, size As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveOutUnprepareHeader(handle As IntPtr, header As IntPtr, size As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveOutWrite(handle As IntPtr, header As IntPtr, size As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveOutReset(handle As IntPtr) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Shared Function waveOutClose(handle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Raised on the capture thread with each captured block, except while Muted. Never raised
    ''' after StopCapture has returned.
    ''' </summary>
    Public Event AudioCaptured(data As Byte())

    ''' <summary>While True, captured audio is dropped instead of raised.</summary>
    Public Property Muted As Boolean

    Private Shared ReadOnly HeaderSize As Integer = Marshal.SizeOf(GetType(WAVEHDR))
    Private Shared ReadOnly Format As New WAVEFORMATEX With {
        .wFormatTag = 1, .nChannels = 1, .nSamplesPerSec = SampleRate, .nAvgBytesPerSec = SampleRate * 2,
        .nBlockAlign = 2, .wBitsPerSample = 16}

    ' The callback delegate lives in a field so that it is not collected while winmm holds it.
    Private ReadOnly callback As WaveCallback = AddressOf OnWaveMessage
    Private ReadOnly captureSignal As New AutoResetEvent(False)
    Private ReadOnly playGate As New Object()
    Private ReadOnly playing As New List(Of IntPtr)()
    Private captureHeaders As IntPtr() = {}
    Private captureHandle As IntPtr = IntPtr.Zero
    Private playHandle As IntPtr = IntPtr.Zero
    Private captureThread As Thread
    Private capturing As Boolean = False

    ''' <summary>
    ''' Opens the default microphone and starts raising AudioCaptured. Does nothing while capture
    ''' is already running; throws when no microphone can be opened.
    ''' </summary>
    Public Sub StartCapture()
        If capturing Then Return
        Dim result As Integer = waveInOpen(captureHandle, WaveMapper, Format, callback, IntPtr.Zero, CallbackFunction)
        If result <> 0 Then
            captureHandle = IntPtr.Zero
            Throw New InvalidOperationException("No microphone is available (wave input error " & result & ").")
        End If
        captureHeaders = Enumerable.Range(0, CaptureBufferCount).Select(Function(i) NewHeader(New Byte(CaptureBlockBytes - 1) {})).ToArray()
        For Each header As IntPtr In captureHeaders
            waveInPrepareHeader(captureHandle, header, HeaderSize)
            waveInAddBuffer(captureHandle, header, HeaderSize)
        Next
        capturing = True
        captureThread = New Thread(AddressOf CaptureLoop) With {.IsBackground = True, .Name = "VoiceAudioEngine capture"}
        captureThread.Start()
        waveInStart(captureHandle)
    End Sub

    ''' <summary>
    ''' Stops capture and closes the microphone. Waits for the capture thread, so no AudioCaptured
    ''' follows once this returns. Safe to call when capture is not running.
    ''' </summary>
    Public Sub StopCapture()
        If Not capturing Then Return
        capturing = False
        captureSignal.Set()
        captureThread.Join()
        waveInReset(captureHandle)
        For Each header As IntPtr In captureHeaders
            waveInUnprepareHeader(captureHandle, header, HeaderSize)
            FreeHeader(header)
        Next
        waveInClose(captureHandle)
        captureHandle = IntPtr.Zero
        captureHeaders = {}
    End Sub

    ''' <summary>
    ''' Queues a copy of the PCM for playback on the default speaker, opening it on first use, and
    ''' returns at once. Throws when no speaker can be opened.
    ''' </summary>
    Public Sub PlayPcm(pcm As Byte())
        SyncLock playGate
            ReleaseFinishedPlayback()
            If playHandle = IntPtr.Zero Then
                Dim result As Integer = waveOutOpen(playHandle, WaveMapper, Format, callback, IntPtr.Zero, CallbackFunction)
                If result <> 0 Then
                    playHandle = IntPtr.Zero
                    Throw New InvalidOperationException("No speaker is available (wave output error " & result & ").")
                End If
            End If
            Dim header As IntPtr = NewHeader(pcm)
            waveOutPrepareHeader(playHandle, header, HeaderSize)
            waveOutWrite(playHandle, header, HeaderSize)
            playing.Add(header)
        End SyncLock
    End Sub

    ''' <summary>Drops all queued and playing audio. The speaker stays open for later PlayPcm calls.</summary>
    Public Sub StopPlayback()
        SyncLock playGate
            If playHandle = IntPtr.Zero Then Return
            waveOutReset(playHandle)
            ReleaseFinishedPlayback()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopCapture()
        SyncLock playGate
            StopPlayback()
            If playHandle <> IntPtr.Zero Then waveOutClose(playHandle)
            playHandle = IntPtr.Zero
        End SyncLock
        captureSignal.Dispose()
    End Sub

    ''' <summary>
    ''' Called by winmm on its own thread. Only wakes the capture thread, because winmm must not be
    ''' called back from inside its callback; finished playback buffers are freed by PlayPcm and
    ''' StopPlayback.
    ''' </summary>
    Private Sub OnWaveMessage(handle As IntPtr, message As Integer, instance As IntPtr, param1 As IntPtr, param2 As IntPtr)
        If message = WimData Then captureSignal.Set()
    End Sub

    ''' <summary>
    ''' Hands each filled buffer, in the order they were queued, to AudioCaptured and queues it
    ''' again, until StopCapture.
    ''' </summary>
    Private Sub CaptureLoop()
        Dim index As Integer = 0
        Do While capturing
            captureSignal.WaitOne()
            Do While capturing
                Dim header As IntPtr = captureHeaders(index)
                Dim info As WAVEHDR = Marshal.PtrToStructure(Of WAVEHDR)(header)
                If (info.dwFlags And WhdrDone) = 0 Then Exit Do
                If Not Muted AndAlso info.dwBytesRecorded > 0 Then
                    Dim data As Byte() = New Byte(info.dwBytesRecorded - 1) {}
                    Marshal.Copy(info.lpData, data, 0, data.Length)
                    RaiseEvent AudioCaptured(data)
                End If
                waveInAddBuffer(captureHandle, header, HeaderSize)
                index = (index + 1) Mod captureHeaders.Length
            Loop
        Loop
    End Sub

    ''' <summary>Unprepares and frees the played buffers (all of them after a reset), which winmm marks done.</summary>
    Private Sub ReleaseFinishedPlayback()
        For Each header As IntPtr In playing.ToArray()
            If (Marshal.PtrToStructure(Of WAVEHDR)(header).dwFlags And WhdrDone) <> 0 Then
                waveOutUnprepareHeader(playHandle, header, HeaderSize)
                FreeHeader(header)
                playing.Remove(header)
            End If
        Next
    End Sub

    ''' <summary>Builds an unmanaged WAVEHDR over an unmanaged copy of the bytes.</summary>
    Private Shared Function NewHeader(bytes As Byte()) As IntPtr
        Dim info As New WAVEHDR With {.lpData = Marshal.AllocHGlobal(bytes.Length), .dwBufferLength = bytes.Length}
        Marshal.Copy(bytes, 0, info.lpData, bytes.Length)
        Dim header As IntPtr = Marshal.AllocHGlobal(HeaderSize)
        Marshal.StructureToPtr(info, header, False)
        Return header
    End Function

    Private Shared Sub FreeHeader(header As IntPtr)
        Marshal.FreeHGlobal(Marshal.PtrToStructure(Of WAVEHDR)(header).lpData)
        Marshal.FreeHGlobal(header)
    End Sub

End Class
