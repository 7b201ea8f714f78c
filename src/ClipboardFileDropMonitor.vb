Imports System.Collections.Specialized
Imports System.IO
Imports System.Threading

''' <summary>
''' Watches the clipboard with a Windows Forms timer (so it also runs where no user32 clipboard
''' listener exists) and raises FileDropClipboardChanged on the UI thread when files are copied or
''' cut. A cut is a file drop whose "Preferred DropEffect" says move.
''' </summary>
Public Class ClipboardFileDropMonitor
    Implements IDisposable

    Public Event FileDropClipboardChanged(paths As String(), isCut As Boolean)

    Private Const DragDropEffectMove As Integer = 2

    ''' <summary>
    ''' The file drop that SetFileDropListSilently placed last; seeing it again raises nothing.
    ''' </summary>
    Private Shared silentSignature As String = String.Empty

    Private ReadOnly pollTimer As New System.Windows.Forms.Timer With {.Interval = 400}
    Private lastSignature As String

    Public Sub New()
        ' Whatever is on the clipboard already was not copied during this run.
        lastSignature = ReadFileDrop(Nothing, Nothing)
        AddHandler pollTimer.Tick, AddressOf PollTimer_Tick
        pollTimer.Start()
    End Sub

    ''' <summary>
    ''' Puts received files on the clipboard without raising the event for them, so they are not
    ''' sent back. The clipboard needs an STA thread, so a worker thread caller gets one.
    ''' </summary>
    Public Shared Sub SetFileDropListSilently(paths As StringCollection)
        Dim items As String() = paths.Cast(Of String)().ToArray()
        silentSignature = MakeSignature(items, False)

        If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
            Clipboard.SetFileDropList(paths)
            Return
        End If

        Dim failure As Exception = Nothing
        Dim worker As New Thread(Sub()
                                     Try
                                         Clipboard.SetFileDropList(paths)
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        worker.Join()
        If failure IsNot Nothing Then Throw failure
    End Sub

    Private Sub PollTimer_Tick(sender As Object, e As EventArgs)
        Dim paths As String() = Nothing
        Dim isCut As Boolean
        Dim signature As String = ReadFileDrop(paths, isCut)
        If signature Is Nothing OrElse signature = lastSignature Then Return
        lastSignature = signature
        If paths Is Nothing OrElse signature = silentSignature Then Return
        RaiseEvent FileDropClipboardChanged(paths, isCut)
    End Sub

    ''' <summary>
    ''' Returns the signature of the clipboard's file drop (empty when there is none) and its
    ''' paths and cut flag; Nothing when the clipboard cannot be read.
    ''' </summary>
    Private Shared Function ReadFileDrop(ByRef paths As String(), ByRef isCut As Boolean) As String
        Try
            ' Windows keeps a file drop as String(), Mono as a StringCollection.
            Dim drop As IEnumerable = TryCast(Clipboard.GetData(DataFormats.FileDrop), IEnumerable)
            If drop Is Nothing Then Return String.Empty
            paths = drop.Cast(Of String)().ToArray()
            If paths.Length = 0 Then Return String.Empty
            Dim effect As MemoryStream = TryCast(Clipboard.GetData("Preferred DropEffect"), MemoryStream)
            If effect IsNot Nothing AndAlso effect.Length >= 4 Then
                isCut = (BitConverter.ToInt32(effect.ToArray(), 0) And DragDropEffectMove) = DragDropEffectMove
            End If
            Return MakeSignature(paths, isCut)
        Catch ex As Exception
            ' The clipboard is busy with another program; try again on the next tick.
            paths = Nothing
            Return Nothing
        End Try
    End Function

    Private Shared Function MakeSignature(paths As String(), isCut As Boolean) As String
        Return String.Join(vbLf, paths) & If(isCut, "|CUT", "|COPY")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        pollTimer.Stop()
        pollTimer.Dispose()
    End Sub

End Class
