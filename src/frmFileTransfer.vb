''' <summary>
''' A window that sends local files or folders to a connected computer, asks the remote side to send
''' one, and cancels the active transfer, with all the work done by the FileTransferManager passed
''' in. A file to send can come from a dialog, from files copied to the clipboard, or from a path
''' set in an environment variable. The manager's ProgressChanged and StatusChanged events update
''' the progress bar and labels, moved onto the UI thread first, and are unsubscribed when the form
''' closes. The Cancel button's enabled state is shared: RunTransferAsync, the request handlers and
''' certain status prefixes each switch it on or off. Status changes are appended to an optional log
''' file.
''' </summary>
Public Class frmFileTransfer
    Inherits Form

    Private ReadOnly _manager As FileTransferManager
    Private ReadOnly _progress As New ProgressBar()
    Private ReadOnly _status As New Label()
    Private ReadOnly _detail As New Label()
    Private _cancel As Button = Nothing
    ''' <summary>
    ''' Shared across all instances, so appends from several open transfer windows in one process
    ''' are serialized and lines do not interleave.
    ''' </summary>
    Private Shared ReadOnly E2ELogLock As New Object()

    ''' <summary>
    ''' The null check matters because the constructor subscribes to the manager's events further
    ''' down.
    ''' </summary>
    Public Sub New(manager As FileTransferManager)
        If manager Is Nothing Then
            Throw New ArgumentNullException(NameOf(manager))
        End If

        _manager = manager

        Me.Text = "WELLEDEX Remote - File Transfer"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(760, 430)
        MinimumSize = New Size(650, 380)
        Font = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        BackColor = Color.White
        AppBranding.ApplyFormIcon(Me)

        Dim lblTitle As New Label() With {
            .Text = "File Transfer",
            .Font = New Font("Segoe UI", 20.0F, FontStyle.Bold),
            .ForeColor = ThemeManager.PrimaryColor,
            .AutoSize = True,
            .Location = New Point(28, 24)
        }

        Controls.Add(lblTitle)

        Dim pnlTransferCard As New Panel() With {
            .Name = "pnlTransferCard",
            .Location = New Point(18, 82),
            .Size = New Size(710, 292),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.None
        }

        Controls.Add(pnlTransferCard)
        RoundedPanelStyler.Apply(pnlTransferCard, 20, Color.FromArgb(217, 224, 234), 2)

        Dim btnSendFile = CreateActionButton("Send File", 30, 100)
        Dim btnSendFolder = CreateActionButton("Send Folder", 265, 100)
        Dim btnRequestFile = CreateActionButton("Download File", 30, 170)
        Dim btnRequestFolder = CreateActionButton("Download Folder", 265, 170)
        Dim btnPasteFiles = CreateActionButton("Paste Files", 500, 100)
        ' Starts disabled and is enabled only while a send runs, a remote request is pending, or a
        ' receive is reported.
        _cancel = CreateActionButton("Cancel Transfer", 500, 170)
        _cancel.Enabled = False

        AddHandler btnSendFile.Click, AddressOf SendFileClick
        AddHandler btnSendFolder.Click, AddressOf SendFolderClick
        AddHandler btnRequestFile.Click, AddressOf RequestFileClick
        AddHandler btnRequestFolder.Click, AddressOf RequestFolderClick
        AddHandler btnPasteFiles.Click, AddressOf PasteFilesClick
        AddHandler _cancel.Click, AddressOf CancelClick

        Controls.AddRange(New Control() {btnSendFile, btnSendFolder, btnRequestFile, btnRequestFolder, btnPasteFiles, _cancel})

        _status.Text = "Choose an action to send, download, or paste files between connected computers."
        _status.AutoSize = False
        _status.Location = New Point(32, 260)
        _status.Size = New Size(680, 32)
        _status.ForeColor = Color.FromArgb(65, 75, 90)
        Controls.Add(_status)

        _detail.Text = ""
        _detail.AutoSize = False
        _detail.Location = New Point(32, 298)
        _detail.Size = New Size(680, 24)
        Controls.Add(_detail)

        _progress.Location = New Point(32, 330)
        _progress.Size = New Size(680, 22)
        _progress.Minimum = 0
        ' A range of 0 to 1000 gives tenth-of-a-percent steps, and OnProgressChanged scales
        ' progress to this range.
        _progress.Maximum = 1000
        Controls.Add(_progress)
        ' The panel was added before the buttons and labels, so it sits above them in z-order, and
        ' without this call it would hide them.
        pnlTransferCard.SendToBack()

        ' These handlers are removed in OnTransferWindowClosed, so the manager stops calling into
        ' the form once it is closed.
        AddHandler _manager.ProgressChanged, AddressOf OnProgressChanged
        AddHandler _manager.StatusChanged, AddressOf OnStatusChanged
        AddHandler FormClosed, AddressOf OnTransferWindowClosed

        ThemeManager.ApplyTheme(Me)

    End Sub

    Private Function CreateActionButton(caption As String, x As Integer, y As Integer) As Button
        Return New Button() With {
            .Text = caption,
            .Location = New Point(x, y),
            .Size = New Size(205, 48),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = ThemeManager.PrimaryColor,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
    End Function

    Private Sub OnProgressChanged(transferID As String, fileName As String, transferred As Long, total As Long)
        ' Checked before InvokeRequired because BeginInvoke on a disposed form would throw.
        If Me.IsDisposed Then
            Return
        End If

        If Me.InvokeRequired Then
            ' Re-queues this same method with the same arguments on the UI thread and returns
            ' without waiting, so the manager's thread is not blocked. The queued call then passes
            ' the InvokeRequired check.
            Me.BeginInvoke(New Action(Of String, String, Long, Long)(AddressOf OnProgressChanged),
                           transferID, fileName, transferred, total)
            Return
        End If

        ' Integer math in Long, for example 5,242,880 of 10,485,760 bytes gives
        ' 5242880*1000\10485760 = 500, a half-full bar. A total of zero or less shows as complete,
        ' and transferred bytes above the total are capped at 1000.
        Dim percent = If(total <= 0L, 1000, CInt(Math.Min(1000L, transferred * 1000L \ total)))
        ' The extra clamp also keeps a negative transferred value from setting an out-of-range
        ' Value.
        _progress.Value = Math.Max(0, Math.Min(1000, percent))
        _detail.Text = $"{fileName} - {FormatBytes(transferred)} / {FormatBytes(total)}"
    End Sub

    Private Sub OnStatusChanged(status As String)
        If Me.IsDisposed Then
            Return
        End If

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf OnStatusChanged), status)
            Return
        End If

        _status.Text = status
        WriteE2EEvent($"FILE_TRANSFER_STATUS|{status}")

        ' The Cancel button follows status prefixes because incoming transfers do not pass through
        ' RunTransferAsync. A status that matches none of the prefixes leaves the button
        ' unchanged.
        If status.StartsWith("Receiving:", StringComparison.OrdinalIgnoreCase) Then
            _cancel.Enabled = True
        ElseIf status.StartsWith("Transfer saved:", StringComparison.OrdinalIgnoreCase) OrElse
               status.StartsWith("Transfer completed:", StringComparison.OrdinalIgnoreCase) OrElse
               status.StartsWith("The remote user cancelled", StringComparison.OrdinalIgnoreCase) OrElse
               status.StartsWith("File transfer error:", StringComparison.OrdinalIgnoreCase) OrElse
               status.StartsWith("Transfer verification failed:", StringComparison.OrdinalIgnoreCase) Then
            _cancel.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Writes an E2E-only event. Checks the environment variable on every call so
    ''' the log path can be set after the form is constructed.
    ''' </summary>
    Private Sub WriteE2EEvent(eventText As String)
        Dim logPath = Environment.GetEnvironmentVariable("ELLEFEN_E2E_LOG")
        If String.IsNullOrWhiteSpace(logPath) Then
            Return
        End If

        ' Any failure while writing the log is swallowed, so logging can never break a UI handler.
        ' Each line holds a UTC round-trip timestamp and the event text, separated by a pipe.
        Try
            SyncLock E2ELogLock
                IO.File.AppendAllText(
                    logPath,
                    $"{DateTime.UtcNow.ToString("O")}|{eventText}{Environment.NewLine}")
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Thresholds are powers of 1024, for example 1536 gives "1.5 KB" and 1,572,864 gives "1.50
    ''' MB". Values under 1024, negatives included, are shown as plain bytes.
    ''' </summary>
    Private Shared Function FormatBytes(value As Long) As String
        If value >= 1073741824L Then
            Return (value / 1073741824.0R).ToString("N2") & " GB"
        End If

        If value >= 1048576L Then
            Return (value / 1048576.0R).ToString("N2") & " MB"
        End If

        If value >= 1024L Then
            Return (value / 1024.0R).ToString("N1") & " KB"
        End If

        Return value.ToString() & " B"
    End Function

    ''' <summary>
    ''' Detaches the same delegates attached in the constructor.
    ''' </summary>
    Private Sub OnTransferWindowClosed(sender As Object, e As FormClosedEventArgs)
        RemoveHandler _manager.ProgressChanged, AddressOf OnProgressChanged
        RemoveHandler _manager.StatusChanged, AddressOf OnStatusChanged
    End Sub

    Private Async Sub SendFileClick(sender As Object, e As EventArgs)
        ' When this variable is set, the file dialog is skipped and that path is sent directly. A
        ' missing file stops the send with a status message.
        Dim configuredPath = Environment.GetEnvironmentVariable("ELLEFEN_E2E_FILE_SOURCE")
        WriteE2EEvent($"FILE_TRANSFER_SEND_BUTTON_CLICKED|SOURCE={If(String.IsNullOrWhiteSpace(configuredPath), "<none>", configuredPath)}")

        If Not String.IsNullOrWhiteSpace(configuredPath) Then
            If Not IO.File.Exists(configuredPath) Then
                _status.Text = "Transfer failed: Configured E2E source file was not found."
                Return
            End If

            WriteE2EEvent($"FILE_TRANSFER_SEND_BUTTON_CLICKED|{configuredPath}")
            Await RunTransferAsync(Function() _manager.SendFileAsync(configuredPath))
            WriteE2EEvent("FILE_TRANSFER_SEND_BUTTON_RETURNED")
            Return
        End If

        Using dialog As New OpenFileDialog()
            dialog.Title = "Select a file to send"
            dialog.Multiselect = False

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' The await sits inside the Using block, so the dialog is disposed only after the
            ' transfer finishes and the lambda can still read FileName.
            Await RunTransferAsync(Function() _manager.SendFileAsync(dialog.FileName))
        End Using
    End Sub

    Private Async Sub SendFolderClick(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select a folder to send"

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Await RunTransferAsync(Function() _manager.SendFolderAsync(dialog.SelectedPath))
        End Using
    End Sub

    Private Async Sub RequestFileClick(sender As Object, e As EventArgs)
        Try
            ' Only sends the request. The later outcome arrives through StatusChanged, which
            ' disables Cancel on the matching completion or error prefixes.
            Await _manager.RequestFileAsync()
            _status.Text = "Waiting for the remote user to select a file..."
            _cancel.Enabled = True
        Catch ex As Exception
            _status.Text = "Request failed: " & ex.Message
        End Try
    End Sub

    Private Async Sub RequestFolderClick(sender As Object, e As EventArgs)
        Try
            Await _manager.RequestFolderAsync()
            _status.Text = "Waiting for the remote user to select a folder..."
            _cancel.Enabled = True
        Catch ex As Exception
            _status.Text = "Request failed: " & ex.Message
        End Try
    End Sub

    Private Async Sub PasteFilesClick(sender As Object, e As EventArgs)
        Try
            Dim copiedPaths = Clipboard.GetFileDropList()

            If copiedPaths Is Nothing OrElse copiedPaths.Count = 0 Then
                _status.Text = "Clipboard does not contain copied files or folders."
                Return
            End If

            ' Items are sent one after another. Paths that are neither an existing file nor a
            ' directory are skipped without notice. RunTransferAsync catches its own errors and
            ' cancellations, so a failed or cancelled item does not stop the loop, and later items
            ' still start.
            For Each copiedPath In copiedPaths
                If IO.File.Exists(copiedPath) Then
                    Await RunTransferAsync(Function() _manager.SendFileAsync(copiedPath))
                ElseIf IO.Directory.Exists(copiedPath) Then
                    Await RunTransferAsync(Function() _manager.SendFolderAsync(copiedPath))
                End If
            Next
        Catch ex As Exception
            _status.Text = "Clipboard transfer failed: " & ex.Message
        End Try
    End Sub

    Private Async Sub CancelClick(sender As Object, e As EventArgs)
        ' Disabled at once so repeated clicks cannot queue more cancel requests. It is re-enabled
        ' only if the request throws.
        _cancel.Enabled = False
        Try
            Await _manager.CancelCurrentTransfersAsync()
            _status.Text = "Cancellation requested. Partial data is retained so the transfer can resume."
        Catch ex As Exception
            _status.Text = "Cancel failed: " & ex.Message
            _cancel.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Wraps every send: it enables Cancel, turns exceptions into status text and always disables
    ''' Cancel in Finally. Nothing is rethrown, so the Async Sub click handlers never see an
    ''' exception. OperationCanceledException is caught before the general handler because it is
    ''' more specific.
    ''' </summary>
    Private Async Function RunTransferAsync(action As Func(Of Task)) As Task
        Try
            _cancel.Enabled = True
            Await action()
        Catch ex As OperationCanceledException
            _status.Text = "Transfer cancelled. Re-select the same file or folder to resume."
        Catch ex As Exception
            _status.Text = "Transfer failed: " & ex.Message
            ' Logs the innermost exception's message instead of any wrapper's message.
            WriteE2EEvent($"FILE_TRANSFER_SEND_FAILED|{ex.GetBaseException().Message}")
        Finally
            _cancel.Enabled = False
        End Try
    End Function
End Class
