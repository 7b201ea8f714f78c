' Implements the receiving side of the "FILE|" text protocol and answers the peer's requests for a
' local file or folder. HandleMessageAsync splits each message on "|" and dispatches it. BEGIN
' opens or resumes a partial file, CHUNK appends bytes in strict offset order, and END verifies
' the length and SHA-256 before moving or extracting the result. READY, COMPLETE, CANCEL and ERROR
' settle the matching OutgoingTransfer that SendSourceAsync is waiting on. Both directions share
' the _incoming and _outgoing dictionaries, keyed by transfer ID and guarded by _sync.
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class FileTransferManager
    ''' <summary>
    ''' Returns False only when the text is not a "FILE|" message, so the caller can route it
    ''' elsewhere. Any FILE message returns True, even when it is malformed and ignored.
    ''' </summary>
    Public Async Function HandleMessageAsync(message As String) As Task(Of Boolean)
        If String.IsNullOrEmpty(message) OrElse Not message.StartsWith("FILE|", StringComparison.Ordinal) Then
            Return False
        End If
        ' Base64 never contains "|", so encoded names and chunk payloads stay in a single field.
        Dim parts = message.Split("|"c)
        ' Too short to carry an ID or request kind, so it is ignored; only REQUEST_CANCEL has none.
        If parts.Length < 3 AndAlso parts(1) <> "REQUEST_CANCEL" Then Return True
        Select Case parts(1)
            Case "BEGIN"
                If parts.Length = 7 Then Await AcceptIncomingAsync(parts)
            Case "READY"
                If parts.Length <> 4 Then Return True
                Dim ready As OutgoingTransfer = Nothing
                Dim resumeFrom As Long
                SyncLock _sync
                    _outgoing.TryGetValue(parts(2), ready)
                End SyncLock
                If ready IsNot Nothing AndAlso Long.TryParse(parts(3), resumeFrom) Then
                    ' TrySetResult accepts only the first READY, so a repeated READY for the same
                    ' ID cannot change the resume offset.
                    ready.Ready.TrySetResult(resumeFrom)
                End If
            Case "CHUNK"
                If parts.Length = 5 Then Await ReceiveChunkAsync(parts)
            Case "END"
                Await CompleteIncomingAsync(parts(2))
            Case "COMPLETE"
                Dim completed As OutgoingTransfer = Nothing
                SyncLock _sync
                    _outgoing.TryGetValue(parts(2), completed)
                End SyncLock
                ' Unblocks the final wait in SendSourceAsync, which then removes the entry and
                ' reports success.
                If completed IsNot Nothing Then completed.Completed.TrySetResult(True)
            Case "CANCEL"
                ' One ID may belong to either direction, so both are handled. The incoming partial
                ' is kept on disk so a later BEGIN with the same ID can resume it.
                CloseIncoming(parts(2), True)
                Dim outgoing As OutgoingTransfer = Nothing
                SyncLock _sync
                    _outgoing.TryGetValue(parts(2), outgoing)
                End SyncLock
                ' Makes SendSourceAsync stop at its next token check or pending read and throw
                ' OperationCanceledException.
                If outgoing IsNot Nothing Then outgoing.Cancellation.Cancel()
            Case "REQUEST"
                ' The requester selects a path on this remote host. The host must
                ' refuse the request instead of opening any default browsing root.
                If parts.Length = 3 AndAlso SelectOutgoingSource IsNot Nothing Then
                    ' Only FILE and FOLDER are served. Any other kind is answered with
                    ' INVALID_REQUEST, so the requester is not left waiting.
                    Select Case parts(2)
                        Case "FILE", "FOLDER"
                            Dim sourcePath As String = Nothing
                            Dim selectionFailure As Exception = Nothing
                            ' A selector exception is turned into a generic
                            ' SOURCE_SELECTION_FAILED reply, and only the local status shows the
                            ' base message.
                            Try
                                sourcePath = SelectOutgoingSource(parts(2))
                            Catch ex As Exception
                                selectionFailure = ex
                            End Try
                            If selectionFailure IsNot Nothing Then
                                RaiseEvent StatusChanged("File selection failed: " & selectionFailure.GetBaseException().Message)
                                Await SendMessageAsync("FILE|ERROR|REQUEST|SOURCE_SELECTION_FAILED")
                                Return True
                            ElseIf String.IsNullOrWhiteSpace(sourcePath) Then
                                ' An empty or blank path means the local user declined. The
                                ' requester receives REQUEST_CANCEL, which it shows as a status.
                                Await SendMessageAsync("FILE|REQUEST_CANCEL")
                            Else
                                ' Not awaited. HandleMessageAsync runs while holding the
                                ' single-slot _directMessageQueue, and SendSourceAsync waits for
                                ' READY and COMPLETE, which arrive as later messages through that
                                ' same queue. Awaiting here would stall until the 60-second
                                ' timeout.
                                SendRequestedSourceAsync(sourcePath, parts(2))
                            End If
                        Case Else
                            Await SendMessageAsync("FILE|ERROR|REQUEST|INVALID_REQUEST")
                            Return True
                    End Select
                End If
            Case "REQUEST_CANCEL"
                RaiseEvent StatusChanged("The remote user cancelled the file selection.")
            Case "ERROR"
                If parts.Length >= 3 Then
                    Dim transfer As OutgoingTransfer = Nothing
                    SyncLock _sync
                        _outgoing.TryGetValue(parts(2), transfer)
                    End SyncLock
                    If transfer IsNot Nothing Then
                        ' For example, "FILE|ERROR|id|CHUNK_FAILED" gives the reason
                        ' "CHUNK_FAILED". A bare three-field ERROR gives "Remote transfer error".
                        Dim reason = If(parts.Length > 3, String.Join(" ", parts, 3, parts.Length - 3), "Remote transfer error")
                        ' Failing both completion sources ensures that whichever wait
                        ' SendSourceAsync is in rethrows this IOException. Cancel also stops a
                        ' chunk loop in progress.
                        transfer.Ready.TrySetException(New IOException(reason))
                        transfer.Completed.TrySetException(New IOException(reason))
                        transfer.Cancellation.Cancel()
                    End If
                End If
                ' Runs even when no outgoing entry matches, for example for "ERROR|REQUEST|..."
                ' replies, whose ID field is the word REQUEST.
                RaiseEvent StatusChanged("File transfer error: " & String.Join(" ", parts, 2, parts.Length - 2))
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Turns any failure of a requested send into a status plus a fixed ERROR|REQUEST reply. A
    ''' failure while sending that reply is ignored.
    ''' </summary>
    Private Async Function SendRequestedSourceAsync(sourcePath As String, kind As String) As Task
        Dim failure As Exception = Nothing
        Try
            If kind = "FOLDER" Then
                Await SendFolderAsync(sourcePath)
            Else
                Await SendFileAsync(sourcePath)
            End If
        Catch ex As Exception
            failure = ex
        End Try
        If failure IsNot Nothing Then
            RaiseEvent StatusChanged("Requested " & kind.ToLowerInvariant() & " transfer failed: " & failure.GetBaseException().Message)
            Try
                ' The requesting peer is still waiting for a response to
                ' FILE|REQUEST. Always answer with a bounded, non-sensitive
                ' failure so it cannot remain in waiting mode after an I/O error.
                Await SendMessageAsync("FILE|ERROR|REQUEST|REQUESTED_SOURCE_FAILED")
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' Handles BEGIN. It validates every field, asks the local destination selector, opens or
    ''' resumes the partial file, then answers READY with the byte count already held. Every
    ''' rejection is answered so the sender does not stay waiting.
    ''' </summary>
    Private Async Function AcceptIncomingAsync(parts() As String) As Task
        Dim id = parts(2)
        Dim kind = parts(3)
        Dim name As String = Nothing
        Dim invalidMetadata As Boolean = False
        Dim expected As Long

        ' Validate the complete metadata before opening a stream or selecting a
        ' destination. A peer must not be able to cause a local file dialog or
        ' place an invalid transfer in the incoming wait state.
        Try
            ' 32 hex characters is exactly the 16 bytes that CreateTransferID keeps from its
            ' SHA-256 digest.
            If Not (id.Length = 32 AndAlso id.All(Function(ch) Uri.IsHexDigit(ch))) Then
                Throw New FormatException("Invalid transfer ID.")
            End If
            ' Invalid Base64 throws FormatException, which is caught and marks the metadata
            ' invalid.
            name = Encoding.UTF8.GetString(Convert.FromBase64String(parts(4)))
        Catch
            invalidMetadata = True
        End Try

        If invalidMetadata Then
            ' The ID is echoed back even when it failed validation; the sender only reacts if the
            ' ID matches one of its own transfers.
            Await SendMessageAsync("FILE|ERROR|" & id & "|INVALID_METADATA")
            Return
        End If

        ' The kind must be one of three values. The length must be between 0 and 2147483648 bytes
        ' (2 GiB). The hash must be 64 hex characters, the size of a SHA-256 digest in hex.
        If Not ((kind = "FILE" OrElse kind = "FOLDER" OrElse kind = "CLIPBOARD") AndAlso Long.TryParse(parts(5), expected) AndAlso
                expected >= 0 AndAlso expected <= 2147483648L AndAlso parts(6).Length = 64 AndAlso parts(6).All(Function(ch) Uri.IsHexDigit(ch))) Then
            Await SendMessageAsync("FILE|ERROR|" & id & "|INVALID_METADATA")
            Return
        End If

        Dim destinationPath As String = Nothing
        If SelectIncomingDestination IsNot Nothing Then
            ' The arguments are kind, decoded display name and transfer ID. A null delegate counts
            ' the same as a declined destination.
            destinationPath = SelectIncomingDestination.Invoke(kind, name, id)
        End If
        If String.IsNullOrWhiteSpace(destinationPath) Then
            ' The peer waits for a readiness or cancellation reply after this
            ' metadata message. A declined destination must therefore be
            ' answered, not merely ignored, or that peer can remain locked in
            ' "incoming local folder" selection.
            Await SendMessageAsync("FILE|CANCEL|" & id)
            Return
        End If

        ' Partial files are named only by transfer ID. Resending the same name, length and hash
        ' gives the same ID, so it reopens the same partial.
        Dim partialFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ElleFen", "Transfers")
        Directory.CreateDirectory(partialFolder)
        Dim partialPath As String
        ' A FILE is moved straight to DestinationPath, so its parent directory must exist. Archive
        ' kinds create their folder during extraction.
        If kind = "FILE" Then
            partialPath = Path.Combine(partialFolder, id & ".file.ntkpart")
            Dim destinationDirectory = Path.GetDirectoryName(destinationPath)
            ' Creates the parent directory of DestinationPath only when it is missing.
            If Not Directory.Exists(destinationDirectory) Then Directory.CreateDirectory(destinationDirectory)
        Else
            partialPath = Path.Combine(partialFolder, id & ".zip.ntkpart")
        End If

        Dim incoming As New IncomingTransfer()
        incoming.TransferID = id
        incoming.DisplayName = name
        incoming.TransferKind = kind
        incoming.DestinationPath = destinationPath
        incoming.PartialPath = partialPath
        incoming.ExpectedLength = expected
        incoming.ExpectedHash = parts(6)
        Dim failure As Exception = Nothing
        Try
            ' Closes any earlier entry for the same ID first, so its stream no longer holds the
            ' partial file open.
            CloseIncoming(id, False)
            ' OpenOrCreate keeps bytes from an earlier interrupted attempt. FileShare.None stops
            ' other handles while the transfer is open.
            incoming.Stream = New FileStream(partialPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, ChunkBytes, True)
            ' For example, a 60000-byte leftover against an expected 50000 is truncated to 0. A
            ' 49152-byte leftover is kept, and READY reports 49152.
            If incoming.Stream.Length > expected Then incoming.Stream.SetLength(0)
            incoming.Stream.Position = incoming.Stream.Length
            SyncLock _sync
                _incoming(id) = incoming
            End SyncLock
            Await SendMessageAsync("FILE|READY|" & id & "|" & incoming.Stream.Length.ToString())
            RaiseEvent StatusChanged("Receiving: " & name)
        Catch ex As Exception
            If incoming.Stream IsNot Nothing Then incoming.Stream.Dispose()
            failure = ex
            RaiseEvent StatusChanged("Unable to receive " & name & ": " & ex.Message)
        End Try
        ' The reply is sent outside the Catch because Await is not allowed inside a Catch block.
        If failure IsNot Nothing Then Await SendMessageAsync("FILE|ERROR|" & id & "|DESTINATION_FAILED")
    End Function

    ''' <summary>
    ''' Handles CHUNK. It appends one decoded block at the current end of the partial file and
    ''' raises progress. Any violation closes the transfer, keeps the partial file, and tells the
    ''' sender CHUNK_FAILED.
    ''' </summary>
    Private Async Function ReceiveChunkAsync(parts() As String) As Task
        Dim id = parts(2)
        Dim offset As Long
        If Not Long.TryParse(parts(3), offset) Then Return
        Dim incoming As IncomingTransfer = Nothing
        SyncLock _sync
            _incoming.TryGetValue(id, incoming)
        End SyncLock
        ' Chunks for unknown or already closed IDs are dropped without a reply.
        If incoming Is Nothing OrElse incoming.Stream Is Nothing Then Return
        Dim failure As Exception = Nothing
        Try
            ' The offset must equal the bytes already written. After READY reports 49152, the
            ' first accepted chunk must carry offset 49152, and the next must carry 49152 plus its
            ' length.
            If offset <> incoming.Stream.Position Then Throw New IOException("Out-of-order transfer chunk.")
            ' 32768 characters is the Base64 length of one full chunk: 24576 bytes / 3 * 4 =
            ' 32768.
            If parts(4).Length > 32768 Then Throw New IOException("Transfer chunk exceeds the encoded size limit.")
            Dim data = Convert.FromBase64String(parts(4))
            ' DirectConnect is TCP; reject any peer that sends more than the
            ' fixed chunk budget or writes beyond the metadata-declared length.
            If data.Length > ChunkBytes OrElse incoming.Stream.Length + data.Length > incoming.ExpectedLength Then Throw New IOException("Transfer chunk exceeds the allowed size.")
            incoming.Stream.Write(data, 0, data.Length)
            RaiseEvent ProgressChanged(id, incoming.DisplayName, incoming.Stream.Position, incoming.ExpectedLength)
        Catch ex As Exception
            ' Close the incomplete partial while preserving it on disk. A
            ' reconnect can continue from the last successfully written byte,
            ' and late chunks cannot contaminate the replacement session.
            CloseIncoming(id, True)
            failure = ex
            RaiseEvent StatusChanged("Transfer interrupted: " & ex.Message)
        End Try
        If failure IsNot Nothing Then Await SendMessageAsync("FILE|ERROR|" & id & "|CHUNK_FAILED")
    End Function

    ''' <summary>
    ''' Handles END. It closes the partial file, checks the byte count and SHA-256 against the BEGIN
    ''' metadata, then places the result and puts it on the clipboard. Only after that does it send
    ''' COMPLETE.
    ''' </summary>
    Private Async Function CompleteIncomingAsync(id As String) As Task
        Dim incoming As IncomingTransfer = Nothing
        SyncLock _sync
            _incoming.TryGetValue(id, incoming)
        End SyncLock
        If incoming Is Nothing Then Return
        Dim failure As Exception = Nothing
        Try
            ' The stream was opened with FileShare.None. It must be disposed before FileInfo and
            ' ComputeFileHash can read the file.
            Await incoming.Stream.FlushAsync()
            incoming.Stream.Dispose()
            incoming.Stream = Nothing
            Dim written = New FileInfo(incoming.PartialPath).Length
            ' A short or long file keeps its partial on disk, so the catch path can leave it for a
            ' resumed attempt.
            If written <> incoming.ExpectedLength Then Throw New IOException("The received byte count does not match the transfer metadata.")
            Dim actualHash = Await Task.Run(Function() ComputeFileHash(incoming.PartialPath))
            If Not String.Equals(actualHash, incoming.ExpectedHash, StringComparison.OrdinalIgnoreCase) Then
                ' A hash mismatch deletes the partial, so the next BEGIN starts again from offset
                ' 0 and does not resume corrupt bytes.
                Try : File.Delete(incoming.PartialPath) : Catch : End Try
                Throw New IOException("File verification failed. A clean retry is required.")
            End If

            If incoming.TransferKind = "FILE" Then
                ' The existing destination file is deleted first, so the received file replaces
                ' it.
                If File.Exists(incoming.DestinationPath) Then File.Delete(incoming.DestinationPath)
                File.Move(incoming.PartialPath, incoming.DestinationPath)
            Else
                ' FOLDER and CLIPBOARD payloads are ZIP archives. Extraction merges them into
                ' DestinationPath and checks entry count, expanded size and path containment.
                Await Task.Run(Sub() ExtractArchiveSafely(incoming.PartialPath, incoming.DestinationPath))
                File.Delete(incoming.PartialPath)
            End If
            Try
                ' Publish the fully verified destination in the normal Windows
                ' clipboard file-drop representation for immediate local paste.
                Dim droppedItems As New StringCollection()
                If incoming.TransferKind = "CLIPBOARD" Then
                    ' Lists every top-level entry of the destination folder, including items that
                    ' were already there before the extraction merged into it.
                    For Each entry In Directory.GetFileSystemEntries(incoming.DestinationPath)
                        droppedItems.Add(entry)
                    Next
                Else
                    droppedItems.Add(incoming.DestinationPath)
                End If
                If droppedItems.Count > 0 Then ClipboardFileDropMonitor.SetFileDropListSilently(droppedItems)
            Catch clipboardFailure As Exception
                ' The verified data is already in its destination. A clipboard
                ' transfer fails here so the origin does not remove the source of
                ' a Cut; other transfers only report the clipboard problem.
                If incoming.TransferKind = "CLIPBOARD" Then
                    Throw New IOException("The received items could not be registered on the Windows clipboard; the source will not be moved.", clipboardFailure)
                End If
                RaiseEvent StatusChanged("Transfer saved; clipboard update was unavailable: " & clipboardFailure.Message)
            End Try
            SyncLock _sync
                ' The entry is removed before COMPLETE is sent, so a late CHUNK or CANCEL for this
                ' ID finds nothing to act on.
                _incoming.Remove(id)
            End SyncLock
            Await SendMessageAsync("FILE|COMPLETE|" & id)
            RaiseEvent StatusChanged("Transfer saved: " & incoming.DestinationPath)
        Catch ex As Exception
            ' By this point the stream may already be disposed. In that case this only drops the
            ' dictionary entry, and the partial is kept unless the hash check deleted it.
            CloseIncoming(id, True)
            failure = ex
            RaiseEvent StatusChanged("Transfer verification failed: " & ex.Message)
        End Try
        ' The sender's ERROR handling fails its Completed wait with "VERIFY_FAILED".
        If failure IsNot Nothing Then Await SendMessageAsync("FILE|ERROR|" & id & "|VERIFY_FAILED")
    End Function

End Class
