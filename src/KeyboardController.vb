Imports System.Runtime.InteropServices

''' <summary>
''' Turns key presses on an attached form into "MOUSE|KEY|DOWN|&lt;Keys value&gt;" and
''' "MOUSE|KEY|UP|&lt;Keys value&gt;" messages, and presses and releases received keys on this
''' computer. Keys held down on either side are remembered so they can be released.
''' </summary>
Public Class KeyboardController
    Implements IDisposable

    Private Const KEYEVENTF_KEYUP As UInteger = &H2

    <DllImport("user32.dll")>
    Private Shared Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As UInteger, ByVal dwExtraInfo As UIntPtr)
    End Sub

    Private _form As Form
    Private ReadOnly _localKeys As New HashSet(Of Keys)()
    Private ReadOnly _remoteKeys As New HashSet(Of Byte)()

    ''' <summary>
    ''' Raised on the UI thread with each message for the partner.
    ''' </summary>
    Public Event KeyboardMessageReady(message As String)

    ''' <summary>
    ''' KeyPreview lets the form see keys meant for its child controls. A form attached before is
    ''' detached first.
    ''' </summary>
    Public Sub AttachToForm(form As Form)
        Detach()
        _form = form
        form.KeyPreview = True
        AddHandler form.KeyDown, AddressOf Form_KeyDown
        AddHandler form.KeyUp, AddressOf Form_KeyUp
    End Sub

    ''' <summary>
    ''' Held keys stay remembered, so ReleaseLocalKeys still sends their UP messages afterwards.
    ''' </summary>
    Public Sub Detach()
        If _form Is Nothing Then Return
        RemoveHandler _form.KeyDown, AddressOf Form_KeyDown
        RemoveHandler _form.KeyUp, AddressOf Form_KeyUp
        _form = Nothing
    End Sub

    ''' <summary>
    ''' Auto-repeat sends DOWN again for a key that is already held.
    ''' </summary>
    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs)
        SyncLock _localKeys
            _localKeys.Add(e.KeyCode)
        End SyncLock
        RaiseEvent KeyboardMessageReady("MOUSE|KEY|DOWN|" & CInt(e.KeyCode).ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    Private Sub Form_KeyUp(sender As Object, e As KeyEventArgs)
        SyncLock _localKeys
            _localKeys.Remove(e.KeyCode)
        End SyncLock
        RaiseEvent KeyboardMessageReady("MOUSE|KEY|UP|" & CInt(e.KeyCode).ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Runs on the relay thread. Lines other than "MOUSE|KEY|DOWN|n" or "MOUSE|KEY|UP|n" with n a
    ''' virtual key from 1 to 254 are ignored.
    ''' </summary>
    Public Sub ProcessRemoteMessage(message As String)
        If message Is Nothing Then Return
        Dim parts As String() = message.Split("|"c)
        Dim virtualKey As Byte
        If parts.Length <> 4 OrElse parts(0) <> "MOUSE" OrElse parts(1) <> "KEY" OrElse
           Not Byte.TryParse(parts(3), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, virtualKey) OrElse
           virtualKey = 0 OrElse virtualKey = 255 Then Return

        SyncLock _remoteKeys
            If parts(2) = "DOWN" Then
                keybd_event(virtualKey, 0, 0, UIntPtr.Zero)
                _remoteKeys.Add(virtualKey)
            ElseIf parts(2) = "UP" Then
                keybd_event(virtualKey, 0, KEYEVENTF_KEYUP, UIntPtr.Zero)
                _remoteKeys.Remove(virtualKey)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends an UP message for every key still held on the attached form.
    ''' </summary>
    Public Sub ReleaseLocalKeys()
        Dim heldKeys As Keys()
        SyncLock _localKeys
            heldKeys = _localKeys.ToArray()
            _localKeys.Clear()
        End SyncLock
        For Each key As Keys In heldKeys
            RaiseEvent KeyboardMessageReady("MOUSE|KEY|UP|" & CInt(key).ToString(Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub

    ''' <summary>
    ''' Releases on this computer every key the partner pressed and has not released.
    ''' </summary>
    Public Sub ReleaseRemoteKeys()
        SyncLock _remoteKeys
            For Each virtualKey As Byte In _remoteKeys
                keybd_event(virtualKey, 0, KEYEVENTF_KEYUP, UIntPtr.Zero)
            Next
            _remoteKeys.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Releases injected keys and detaches from the form.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseRemoteKeys()
        Detach()
    End Sub

End Class
