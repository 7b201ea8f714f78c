Imports System.Collections.Specialized

''' <summary>
''' Both tests do all their work inside the callback of UiThread.Run and close the host at the end
''' of it, so that Run can return once the assertions have passed.
''' </summary>
Public Class ClipboardFileDropMonitorTests

    ''' <summary>
    ''' Wraps plain paths in the StringCollection that Clipboard.SetFileDropList and
    ''' SetFileDropListSilently take.
    ''' </summary>
    Private Shared Function FileList(ParamArray paths As String()) As StringCollection
        Dim list As New StringCollection()
        list.AddRange(paths)
        Return list
    End Function

    <Fact>
    Public Sub CopiedFilesRaiseTheEventButSilentlyPlacedFilesDoNot()
        Dim raised As New List(Of String)
        Dim cutFlags As New List(Of Boolean)
        UiThread.Run(Sub(host)
                         Using monitor As New ClipboardFileDropMonitor()
                             AddHandler monitor.FileDropClipboardChanged, Sub(paths, isCut)
                                                                              raised.AddRange(paths)
                                                                              cutFlags.Add(isCut)
                                                                          End Sub
                             Clipboard.SetFileDropList(FileList("/tmp/copied-a.txt", "/tmp/copied-b.txt"))
                             ' A plain SetFileDropList carries no drop effect, so the one event
                             ' should report both paths in order and a single False cut flag.
                             Assert.True(UiThread.WaitFor(Function() raised.Count > 0))
                             Assert.Equal({"/tmp/copied-a.txt", "/tmp/copied-b.txt"}, raised.ToArray())
                             Assert.Equal({False}, cutFlags.ToArray())

                             raised.Clear()
                             ClipboardFileDropMonitor.SetFileDropListSilently(FileList("/tmp/received.txt"))
                             ' With a condition that never holds, WaitFor just waits out 1500 ms.
                             ' That gives any stray event time to arrive before the test asserts
                             ' that none came.
                             UiThread.WaitFor(Function() False, 1500)
                             Assert.Empty(raised)
                         End Using
                         host.Close()
                     End Sub)
    End Sub

    <Fact>
    Public Sub CutFilesAreReportedAsCut()
        Dim cutFlags As New List(Of Boolean)
        UiThread.Run(Sub(host)
                         Using monitor As New ClipboardFileDropMonitor()
                             AddHandler monitor.FileDropClipboardChanged, Sub(paths, isCut) cutFlags.Add(isCut)
                             Dim data As New DataObject()
                             data.SetData(DataFormats.FileDrop, New String() {"/tmp/cut-source.txt"})
                             ' "Preferred DropEffect" is the standard Windows clipboard format for
                             ' the intended drop. BitConverter writes 2 as four little-endian
                             ' bytes, which is DROPEFFECT_MOVE, the value that marks a cut.
                             data.SetData("Preferred DropEffect", New MemoryStream(BitConverter.GetBytes(2)))
                             Clipboard.SetDataObject(data, True)
                             Assert.True(UiThread.WaitFor(Function() cutFlags.Count > 0), "no event")
                             Assert.True(cutFlags(0))
                         End Using
                         host.Close()
                     End Sub)
    End Sub

End Class
