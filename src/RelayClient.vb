' Keeps one TCP connection to a relay server and exchanges UTF-8 text with it, one message per
' line. Outgoing messages are routed by prefix into queues or single-slot fields, and one
' background worker drains them in priority order, completing a per-message task when the line is
' written, fails or is superseded. ConnectAsync and DisconnectAsync run one at a time under a
' semaphore, _stateLock guards the connection fields and _queueLock guards the queues. Incoming
' lines are pulled with ReceiveMessageAsync or pushed through MessageReceived by
' StartListeningAsync. Failures reach listeners as "CONNECTION_ERROR|" messages, and ConnectAsync
' must succeed before anything can be sent or read.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Public Class RelayClient
    ''' <summary>
    ''' A full queue makes SendMessageAsync throw an IOException rather than wait; the file-chunk
    ''' cap of 128 is written inline in SendMessageAsync.
    ''' </summary>
    Private Const MaxHighPriorityQueue As Integer = 4096
    Private Const MaxAudioQueue As Integer = 100

    Private _client As TcpClient
    Private _reader As StreamReader
    Private _writer As StreamWriter
    ''' <summary>
    ''' Set by a disconnect or a sender failure and cleared only by a successful ConnectAsync; while
    ''' set, sends are rejected, reads return Nothing and the worker stops once its queues are
    ''' empty.
    ''' </summary>
    Private _isDisconnecting As Boolean = False
    Private _isListening As Boolean = False
    ''' <summary>
    ''' Marks the connection that already has a listen loop, so StartListeningAsync never starts a
    ''' second loop on the same client.
    ''' </summary>
    Private _listeningClient As TcpClient
    Private ReadOnly _connectionLock As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' The only nesting in the class is _queueLock taken inside _stateLock (in SendMessageAsync);
    ''' taking them in the opposite order anywhere could deadlock.
    ''' </summary>
    Private ReadOnly _stateLock As New Object()
    Private ReadOnly _queueLock As New Object()
    Private ReadOnly _highPriorityQueue As New Queue(Of PendingMessage)()
    Private ReadOnly _audioQueue As New Queue(Of PendingMessage)()
    Private ReadOnly _fileTransferQueue As New Queue(Of PendingMessage)()
    ''' <summary>
    ''' Single slots: a newer mouse move or screen frame replaces the waiting one, whose task is
    ''' completed as success without being sent.
    ''' </summary>
    Private _latestMouseMove As PendingMessage = Nothing
    Private _latestScreenFrame As PendingMessage = Nothing
    ''' <summary>
    ''' With a maximum count of 1, a second Release would throw SemaphoreFullException;
    ''' _signalPending ensures at most one release is outstanding.
    ''' </summary>
    Private ReadOnly _queueSignal As New SemaphoreSlim(0, 1)
    Private _signalPending As Boolean = False
    Private _senderTask As Task = Nothing
    Public Event MessageReceived(message As String)

    ''' <summary>
    ''' Pairs the text to send with the task its caller awaits.
    ''' </summary>
    Private Class PendingMessage
        Public Message As String
        Public Completion As TaskCompletionSource(Of Boolean)
    End Class

    ''' <summary>
    ''' A poll that reports readable while zero bytes are available means the peer has closed. Any
    ''' exception, such as one from an already closed socket, is reported as not connected.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            SyncLock _stateLock
                If _isDisconnecting OrElse _client Is Nothing Then Return False

                Try
                    If _client.Client Is Nothing Then Return False

                    With _client.Client
                        If Not .Connected Then Return False
                        If .Poll(1, SelectMode.SelectRead) AndAlso .Available = 0 Then Return False
                    End With

                    Return True
                Catch
                    Return False
                End Try
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Repeated calls before the worker wakes collapse into one wake-up; the worker clears the flag
    ''' before draining, so a signal sent during a drain causes one more pass.
    ''' </summary>
    Private Sub SignalSender()
        SyncLock _queueLock
            If Not _signalPending Then
                _queueSignal.Release()
                _signalPending = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fixed priority: general messages, then audio, then the newest mouse move, then the newest
    ''' screen frame, then file chunks. File chunks go out only when everything else is empty, so a
    ''' steady stream of frames can hold them back. Returns Nothing when all are empty.
    ''' </summary>
    Private Function GetNextMessage() As PendingMessage
        SyncLock _queueLock
            If _highPriorityQueue.Count > 0 Then Return _highPriorityQueue.Dequeue()
            If _audioQueue.Count > 0 Then Return _audioQueue.Dequeue()
            If _latestMouseMove IsNot Nothing Then
                Dim mouseMove = _latestMouseMove
                _latestMouseMove = Nothing
                Return mouseMove
            End If
            If _latestScreenFrame IsNot Nothing Then
                Dim frame = _latestScreenFrame
                _latestScreenFrame = Nothing
                Return frame
            End If
            If _fileTransferQueue.Count > 0 Then Return _fileTransferQueue.Dequeue()
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs on the worker after a write fails. It sets the disconnecting flag and closes the
    ''' socket, but leaves the client, reader and writer fields set; the next ConnectAsync or
    ''' DisconnectAsync clears them and disposes the reader and writer.
    ''' </summary>
    Private Sub HandleSenderFailure(ex As Exception)
        Dim messagesToFail As New List(Of PendingMessage)()
        Dim clientToClose As TcpClient = Nothing

        SyncLock _stateLock
            _isDisconnecting = True
            clientToClose = _client
        End SyncLock

        SyncLock _queueLock
            While _highPriorityQueue.Count > 0
                messagesToFail.Add(_highPriorityQueue.Dequeue())
            End While
            While _audioQueue.Count > 0
                messagesToFail.Add(_audioQueue.Dequeue())
            End While
            If _latestMouseMove IsNot Nothing Then
                messagesToFail.Add(_latestMouseMove)
                _latestMouseMove = Nothing
            End If
            If _latestScreenFrame IsNot Nothing Then
                messagesToFail.Add(_latestScreenFrame)
                _latestScreenFrame = Nothing
            End If
            While _fileTransferQueue.Count > 0
                messagesToFail.Add(_fileTransferQueue.Dequeue())
            End While
        End SyncLock

        ' Tasks are failed after the lock is released; their continuations run asynchronously
        ' because of how the completion sources are created.
        For Each item In messagesToFail
            item.Completion.TrySetException(ex)
        Next

        If clientToClose IsNot Nothing Then
            Try
                clientToClose.Close()
            Catch
            End Try
        End If

        ' Guarded so an exception from an event handler cannot escape the worker.
        Try
            RaiseEvent MessageReceived("CONNECTION_ERROR|" & ex.Message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Compares by reference so a read or listen loop bound to an earlier client can tell it has
    ''' been replaced or disconnected.
    ''' </summary>
    Private Function IsCurrentConnection(currentClient As TcpClient) As Boolean
        SyncLock _stateLock
            Return Not _isDisconnecting AndAlso _client IsNot Nothing AndAlso Object.ReferenceEquals(_client, currentClient)
        End SyncLock
    End Function

    ''' <summary>
    ''' The arguments are checked before the lock is taken; under the lock any existing connection
    ''' is torn down first, so a failed connect leaves the client disconnected.
    ''' </summary>
    Public Async Function ConnectAsync(serverAddress As String, serverPort As Integer) As Task
        If String.IsNullOrWhiteSpace(serverAddress) Then Throw New ArgumentException("Server Address Required")
        If serverPort < 1 OrElse serverPort > 65535 Then Throw New ArgumentException("Invalid Server Port")

        Await _connectionLock.WaitAsync()
        Try
            Await DisconnectInternalAsync()

            Dim newClient As New TcpClient()
            ' Disables Nagle batching so small messages such as mouse moves leave at once.
            newClient.NoDelay = True

            Try
                Await newClient.ConnectAsync(serverAddress, serverPort)

                Dim stream As NetworkStream = newClient.GetStream()
                ' No byte-order mark, so the first line sent does not start with extra bytes. The
                ' reader and writer leave the stream open, and closing the client ends it.
                Dim encoding As New UTF8Encoding(False)
                Dim newReader As New StreamReader(stream, encoding, False, 1024, True)
                ' AutoFlush pushes each line to the socket, so a completed send means the bytes
                ' went to the network stream.
                Dim newWriter As New StreamWriter(stream, encoding, 1024, True) With {
                    .AutoFlush = True
                }

                ' The new objects become visible only once every step has succeeded, which makes
                ' the disconnecting flag safe to clear here.
                SyncLock _stateLock
                    _client = newClient
                    _reader = newReader
                    _writer = newWriter
                    _isDisconnecting = False
                End SyncLock
            Catch
                Try
                    newClient.Close()
                Catch
                End Try

                Throw
            End Try
        Finally
            _connectionLock.Release()
        End Try
    End Function

    Public Async Function DisconnectAsync() As Task
        Await _connectionLock.WaitAsync()
        Try
            Await DisconnectInternalAsync()
        Finally
            _connectionLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Callers hold _connectionLock. The order matters: raising the flag first stops new sends, and
    ''' closing the client unblocks pending reads and writes. Signalling lets a waiting worker see
    ''' empty queues and exit, and awaiting the worker before disposing the writer keeps the writer
    ''' from being disposed mid-write.
    ''' </summary>
    Private Async Function DisconnectInternalAsync() As Task
        SyncLock _stateLock
            _isDisconnecting = True
        End SyncLock

        Dim messagesToFail As New List(Of PendingMessage)()
        Dim clientToClose As TcpClient = Nothing
        Dim readerToDispose As StreamReader = Nothing
        Dim writerToDispose As StreamWriter = Nothing
        Dim senderToStop As Task = Nothing

        SyncLock _queueLock
            While _highPriorityQueue.Count > 0
                messagesToFail.Add(_highPriorityQueue.Dequeue())
            End While
            While _audioQueue.Count > 0
                messagesToFail.Add(_audioQueue.Dequeue())
            End While
            If _latestMouseMove IsNot Nothing Then
                messagesToFail.Add(_latestMouseMove)
                _latestMouseMove = Nothing
            End If
            If _latestScreenFrame IsNot Nothing Then
                messagesToFail.Add(_latestScreenFrame)
                _latestScreenFrame = Nothing
            End If
            While _fileTransferQueue.Count > 0
                messagesToFail.Add(_fileTransferQueue.Dequeue())
            End While
            senderToStop = _senderTask
        End SyncLock

        Dim disconnectException = New IOException("Connection Disconnected")
        For Each item In messagesToFail
            item.Completion.TrySetException(disconnectException)
        Next

        SyncLock _stateLock
            clientToClose = _client
            readerToDispose = _reader
            writerToDispose = _writer

            _client = Nothing
            _reader = Nothing
            _writer = Nothing
        End SyncLock

        If clientToClose IsNot Nothing Then
            Try
                clientToClose.Close()
            Catch
            End Try
        End If

        ' Wakes a worker blocked on the semaphore so it can notice the flag and finish.
        SignalSender()

        If senderToStop IsNot Nothing Then
            Try
                Await senderToStop
            Catch
            End Try
        End If

        If readerToDispose IsNot Nothing Then
            Try
                readerToDispose.Dispose()
            Catch
            End Try
        End If

        If writerToDispose IsNot Nothing Then
            Try
                writerToDispose.Dispose()
            Catch
            End Try
        End If

        ' Cleared so the next send starts a fresh worker for the new connection.
        SyncLock _queueLock
            _senderTask = Nothing
        End SyncLock

        ' Clears the marker only if it belonged to the closed client; the listen loop's own
        ' Finally also clears it.
        SyncLock _stateLock
            If Object.ReferenceEquals(_listeningClient, clientToClose) Then
                _listeningClient = Nothing
                _isListening = False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Routes the message by prefix and waits until the worker writes it, fails it or it is
    ''' superseded. For example, if two "MOUSE|MOVE|" messages arrive before the worker runs, the
    ''' first task completes True at once and only the second is written.
    ''' </summary>
    Public Async Function SendMessageAsync(message As String) As Task
        If String.IsNullOrEmpty(message) Then Throw New ArgumentException("Message Is Empty")

        Dim pendingMessage As New PendingMessage() With {
            .Message = message,
            .Completion = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        }

        ' Checking the connection and enqueueing under the same lock means nothing can be queued
        ' after DisconnectInternalAsync drains the queues.
        SyncLock _stateLock
            If _isDisconnecting OrElse _client Is Nothing OrElse _writer Is Nothing Then
                Throw New IOException("Server Not Connected")
            End If

            SyncLock _queueLock
                If message.StartsWith("FILE|CHUNK|", StringComparison.Ordinal) Then
                    If _fileTransferQueue.Count >= 128 Then
                        Throw New IOException("File Transfer Queue Is Full")
                    End If
                    _fileTransferQueue.Enqueue(pendingMessage)
                ElseIf message.StartsWith("CHAT|AUDIO|", StringComparison.Ordinal) OrElse message.StartsWith("CHAT|VOICE|", StringComparison.Ordinal) Then
                    If _audioQueue.Count >= MaxAudioQueue Then
                        Throw New IOException("Voice Audio Queue Is Full")
                    End If
                    _audioQueue.Enqueue(pendingMessage)
                ElseIf message.StartsWith("SCREEN|", StringComparison.Ordinal) Then
                    If _latestScreenFrame IsNot Nothing Then
                        _latestScreenFrame.Completion.TrySetResult(True)
                    End If
                    _latestScreenFrame = pendingMessage
                ElseIf message.StartsWith("MOUSE|MOVE|", StringComparison.Ordinal) Then
                    If _latestMouseMove IsNot Nothing Then
                        _latestMouseMove.Completion.TrySetResult(True)
                    End If
                    _latestMouseMove = pendingMessage
                Else
                    If _highPriorityQueue.Count >= MaxHighPriorityQueue Then
                        Throw New IOException("Send Queue Is Full")
                    End If
                    _highPriorityQueue.Enqueue(pendingMessage)
                End If

                ' The worker starts lazily and is replaced after it exits; creating it under both
                ' locks prevents two workers from running at once.
                If _senderTask Is Nothing OrElse _senderTask.IsCompleted Then
                    _senderTask = Task.Run(AddressOf SendQueueWorkerAsync)
                End If
            End SyncLock
        End SyncLock

        ' Signalled after both locks are released; the await completes when the worker resolves
        ' the task.
        SignalSender()
        Await pendingMessage.Completion.Task
    End Function

    ''' <summary>
    ''' Loops on the signal and drains until GetNextMessage returns Nothing. It ends when the queues
    ''' are empty and a disconnect is under way, or after the first failed write, which fails every
    ''' queued message through HandleSenderFailure.
    ''' </summary>
    Private Async Function SendQueueWorkerAsync() As Task
        Try
            While True
                Await _queueSignal.WaitAsync()
                SyncLock _queueLock
                    _signalPending = False
                End SyncLock

                Dim pendingMessage As PendingMessage = Nothing
                Do
                    pendingMessage = GetNextMessage()
                    If pendingMessage Is Nothing Then
                        SyncLock _stateLock
                            If _isDisconnecting Then Exit While
                            Exit Do
                        End SyncLock
                    End If

                    Try
                        ' The writer is read under the lock, but the write runs outside it so a
                        ' slow socket does not block senders.
                        Dim currentWriter As StreamWriter = Nothing
                        SyncLock _stateLock
                            If _isDisconnecting OrElse _client Is Nothing OrElse _writer Is Nothing Then
                                Throw New IOException("Server Not Connected")
                            End If
                            currentWriter = _writer
                        End SyncLock

                        Await currentWriter.WriteLineAsync(pendingMessage.Message)
                        pendingMessage.Completion.TrySetResult(True)
                    Catch ex As Exception
                        pendingMessage.Completion.TrySetException(ex)
                        HandleSenderFailure(ex)
                        Exit While
                    End Try
                Loop
            End While
        Catch ex As Exception
            HandleSenderFailure(ex)
        End Try
    End Function

    ''' <summary>
    ''' imageLength lets a reused buffer larger than the image be sent. For example, a 10,000-byte
    ''' buffer holding a 6,000-byte JPEG with imageLength 6000 encodes only the first 6,000 bytes,
    ''' while 0 means the whole array. The UTC tick count goes between the prefix and the Base64
    ''' data.
    ''' </summary>
    Public Async Function SendScreenFrameAsync(imageBytes() As Byte, Optional imageLength As Integer = 0) As Task
        If imageBytes Is Nothing OrElse imageBytes.Length = 0 Then Throw New ArgumentException("Screen Image Is Empty")

        If imageLength = 0 Then imageLength = imageBytes.Length
        If imageLength < 1 OrElse imageLength > imageBytes.Length Then
            Throw New ArgumentOutOfRangeException(NameOf(imageLength))
        End If

        Dim frameTicks As Long = DateTime.UtcNow.Ticks
        Dim base64Image As String = Convert.ToBase64String(imageBytes, 0, imageLength)
        Await SendMessageAsync("SCREEN|" & frameTicks.ToString() & "|" & base64Image)
    End Function

    ''' <summary>
    ''' Returns Nothing at end of stream and whenever the connection is no longer current. Read
    ''' errors are rethrown only while this client is still current, so a disconnect during a read
    ''' looks like a quiet end rather than an error.
    ''' </summary>
    Private Async Function ReceiveFromConnectionAsync(currentReader As StreamReader, currentClient As TcpClient) As Task(Of String)
        If currentReader Is Nothing OrElse currentClient Is Nothing OrElse Not IsCurrentConnection(currentClient) Then Return Nothing

        Try
            Dim message = Await currentReader.ReadLineAsync()
            If Not IsCurrentConnection(currentClient) Then Return Nothing
            Return message
        Catch ex As ObjectDisposedException
            If Not IsCurrentConnection(currentClient) Then Return Nothing
            Throw
        Catch ex As IOException
            If Not IsCurrentConnection(currentClient) Then Return Nothing
            Throw
        Catch ex As SocketException
            If Not IsCurrentConnection(currentClient) Then Return Nothing
            Throw
        End Try
    End Function

    Public Async Function ReceiveMessageAsync() As Task(Of String)
        Dim currentReader As StreamReader = Nothing
        Dim currentClient As TcpClient = Nothing

        ' The reader and client are read together under the lock so the read cannot mix two
        ' connections.
        SyncLock _stateLock
            If _isDisconnecting OrElse _client Is Nothing OrElse _reader Is Nothing Then Return Nothing
            currentReader = _reader
            currentClient = _client
        End SyncLock

        Return Await ReceiveFromConnectionAsync(currentReader, currentClient)
    End Function

    ''' <summary>
    ''' Runs until the connection ends, raising each line as MessageReceived. A Nothing from a
    ''' still-current connection means the server closed, which is reported as a connection error.
    ''' It returns at once if this connection already has a loop.
    ''' </summary>
    Public Async Function StartListeningAsync() As Task
        Dim currentReader As StreamReader = Nothing
        Dim currentClient As TcpClient = Nothing

        SyncLock _stateLock
            If _isDisconnecting OrElse _client Is Nothing OrElse _reader Is Nothing Then Return
            If Object.ReferenceEquals(_listeningClient, _client) Then Return

            currentClient = _client
            currentReader = _reader
            _listeningClient = currentClient
            _isListening = True
        End SyncLock

        Try
            While IsCurrentConnection(currentClient)
                Dim message = Await ReceiveFromConnectionAsync(currentReader, currentClient)
                If Not IsCurrentConnection(currentClient) Then Exit While

                If message Is Nothing Then
                    RaiseEvent MessageReceived("CONNECTION_ERROR|Server Connection Closed")
                    Exit While
                End If

                RaiseEvent MessageReceived(message)
            End While
        Catch ex As Exception
            ' Errors after a disconnect or reconnect are dropped so listeners do not see a false
            ' failure.
            If IsCurrentConnection(currentClient) Then
                RaiseEvent MessageReceived("CONNECTION_ERROR|" & ex.Message)
            End If
        Finally
            ' The marker is cleared only if it still names this loop's client, so a newer
            ' connection's loop keeps its marker.
            SyncLock _stateLock
                If Object.ReferenceEquals(_listeningClient, currentClient) Then
                    _listeningClient = Nothing
                    _isListening = False
                End If
            End SyncLock
        End Try
    End Function
End Class
