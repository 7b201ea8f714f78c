' Implements the sending side and cancellation of the "FILE|" protocol. SendSourceAsync hashes the
' source and derives a transfer ID from name, length and hash. It announces the transfer with
' BEGIN and waits up to 60 seconds for READY. It then streams 24576-byte Base64 chunks from the
' resume offset, sends END, and waits up to 10 minutes for COMPLETE. Files go as they are, while
' folders and clipboard selections are zipped into a temporary archive first.
' SendClipboardItemsAsync stages clipboard items in a temporary folder, sends them, and on a cut
' deletes only sources whose content hash matches the staged copy.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class FileTransferManager
    Public Async Function SendFileAsync(sourcePath As String) As Task
        Await SendSourceAsync(sourcePath, False)
    End Function

    Public Async Function SendFolderAsync(sourcePath As String) As Task
        Await SendSourceAsync(sourcePath, True)
    End Function

    ''' <summary>
    ''' Nothing is deleted at the source until SendSourceAsync returns, which happens only after the
    ''' receiver has answered COMPLETE.
    ''' </summary>
    Public Async Function SendClipboardItemsAsync(paths As IEnumerable(Of String), isCut As Boolean) As Task
        ' Share only validated top-level clipboard sources. The staged copy is
        ' verified identically to file/folder transfers before the normal
        ' Windows file-drop clipboard representation is recreated.
        If paths Is Nothing Then Throw New ArgumentNullException(NameOf(paths))
        If Not IsConnected Then Throw New IOException("Direct peer session is not connected.")
        ' Blank entries are dropped. Paths are made absolute and de-duplicated without regard to
        ' case.
        Dim itemPaths = paths.Where(Function(candidate) Not String.IsNullOrWhiteSpace(candidate)).Select(Function(candidate) Path.GetFullPath(candidate)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If itemPaths.Count = 0 Then Return

        ' The staging folder has a fresh GUID name, so concurrent clipboard sends never share one.
        Dim stagingDirectory = Path.Combine(Path.GetTempPath(), "ElleFen-Clipboard-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(stagingDirectory)
        Try
            Await Task.Run(Sub()
                               ' Paste replaces a matching existing item. Delete
                               ' top-level collisions at the source only after
                               ' the staged destination item has been verified,
                               ' and only an exact copy is ever removed.
                               Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                               ' Each item lands directly in the flat staging folder under its own
                               ' name. Two sources with the same final name, such as one "Data" in
                               ' two different folders, would collide, so that case is rejected.
                               For Each itemPath In itemPaths
                                   If Not File.Exists(itemPath) AndAlso Not Directory.Exists(itemPath) Then Throw New FileNotFoundException("A clipboard source no longer exists.", itemPath)
                                   ' The trailing separator is trimmed so a folder path ending in
                                   ' "\" still yields its last segment instead of an empty name.
                                   Dim name = Path.GetFileName(itemPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
                                   If String.IsNullOrWhiteSpace(name) OrElse Not names.Add(name) Then Throw New IOException("The selected items contain duplicate or invalid names.")
                                   Dim destination = Path.Combine(stagingDirectory, name)
                                   If File.Exists(itemPath) Then
                                       Dim info As New FileInfo(itemPath)
                                       ' A file that is a reparse point is skipped without error.
                                       ' It is never staged, so the cut step below never deletes
                                       ' it.
                                       If (info.Attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then File.Copy(itemPath, destination, False)
                                   Else
                                       ' A linked root folder makes CopyDirectoryTree throw, which
                                       ' aborts the whole clipboard send.
                                       CopyDirectoryTree(itemPath, destination)
                                   End If
                               Next
                           End Sub)
            ' Sent as a folder archive with kind CLIPBOARD, which makes the receiver put the
            ' top-level extracted entries on its clipboard.
            Await SendSourceAsync(stagingDirectory, True, "CLIPBOARD", "Clipboard Items")
            If isCut Then
                Await Task.Run(Sub()
                                   For Each itemPath In itemPaths
                                       Dim stagedItem = Path.Combine(stagingDirectory, Path.GetFileName(itemPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)))
                                       If File.Exists(stagedItem) Then
                                           ' Each source file is hashed again and compared with
                                           ' its staged copy. A source changed since staging is
                                           ' kept.
                                           If File.Exists(itemPath) AndAlso String.Equals(ComputeFileHash(itemPath), ComputeFileHash(stagedItem), StringComparison.OrdinalIgnoreCase) Then File.Delete(itemPath)
                                       ElseIf Directory.Exists(stagedItem) AndAlso Directory.Exists(itemPath) Then
                                           DeleteMatchingSourceTree(itemPath, stagedItem)
                                       End If
                                   Next
                               End Sub)
            End If
            RaiseEvent StatusChanged(If(isCut, "Move completed for verified clipboard items.", "Clipboard items copied to the remote computer."))
        Finally
            Try
                ' Cleanup is best effort, so a locked staging folder does not hide the real
                ' outcome.
                Directory.Delete(stagingDirectory, True)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Asks the peer to pick a local file and send it back. The peer replies with BEGIN,
    ''' REQUEST_CANCEL or an ERROR|REQUEST message.
    ''' </summary>
    Public Async Function RequestFileAsync() As Task
        Await SendMessageAsync("FILE|REQUEST|FILE")
    End Function

    Public Async Function RequestFolderAsync() As Task
        Await SendMessageAsync("FILE|REQUEST|FOLDER")
    End Function

    ''' <summary>
    ''' Both optional overrides fall back, when blank, to the source's own name and to FILE or
    ''' FOLDER.
    ''' </summary>
    Private Async Function SendSourceAsync(sourcePath As String, isFolder As Boolean, Optional kindOverride As String = Nothing, Optional displayNameOverride As String = Nothing) As Task
        If Not IsConnected Then Throw New IOException("Remote session is not connected.")
        If isFolder Then
            If Not Directory.Exists(sourcePath) Then Throw New DirectoryNotFoundException(sourcePath)
        Else
            If Not File.Exists(sourcePath) Then Throw New FileNotFoundException("File not found.", sourcePath)
        End If

        Dim readablePath = sourcePath
        Dim displayName = If(String.IsNullOrWhiteSpace(displayNameOverride), If(isFolder, New DirectoryInfo(sourcePath).Name, Path.GetFileName(sourcePath)), displayNameOverride)
        Dim transferKind = If(String.IsNullOrWhiteSpace(kindOverride), If(isFolder, "FOLDER", "FILE"), kindOverride)
        Dim archivePath As String = Nothing
        Try
            If isFolder Then
                ' The archive goes to a GUID-named file that is created with CreateNew and deleted
                ' in the outer Finally.
                archivePath = Path.Combine(Path.GetTempPath(), "ElleFen-" & Guid.NewGuid().ToString("N") & ".zip")
                Await Task.Run(Sub() CreateFolderArchive(sourcePath, archivePath))
                readablePath = archivePath
            End If

            Dim source As New FileInfo(readablePath)
            Dim length = source.Length
            Dim hash = Await Task.Run(Function() ComputeFileHash(readablePath))
            ' The same name, length and hash always give the same ID. That lets the receiver find
            ' its partial file for resume, and it also means a second identical send is refused
            ' below.
            Dim id = CreateTransferID(displayName, length, hash)
            Dim transfer As New OutgoingTransfer()

            SyncLock _sync
                If _outgoing.ContainsKey(id) Then Throw New InvalidOperationException("This transfer is already active.")
                _outgoing.Add(id, transfer)
            End SyncLock

            Try
                Dim encodedName = Convert.ToBase64String(Encoding.UTF8.GetBytes(displayName))
                Await SendMessageAsync("FILE|BEGIN|" & id & "|" & transferKind & "|" & encodedName & "|" & length.ToString() & "|" & hash)
                ' Waits for the first of three things: READY, 60 seconds passing, or cancellation.
                Dim firstSignal = Await Task.WhenAny(transfer.Ready.Task, Task.Delay(TimeSpan.FromSeconds(60)), transfer.Cancellation.Token.AsTask())
                If firstSignal IsNot transfer.Ready.Task Then
                    ' If cancellation won, this throws OperationCanceledException. Otherwise the
                    ' delay won, and the timeout is reported.
                    transfer.Cancellation.Token.ThrowIfCancellationRequested()
                    Throw New TimeoutException("The remote computer did not accept the file transfer.")
                End If
                ' Gives the receiver's reported length. It rethrows the IOException set when the
                ' receiver answered with ERROR.
                Dim resumeFrom = Await transfer.Ready.Task
                ' The receiver truncates an oversized partial, so a valid offset lies between 0
                ' and the source length.
                If resumeFrom < 0 OrElse resumeFrom > length Then Throw New IOException("The remote resume position is invalid.")

                Using stream As New FileStream(readablePath, FileMode.Open, FileAccess.Read, FileShare.Read, ChunkBytes, True)
                    stream.Position = resumeFrom
                    Dim buffer(ChunkBytes - 1) As Byte
                    Dim offset = resumeFrom
                    RaiseEvent ProgressChanged(id, displayName, offset, length)
                    While offset < length
                        transfer.Cancellation.Token.ThrowIfCancellationRequested()
                        ' Reads at most the remaining byte count. A 50000-byte source resumed at 0
                        ' is sent as 24576, 24576 and 848 bytes.
                        Dim read = Await stream.ReadAsync(buffer, 0, CInt(Math.Min(buffer.Length, length - offset)), transfer.Cancellation.Token)
                        ' A source that shrank after hashing ends the loop with an error instead
                        ' of sending a short payload.
                        If read <= 0 Then Throw New EndOfStreamException("Source file ended unexpectedly.")
                        Dim encoded = Convert.ToBase64String(buffer, 0, read)
                        ' The offset carried is the position before this block, which the receiver
                        ' compares with its own stream position.
                        Await SendMessageAsync("FILE|CHUNK|" & id & "|" & offset.ToString() & "|" & encoded)
                        offset += read
                        RaiseEvent ProgressChanged(id, displayName, offset, length)
                    End While
                End Using

                Await SendMessageAsync("FILE|END|" & id)
                ' Large files require a generous verification window because the
                ' receiving computer must hash the complete payload.
                Dim finalSignal = Await Task.WhenAny(transfer.Completed.Task, Task.Delay(TimeSpan.FromMinutes(10)), transfer.Cancellation.Token.AsTask())
                If finalSignal IsNot transfer.Completed.Task Then
                    transfer.Cancellation.Token.ThrowIfCancellationRequested()
                    Throw New TimeoutException("The remote computer did not confirm the completed transfer.")
                End If
                ' Rethrows the IOException that a VERIFY_FAILED or other ERROR reply set on
                ' Completed.
                Await transfer.Completed.Task
                RaiseEvent StatusChanged("Transfer completed: " & displayName)
            Finally
                SyncLock _sync
                    ' Always runs, so the ID is free for a later retry even after a failure or
                    ' timeout.
                    _outgoing.Remove(id)
                End SyncLock
                transfer.Cancellation.Dispose()
            End Try
        Finally
            If archivePath IsNot Nothing Then
                Try
                    File.Delete(archivePath)
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works on snapshots taken under the lock, so messages handled meanwhile cannot change the
    ''' collections being iterated. Each CANCEL send is bounded to 5 seconds.
    ''' </summary>
    Public Async Function CancelCurrentTransfersAsync() As Task
        Dim outgoing As List(Of KeyValuePair(Of String, OutgoingTransfer)) = New List(Of KeyValuePair(Of String, OutgoingTransfer))()
        Dim incoming As New List(Of String)()
        SyncLock _sync
            For Each item In _outgoing : outgoing.Add(item) : Next
            For Each id In _incoming.Keys : incoming.Add(id) : Next
        End SyncLock
        For Each item In outgoing
            ' SendSourceAsync disposes the token source in its Finally, so a snapshot entry may
            ' already be disposed.
            Try : item.Value.Cancellation.Cancel() : Catch ex As ObjectDisposedException : End Try
            ' WhenAny returns whichever task finished first, and the second Await rethrows a send
            ' failure from it. All such failures are swallowed, so one failed send does not stop
            ' the remaining cancellations.
            Try : Await Await Task.WhenAny(SendMessageAsync("FILE|CANCEL|" & item.Key), Task.Delay(TimeSpan.FromSeconds(5))) : Catch : End Try
        Next
        For Each id In incoming
            ' The incoming partial is kept on disk so the same transfer ID can resume later.
            CloseIncoming(id, True)
            Try : Await Await Task.WhenAny(SendMessageAsync("FILE|CANCEL|" & id), Task.Delay(TimeSpan.FromSeconds(5))) : Catch : End Try
        Next
    End Function
End Class
