Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Public Class FileTransferManager
    ''' <summary>
    ''' 24576 is a multiple of 3, so a full chunk encodes to exactly 32768 Base64 characters (24576
    ''' / 3 × 4). The receiver enforces that limit before decoding.
    ''' </summary>
    Private Const ChunkBytes As Integer = 24576
    Private ReadOnly _sendMessage As Func(Of String, Task)
    Private ReadOnly _isConnected As Func(Of Boolean)
    Private ReadOnly _uiContext As Threading.SynchronizationContext
    Private ReadOnly _directSession As DirectPeerSession
    ''' <summary>
    ''' Keys are transfer IDs compared ordinally, so a peer must echo an ID in exactly the case it
    ''' was sent.
    ''' </summary>
    Private ReadOnly _incoming As New Dictionary(Of String, IncomingTransfer)(StringComparer.Ordinal)
    Private ReadOnly _outgoing As New Dictionary(Of String, OutgoingTransfer)(StringComparer.Ordinal)
    ''' <summary>
    ''' Guards both dictionaries. Every lookup, add and removal takes this lock, and work on a found
    ''' entry happens outside it.
    ''' </summary>
    Private ReadOnly _sync As New Object()
    ' Serializes payload-bearing DirectConnect messages so independently
    ' scheduled message tasks cannot reorder chunks or control messages.
    Private ReadOnly _directMessageQueue As New Threading.SemaphoreSlim(1, 1)
    ' Messages in arrival order for the UI callbacks. A posted callback takes the oldest message
    ' rather than its own, because Mono's message queue can run posted callbacks out of order.
    Private ReadOnly _postedDirectMessages As New System.Collections.Concurrent.ConcurrentQueue(Of String)()

    Public Event ProgressChanged(transferID As String, fileName As String, transferred As Long, total As Long)
    Public Event StatusChanged(status As String)
    ''' <summary>
    ''' Called with kind, decoded name and transfer ID. A blank result declines the transfer, and
    ''' the peer is sent a cancel.
    ''' </summary>
    Public Property SelectIncomingDestination As Func(Of String, String, String, String)
    ''' <summary>
    ''' Called with "FILE" or "FOLDER". A blank result tells the peer the selection was cancelled,
    ''' and an exception is reported back as a selection failure.
    ''' </summary>
    Public Property SelectOutgoingSource As Func(Of String, String)

    Public Sub New(session As DirectPeerSession)
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        _sendMessage = Function(message) session.SendMessageAsync(message)
        _isConnected = Function() session.IsConnected
        ' Captured at construction, so only a manager created on the UI thread marshals messages
        ' there. Otherwise messages run on the thread that raises MessageReceived.
        _uiContext = Threading.SynchronizationContext.Current
        _directSession = session
        AddHandler session.MessageReceived, AddressOf DirectSession_MessageReceived
    End Sub

    Private ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected IsNot Nothing AndAlso _isConnected()
        End Get
    End Property

    Private Function SendMessageAsync(message As String) As Task
        If _sendMessage Is Nothing Then Throw New IOException("No active file-transfer transport is configured.")
        Return _sendMessage(message)
    End Function

    Private Sub DirectSession_MessageReceived(message As String)
        ' Messages without the prefix are left to other handlers on the same session.
        If String.IsNullOrEmpty(message) OrElse Not message.StartsWith("FILE|", StringComparison.Ordinal) Then Return
        If _uiContext IsNot Nothing Then
            ' Route through the UI message pump so File.WriteAllBytes, the
            ' incoming dictionary, FileStream handles, and chunk ordering state
            ' keep the single-thread ownership needed by this manager. The
            ' async handler still yields only at file I/O/socket await points,
            ' so multi-gigabyte files and heavy chat traffic do not lock the UI.
            _postedDirectMessages.Enqueue(message)
            _uiContext.Post(Sub(state)
                                Dim oldest As String = Nothing
                                If _postedDirectMessages.TryDequeue(oldest) Then ProcessDirectMessageAsync(oldest)
                            End Sub, Nothing)
        Else
            ' Without a captured context, the queue semaphore is the only thing serializing
            ' messages.
            ProcessDirectMessageAsync(message)
        End If
    End Sub

    Private Async Sub ProcessDirectMessageAsync(message As String)
        Await _directMessageQueue.WaitAsync()
        Try
            Await HandleMessageAsync(message)
        Catch ex As Exception
            ' An Async Sub has no caller to observe a failure, so every exception ends here as a
            ' status message.
            RaiseEvent StatusChanged("Direct file-transfer message failed: " & ex.GetBaseException().Message)
        Finally
            ' Released in Finally so that a failing message cannot stall every later one.
            _directMessageQueue.Release()
        End Try
    End Sub

    Private Shared Sub CopyDirectoryTree(source As String, destination As String)
        Dim sourceDirectory As New DirectoryInfo(source)
        ' Do not stage app-created junctions/symlinks; file transfer should not
        ' follow links across trust boundaries or infinitely self-referential
        ' directory structures.
        If (sourceDirectory.Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then Throw New IOException("Symbolic links and junctions are not included in clipboard folder transfers.")
        Directory.CreateDirectory(destination)
        For Each sourceFile In Directory.GetFiles(source)
            Dim info As New FileInfo(sourceFile)
            ' Skip symbolic links/junctions explicitly so a clipboard copy does
            ' not duplicate link targets into the staging archive.
            If (info.Attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then
                ' Overwrite is off. The destination is a fresh staging folder, so a collision
                ' means a naming conflict and throws.
                File.Copy(sourceFile, Path.Combine(destination, info.Name), False)
            End If
        Next
        For Each childDirectory In Directory.GetDirectories(source)
            Dim childInfo As New DirectoryInfo(childDirectory)
            ' Linked subfolders are skipped like linked files.
            If (childInfo.Attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then
                CopyDirectoryTree(childDirectory, Path.Combine(destination, childInfo.Name))
            End If
        Next
    End Sub

    Private Shared Sub DeleteMatchingSourceTree(source As String, staged As String)
        ' The destination deliberately overwrites, preserves, and merges with
        ' existing content. After a verified move, only source files whose
        ' destination copy has identical content may be removed.
        For Each stagedFile In Directory.GetFiles(staged)
            Dim sourceFile = Path.Combine(source, Path.GetFileName(stagedFile))
            ' Each side is hashed separately, so a source edited since staging no longer matches
            ' and is kept.
            If File.Exists(sourceFile) AndAlso
                    String.Equals(ComputeFileHash(sourceFile), ComputeFileHash(stagedFile), StringComparison.OrdinalIgnoreCase) Then File.Delete(sourceFile)
        Next
        For Each stagedDirectory In Directory.GetDirectories(staged)
            Dim sourceDirectory = Path.Combine(source, New DirectoryInfo(stagedDirectory).Name)
            If Directory.Exists(sourceDirectory) Then DeleteMatchingSourceTree(sourceDirectory, stagedDirectory)
        Next
        Try
            ' Non-recursive delete: the folder goes only once it is empty, so anything not proven
            ' identical keeps it. Failures are ignored because the transfer has already been
            ' verified.
            If Directory.Exists(source) AndAlso Not Directory.EnumerateFileSystemEntries(source).Any() Then Directory.Delete(source, False)
        Catch
        End Try
    End Sub

    Public Sub StopAllTransfers()
        ' Removes this manager's direct callback, closes incoming transfers and
        ' cancels outgoing ones before the transport closes.
        If _directSession IsNot Nothing Then RemoveHandler _directSession.MessageReceived, AddressOf DirectSession_MessageReceived
        ' Snapshot under the lock, then act outside it. CloseIncoming removes entries, which would
        ' break enumeration of the live dictionary.
        Dim incomingIds As New List(Of String)()
        Dim activeOutgoing As New List(Of OutgoingTransfer)()
        SyncLock _sync
            For Each id In _incoming.Keys : incomingIds.Add(id) : Next
            For Each outgoing In _outgoing.Values : activeOutgoing.Add(outgoing) : Next
        End SyncLock
        For Each id In incomingIds
            CloseIncoming(id, True)
        Next
        For Each outgoing In activeOutgoing
            Try
                ' SendSourceAsync disposes the token source in its Finally, so a snapshot entry
                ' may already be disposed and Cancel can throw.
                outgoing.Cancellation.Cancel()
            Catch
            End Try
        Next
    End Sub

    Private Sub CloseIncoming(id As String, keepPartial As Boolean)
        Dim transfer As IncomingTransfer = Nothing
        SyncLock _sync
            ' Once removed, later chunks and END for this ID are ignored until a new BEGIN. The
            ' partial file is never deleted here, so that BEGIN resumes from it.
            If _incoming.TryGetValue(id, transfer) Then _incoming.Remove(id)
        End SyncLock
        If transfer IsNot Nothing AndAlso transfer.Stream IsNot Nothing Then
            Try
                ' Dispose runs even when the flush fails, so the partial file is not left open.
                Try
                    transfer.Stream.Flush()
                Finally
                    transfer.Stream.Dispose()
                End Try
            Catch
            End Try
            transfer.Stream = Nothing
        End If
    End Sub


    Private Shared Sub CreateFolderArchive(folder As String, archivePath As String)
        Dim rootDirectory As New DirectoryInfo(folder)
        ' Keep "remote folder -> local folder" semantics for clipboard/drop
        ' transfers while avoiding accidental link traversal and recursive
        ' traversal on symbolic links or junctions.
        If (rootDirectory.Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then Throw New IOException("Symbolic links and junctions cannot be used as a folder-transfer root.")
        ' The trailing separator makes the prefix test match whole path segments: root "C:\data\"
        ' does not prefix "C:\database\x".
        Dim rootPath = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' CreateNew fails rather than overwriting if the temporary name already exists.
        Using output As New FileStream(archivePath, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None)
            Using archive As New ZipArchive(output, ZipArchiveMode.Create, False)
                AddFolderEntries(archive, rootPath, rootDirectory.FullName)
            End Using
        End Using
    End Sub

    Private Shared Sub AddFolderEntries(archive As ZipArchive, root As String, currentDirectory As String)
        Dim directories = Directory.GetDirectories(currentDirectory)
        ' Sorted order and the fixed timestamps keep the archive independent of enumeration order
        ' and build time. Re-archiving unchanged content can then give the same hash and transfer
        ' ID, which the receiver's partial file is keyed on.
        Array.Sort(directories, StringComparer.OrdinalIgnoreCase)
        For Each childDirectory In directories
            Dim info As New DirectoryInfo(childDirectory)
            ' Preserve structure while skipping reparse nodes so containment
            ' checks cannot be bypassed through link indirection.
            If (info.Attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then
                Dim fullPath = Path.GetFullPath(childDirectory)
                If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                    ' Zip entries use "/", and a trailing "/" marks a directory. The extractor
                    ' relies on that suffix, and empty folders survive only through these entries.
                    Dim entryPath = fullPath.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c) & "/"
                    ' 1980-01-01 is the earliest date a ZIP DOS timestamp can hold.
                    archive.CreateEntry(entryPath).LastWriteTime = New DateTimeOffset(1980, 1, 1, 0, 0, 0, TimeSpan.Zero)
                    AddFolderEntries(archive, root, fullPath)
                End If
            End If
        Next
        Dim files = Directory.GetFiles(currentDirectory)
        Array.Sort(files, StringComparer.OrdinalIgnoreCase)
        For Each sourceFile In files
            Dim info As New FileInfo(sourceFile)
            ' Preserve structure while skipping reparse nodes so containment
            ' checks cannot be bypassed through link indirection.
            If (info.Attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then
                Dim fullPath = Path.GetFullPath(sourceFile)
                If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                    Dim entryName = fullPath.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c)
                    Dim entry = archive.CreateEntry(entryName, CompressionLevel.Optimal)
                    entry.LastWriteTime = New DateTimeOffset(1980, 1, 1, 0, 0, 0, TimeSpan.Zero)
                    ' FileShare.Read still allows other readers, but the open fails on a file
                    ' someone holds open for writing.
                    Using sourceStream = New FileStream(fullPath, FileMode.Open, FileAccess.Read, FileShare.Read), entryStream = entry.Open()
                        sourceStream.CopyTo(entryStream)
                    End Using
                End If
            End If
        Next
    End Sub

    Private Shared Sub ExtractArchiveSafely(archivePath As String, destination As String)
        ' Same trailing-separator rule as the archive root, so escapes and sibling folders fail
        ' the prefix test below.
        Dim destinationRoot = Path.GetFullPath(destination).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(destinationRoot)
        Using archive = ZipFile.OpenRead(archivePath)
            ' Checked before anything is written.
            If archive.Entries.Count > 100000 Then Throw New IOException("Folder archive contains too many entries.")
            Dim expandedLength As Long = 0
            For Each entry In archive.Entries
                ' Length is the uncompressed size the archive declares. The running sum caps total
                ' output at 4 GiB (4294967296 bytes) whatever the compression ratio, but entries
                ' before the failing one are already written.
                expandedLength += entry.Length
                If expandedLength > 4294967296L Then Throw New IOException("Folder archive expands beyond the allowed limit.")
                Dim relativePath = entry.FullName.Replace("/"c, Path.DirectorySeparatorChar)
                ' Rejects absolute names and any colon, which covers drive-relative names like
                ' "C:x" and stream names like "a.txt:s".
                If Path.IsPathRooted(relativePath) OrElse relativePath.Contains(":") Then Throw New IOException("Unsafe archive entry.")
                Dim target = Path.GetFullPath(Path.Combine(destinationRoot, relativePath))
                ' GetFullPath has already collapsed "..", so an entry like "..\x" resolves outside
                ' the root and fails here.
                If Not target.StartsWith(destinationRoot, StringComparison.OrdinalIgnoreCase) Then Throw New IOException("Archive path traversal blocked.")
                If entry.FullName.EndsWith("/", StringComparison.Ordinal) Then
                    Directory.CreateDirectory(target)
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    ' FileMode.Create overwrites, so extraction merges into the destination and
                    ' replaces same-named files.
                    Using input = entry.Open(), output As New FileStream(target, FileMode.Create, FileAccess.Write, FileShare.None)
                        input.CopyTo(output)
                    End Using
                End If
            Next
        End Using
    End Sub

    Private Shared Function ComputeFileHash(path As String) As String
        Using hasher = SHA256.Create(), input As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Lowercase hex without dashes, always 64 characters. This is the form the receiver
            ' validates and compares case-insensitively.
            Return BitConverter.ToString(hasher.ComputeHash(input)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Shared Function CreateTransferID(name As String, length As Long, hash As String) As String
        Using hasher = SHA256.Create()
            ' Keeps the first 16 hash bytes, giving the 32 hex characters the receiver requires.
            ' The same name, length and content always give the same ID.
            Return BitConverter.ToString(hasher.ComputeHash(Encoding.UTF8.GetBytes(name & "|" & length.ToString() & "|" & hash)), 0, 16).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Receiver-side state for one transfer, built from a validated BEGIN message.
    ''' </summary>
    Private Class IncomingTransfer
        Public TransferID As String
        Public DisplayName As String
        Public TransferKind As String
        Public DestinationPath As String
        Public PartialPath As String
        Public ExpectedLength As Long
        Public ExpectedHash As String
        ''' <summary>
        ''' Nothing once the transfer is closed or finished.
        ''' </summary>
        Public Stream As FileStream
    End Class

    Private Class OutgoingTransfer
        ' Receiver readiness and terminal verification are signalled separately
        ' so large, disk-bound replicas cannot be interpreted as a 60-second
        ' acknowledgement timeout after every chunk has been queued.
        Public Ready As New TaskCompletionSource(Of Long)(TaskCreationOptions.RunContinuationsAsynchronously)
        ''' <summary>
        ''' Set by COMPLETE. Faulted by ERROR with the remote reason.
        ''' </summary>
        Public Completed As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ''' <summary>
        ''' Cancelled by local cancellation, a remote CANCEL or ERROR. Disposed when the send
        ''' finishes.
        ''' </summary>
        Public Cancellation As New Threading.CancellationTokenSource()
    End Class

End Class
