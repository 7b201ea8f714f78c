Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Two computers on loopback as frmMain joins them: each DirectPeerService listens on its own port
''' trusting the other's pin, A dials B over mutual TLS, and each end gets a FileTransferManager.
''' </summary>
Public Class DirectPeerFixture
    Implements IDisposable

    ''' <summary>
    ''' The two fixed peer IDs. Every endpoint below is keyed by these IDs, and so are the Start and
    ''' ConnectAsync calls.
    ''' </summary>
    Public Const IdA As String = "111111111", IdB As String = "222222222"
    ''' <summary>
    ''' Each fixture gets its own temporary root, named by a GUID, so a leftover from another run or
    ''' another fixture never collides with it. Dispose deletes the whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ElleFen-DirectPeerTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ServiceA As New DirectPeerService(), ServiceB As New DirectPeerService()
    Public ReadOnly SessionA, SessionB As DirectPeerSession
    Public ReadOnly ManagerA, ManagerB As FileTransferManager

    ''' <summary>
    ''' A listens on 39471 and B on 39472. The UI-thread fixture passes 39473, so the two fixtures'
    ''' listeners never share a port.
    ''' </summary>
    Public Sub New()
        Me.New(39471)
    End Sub

    ''' <summary>B listens on the port after A's.</summary>
    Protected Sub New(portA As Integer)
        Dim portB = portA + 1
        ' Set before any store is touched, so that peers.bin is written under Root and removed
        ' with it in Dispose.
        Environment.SetEnvironmentVariable("ELLEFEN_TEST_PEER_STORE_PATH", Path.Combine(Root, "peers.bin"))
        Dim pinA, pinB As String
        ' The certificates are needed only long enough to read their SHA-256 pins, so the Using
        ' disposes them straight away.
        Using a = DirectPeerCertificateStore.GetOrCreate(IdA), b = DirectPeerCertificateStore.GetOrCreate(IdB)
            pinA = DirectPeerCertificateStore.GetSha256Pin(a)
            pinB = DirectPeerCertificateStore.GetSha256Pin(b)
        End Using
        Dim endpointA As New DirectPeerEndpoint(IdA, "127.0.0.1", portA, pinA), endpointB As New DirectPeerEndpoint(IdB, "127.0.0.1", portB, pinB)
        ' 333333333 names B's listener with A's pin, which B's certificate does not match.
        DirectPeerEndpointStore.SaveAll({endpointA, endpointB, New DirectPeerEndpoint("333333333", "127.0.0.1", portB, pinA)})
        ' Each service is started knowing only the other's endpoint. A trusts B's pin and B trusts
        ' A's pin.
        ServiceA.Start(IdA, portA, {endpointB})
        ServiceB.Start(IdB, portB, {endpointA})
        ' The accepted session reaches B only through the SessionAccepted event. The handler is
        ' attached before A dials so that the event cannot be missed.
        Dim accepted As New TaskCompletionSource(Of DirectPeerSession)()
        AddHandler ServiceB.SessionAccepted, Sub(session) accepted.TrySetResult(session)
        ' The constructor cannot await, so it blocks on the connect. Both Result and the 10000 ms
        ' Wait wrap failures and time-outs in exceptions that fail the fixture.
        SessionA = ServiceA.ConnectAsync(IdB).Result
        If Not accepted.Task.Wait(10000) Then Throw New TimeoutException("B did not accept the session.")
        SessionB = accepted.Task.Result
        ' Built off any synchronization context, so messages run in arrival order on the session thread.
        ManagerA = Task.Run(Function() New FileTransferManager(SessionA)).Result
        ManagerB = Task.Run(Function() New FileTransferManager(SessionB)).Result
    End Sub

    Public Function NewDirectory() As String
        Return Directory.CreateDirectory(Path.Combine(Root, Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>A source.bin of size random bytes in a new directory.</summary>
    Public Function NewFile(size As Integer) As String
        ' Declaring the upper bound as size - 1 makes exactly size bytes. For example,
        ' NewFile(60000) fills indices 0 to 59999, and a size of 0 gives an empty file.
        Dim data(size - 1) As Byte
        Using random = RandomNumberGenerator.Create() : random.GetBytes(data) : End Using
        Dim filePath = Path.Combine(NewDirectory(), "source.bin")
        File.WriteAllBytes(filePath, data)
        Return filePath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ServiceA.Dispose()
        ServiceB.Dispose()
        ' Failures while deleting are ignored, for example when a file under Root is still open,
        ' so that disposal itself never fails.
        Try : Directory.Delete(Root, True) : Catch : End Try
    End Sub
End Class

''' <summary>
''' xUnit creates one DirectPeerFixture for the whole class. Every test shares the two sessions and
''' managers, so each test sets the selection callbacks it needs before it starts.
''' </summary>
Public Class DirectPeerTests
    Implements IClassFixture(Of DirectPeerFixture)

    Private ReadOnly F As DirectPeerFixture

    Public Sub New(fixture As DirectPeerFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' WhenAny returns whichever task finishes first. If that is the 20000 ms delay, the work is
    ''' still running and the test fails with a time-out. Otherwise Await work rethrows the work's
    ''' own exception, if it has one.
    ''' </summary>
    Private Shared Async Function Within(work As Task) As Task
        If Await Task.WhenAny(work, Task.Delay(20000)) IsNot work Then Throw New TimeoutException()
        Await work
    End Function

    ''' <summary>A BEGIN as the sender writes it; hashOf replaces the content that the hash covers.</summary>
    Private Shared Function BeginMessage(id As String, kind As String, content As Byte(), Optional hashOf As Byte() = Nothing) As String
        Using sha = SHA256.Create()
            ' The fields are FILE, BEGIN, the ID, the kind, the Base64 name "item", the byte
            ' length, and the SHA-256 hash as uppercase hex without dashes. The length always
            ' comes from content, while the hash comes from hashOf when it is given. For example,
            ' content "payload" with hashOf "other" declares 7 bytes but carries the hash of
            ' "other".
            Return "FILE|BEGIN|" & id & "|" & kind & "|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("item")) & "|" & content.Length & "|" &
                BitConverter.ToString(sha.ComputeHash(If(hashOf, content))).Replace("-", "")
        End Using
    End Function

    ''' <summary>Runs send on B's manager and returns the first message A's session then gets about this transfer ID.</summary>
    Private Async Function ReplyAsync(id As String, send As Func(Of Task)) As Task(Of String)
        ' RunContinuationsAsynchronously stops the awaiting test code from running inline on
        ' whichever thread raises MessageReceived.
        Dim reply As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' The filter matches any message that contains "|" followed by the GUID. TrySetResult
        ' keeps only the first match and ignores any later ones.
        Dim handler As DirectPeerSession.MessageReceivedEventHandler = Sub(message) If message.Contains("|" & id) Then reply.TrySetResult(message)
        AddHandler F.SessionA.MessageReceived, handler
        Try
            Await send()
            Await Within(reply.Task)
            Return reply.Task.Result
        Finally
            RemoveHandler F.SessionA.MessageReceived, handler
        End Try
    End Function

    ''' <summary>Feeds B a whole transfer of content (BEGIN, one CHUNK, END) and returns B's answer to END.</summary>
    Private Async Function ReceiveOnBAsync(kind As String, content As Byte(), destination As String, Optional hashOf As Byte() = Nothing) As Task(Of String)
        Dim id = Guid.NewGuid().ToString("N")
        ' Every incoming transfer goes to the given destination, whatever its kind or name.
        F.ManagerB.SelectIncomingDestination = Function(k, name, transferID) destination
        Await ReplyAsync(id, Function() F.ManagerB.HandleMessageAsync(BeginMessage(id, kind, content, hashOf)))
        ' The whole content goes at offset 0 in a single CHUNK, so these helper transfers only
        ' suit content small enough for one message.
        Await F.ManagerB.HandleMessageAsync("FILE|CHUNK|" & id & "|0|" & Convert.ToBase64String(content))
        ' The READY reply that B sends to BEGIN is awaited above and then dropped. Only the answer
        ' to END is returned.
        Return Await ReplyAsync(id, Function() F.ManagerB.HandleMessageAsync("FILE|END|" & id))
    End Function

    <Fact>
    Public Async Function SendsAFile() As Task
        Dim source = F.NewFile(60000)
        Dim target = Path.Combine(F.NewDirectory(), "received.bin")
        ' The callback gives a destination only for a FILE named source.bin, which is the file
        ' NewFile created on A's side.
        F.ManagerB.SelectIncomingDestination = Function(kind, name, id) If(kind = "FILE" AndAlso name = "source.bin", target, Nothing)
        Await Within(F.ManagerA.SendFileAsync(source))
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
    End Function

    <Fact>
    Public Async Function SendsAFolderWithItsTree() As Task
        Dim source = Path.Combine(F.NewDirectory(), "docs")
        Directory.CreateDirectory(Path.Combine(source, "sub"))
        ' The empty subfolder checks that a folder with no files still reaches the receiver.
        Directory.CreateDirectory(Path.Combine(source, "empty"))
        File.WriteAllText(Path.Combine(source, "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(source, "sub", "b.txt"), "beta")
        Dim target = Path.Combine(F.NewDirectory(), "docs")
        F.ManagerB.SelectIncomingDestination = Function(kind, name, id) If(kind = "FOLDER" AndAlso name = "docs", target, Nothing)
        Await Within(F.ManagerA.SendFolderAsync(source))
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(target, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(target, "sub", "b.txt")))
        Assert.True(Directory.Exists(Path.Combine(target, "empty")))
    End Function

    <Fact>
    Public Async Function CancelledSendResumesFromThePartialFile() As Task
        ' The size is 24576 * 3 + 5 = 73733 bytes: three 24576-byte blocks and a 5-byte tail. The
        ' send therefore needs several chunks, and the resumed send has work left after the first
        ' one.
        Dim source = F.NewFile(24576 * 3 + 5)
        Dim target = Path.Combine(F.NewDirectory(), "received.bin")
        F.ManagerB.SelectIncomingDestination = Function(kind, name, id) target
        ' Cancels as soon as the first chunk is out, as the Cancel Transfer button does.
        Dim cancelAfterFirstChunk As FileTransferManager.ProgressChangedEventHandler = Sub(id, name, sent, total) If sent > 0 Then F.ManagerA.CancelCurrentTransfersAsync()
        AddHandler F.ManagerA.ProgressChanged, cancelAfterFirstChunk
        ' ThrowsAnyAsync also accepts subclasses such as TaskCanceledException, so either
        ' cancellation type passes.
        Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() Within(F.ManagerA.SendFileAsync(source)))
        RemoveHandler F.ManagerA.ProgressChanged, cancelAfterFirstChunk
        ' After the cancel, nothing has been written at the chosen destination yet.
        Assert.False(File.Exists(target))

        Dim offsets As New List(Of Long)
        Dim record As FileTransferManager.ProgressChangedEventHandler = Sub(id, name, sent, total) offsets.Add(sent)
        AddHandler F.ManagerA.ProgressChanged, record
        Await Within(F.ManagerA.SendFileAsync(source))
        RemoveHandler F.ManagerA.ProgressChanged, record
        ' The resumed send's first progress report is 24576 rather than a count starting from 0.
        ' The bytes of the first chunk from the cancelled attempt were therefore kept, and sending
        ' continued after them.
        Assert.Equal(24576L, offsets(0))
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
    End Function

    <Fact>
    Public Async Function RefusesAPeerWhoseCertificateDoesNotMatchThePin() As Task
        ' The entry for 333333333 points at B's port but carries A's pin. B's certificate fails
        ' that pin check, and the TLS handshake ends in an AuthenticationException.
        Await Assert.ThrowsAsync(Of AuthenticationException)(Function() F.ServiceA.ConnectAsync("333333333"))
    End Function

    <Fact>
    Public Async Function PartialLongerThanTheDeclaredSizeRestartsAtZero() As Task
        Dim id = Guid.NewGuid().ToString("N")
        Dim partialFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ElleFen", "Transfers")
        Directory.CreateDirectory(partialFolder)
        ' A 100-byte partial is planted under the transfer's ID, while the BEGIN below declares
        ' only 10 bytes. The partial cannot belong to this file, so B must answer with offset 0
        ' instead of resuming.
        File.WriteAllBytes(Path.Combine(partialFolder, id & ".file.ntkpart"), New Byte(99) {})
        F.ManagerB.SelectIncomingDestination = Function(kind, name, transferID) Path.Combine(F.NewDirectory(), "x.bin")
        Assert.Equal("FILE|READY|" & id & "|0", Await ReplyAsync(id, Function() F.ManagerB.HandleMessageAsync(BeginMessage(id, "FILE", New Byte(9) {}))))
        ' The CANCEL makes B drop the entry it opened, so that nothing is left over for the other
        ' tests sharing this fixture.
        Await F.ManagerB.HandleMessageAsync("FILE|CANCEL|" & id)
    End Function

    <Fact>
    Public Async Function ContentNotMatchingTheHashIsRefusedAndItsPartialDeleted() As Task
        Dim target = Path.Combine(F.NewDirectory(), "x.txt")
        ' B receives the bytes of "payload" under a declared hash of "other". The content arrives
        ' whole but does not match the hash.
        Dim reply = Await ReceiveOnBAsync("FILE", Encoding.UTF8.GetBytes("payload"), target, Encoding.UTF8.GetBytes("other"))
        Assert.EndsWith("|VERIFY_FAILED", reply)
        Assert.False(File.Exists(target))
        ' Field 2 of the reply is the transfer ID. No file named after it may remain in the
        ' transfers folder under local application data.
        Assert.Empty(Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ElleFen", "Transfers"), reply.Split("|"c)(2) & "*"))
    End Function

    <Fact>
    Public Async Function FolderArchiveEntryLeavingTheDestinationIsRefused() As Task
        Dim folder = F.NewDirectory()
        Dim archive As Byte()
        Using buffer As New MemoryStream()
            ' Late-bound because this project does not reference System.IO.Compression.
            Dim zipType = Type.GetType("System.IO.Compression.ZipArchive, System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", True)
            ' The constructor arguments are the stream, mode 1 (ZipArchiveMode.Create) and
            ' leaveOpen True. leaveOpen keeps the buffer readable after the archive is disposed,
            ' which also flushes the archive.
            Using zip As IDisposable = CType(Activator.CreateInstance(zipType, buffer, [Enum].ToObject(zipType.Assembly.GetType("System.IO.Compression.ZipArchiveMode"), 1), True), IDisposable)
                ' CObj makes the CreateEntry call late-bound. The entry name "../evil.txt"
                ' resolves to one level above whatever folder it is extracted into.
                Using writer As New StreamWriter(CType(CObj(zip).CreateEntry("../evil.txt").Open(), Stream)) : writer.Write("x") : End Using
            End Using
            archive = buffer.ToArray()
        End Using
        ' The destination is folder\in, so an extraction that followed the entry name would write
        ' folder\evil.txt, the path checked below.
        Dim reply = Await ReceiveOnBAsync("FOLDER", archive, Path.Combine(folder, "in"))
        Assert.EndsWith("|VERIFY_FAILED", reply)
        Assert.False(File.Exists(Path.Combine(folder, "evil.txt")))
    End Function

    <Fact>
    Public Async Function RequesterLearnsThatTheRemoteUserCancelledThePicker() As Task
        Dim status As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim handler As FileTransferManager.StatusChangedEventHandler = Sub(text) status.TrySetResult(text)
        ' B's source callback returns Nothing, which stands for the remote user closing the picker
        ' without choosing anything.
        F.ManagerB.SelectOutgoingSource = Function(kind) Nothing
        AddHandler F.ManagerA.StatusChanged, handler
        Await F.ManagerA.RequestFileAsync()
        ' A's status text is the only sign of B's answer, so the test waits for the event within
        ' the 20-second limit.
        Await Within(status.Task)
        RemoveHandler F.ManagerA.StatusChanged, handler
        Assert.Equal("The remote user cancelled the file selection.", status.Task.Result)
    End Function

    <Fact>
    Public Async Function LeftoverIncomingEntryDoesNotBlockANewBegin() As Task
        Dim id = Guid.NewGuid().ToString("N")
        Dim begin = BeginMessage(id, "FILE", New Byte(9) {})
        F.ManagerB.SelectIncomingDestination = Function(kind, name, transferID) Path.Combine(F.NewDirectory(), "x.bin")
        ' The first BEGIN's sender gave up without a CANCEL, so B still holds that partial open.
        Await ReplyAsync(id, Function() F.ManagerB.HandleMessageAsync(begin))
        ' B still holds the entry from the first BEGIN, yet the repeated BEGIN with the same ID
        ' must still get READY. Since no chunk was sent, the offset is 0.
        Assert.Equal("FILE|READY|" & id & "|0", Await ReplyAsync(id, Function() F.ManagerB.HandleMessageAsync(begin)))
        Await F.ManagerB.HandleMessageAsync("FILE|CANCEL|" & id)
    End Function

    <Fact>
    Public Async Function DownloadsTheFileTheRemoteUserPicks() As Task
        Dim source = F.NewFile(60000)
        Dim target = Path.Combine(F.NewDirectory(), "downloaded.bin")
        Dim saved As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' Other status texts are ignored, so only the saved notice completes the wait.
        Dim handler As FileTransferManager.StatusChangedEventHandler = Sub(text) If text.StartsWith("Transfer saved: ") Then saved.TrySetResult(text)
        ' B answers A's request by picking the source file, and A then receives it as an ordinary
        ' incoming FILE named source.bin.
        F.ManagerB.SelectOutgoingSource = Function(kind) If(kind = "FILE", source, Nothing)
        F.ManagerA.SelectIncomingDestination = Function(kind, name, id) If(kind = "FILE" AndAlso name = "source.bin", target, Nothing)
        AddHandler F.ManagerA.StatusChanged, handler
        Await F.ManagerA.RequestFileAsync()
        Await Within(saved.Task)
        RemoveHandler F.ManagerA.StatusChanged, handler
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
    End Function

    <Fact>
    Public Async Function ClipboardCopyDeliversTheItemsAndCutThenRemovesTheSources() As Task
        Dim sourceFile = Path.Combine(F.NewDirectory(), "note.txt")
        File.WriteAllText(sourceFile, "alpha")
        Dim sourceFolder = Path.Combine(F.NewDirectory(), "docs")
        Directory.CreateDirectory(Path.Combine(sourceFolder, "sub"))
        File.WriteAllText(Path.Combine(sourceFolder, "sub", "b.txt"), "beta")
        Dim items = {sourceFile, sourceFolder}
        Dim sourcesAtBegin As New List(Of Boolean)

        ' The copy pass runs first because the cut pass deletes the sources that both passes send.
        For Each isCut In {False, True}
            Dim destination = F.NewDirectory()
            ' The callback runs once per transfer. It records whether both sources still existed
            ' when B chose a destination, which lets the final assertion see two entries.
            F.ManagerB.SelectIncomingDestination = Function(kind, name, id)
                                                       sourcesAtBegin.Add(File.Exists(sourceFile) AndAlso Directory.Exists(sourceFolder))
                                                       Return If(kind = "CLIPBOARD", destination, Nothing)
                                                   End Function
            Await Within(F.ManagerA.SendClipboardItemsAsync(items, isCut))
            Assert.Equal("alpha", File.ReadAllText(Path.Combine(destination, "note.txt")))
            Assert.Equal("beta", File.ReadAllText(Path.Combine(destination, "docs", "sub", "b.txt")))
            ' The receiver's clipboard now offers the delivered items for a paste.
            Dim dropped As String() = Nothing
            ' The clipboard can only be read from a single-threaded apartment thread. The test
            ' therefore reads it on a new STA thread and joins that thread before checking.
            Dim reader As New Thread(Sub() dropped = CType(Clipboard.GetData(DataFormats.FileDrop), IEnumerable).Cast(Of String)().ToArray())
            reader.SetApartmentState(ApartmentState.STA)
            reader.Start()
            reader.Join()
            ' Sorting removes any dependence on the order of the items. The docs folder sorts
            ' before note.txt.
            Assert.Equal({Path.Combine(destination, "docs"), Path.Combine(destination, "note.txt")}, dropped.OrderBy(Function(item) item).ToArray())
            ' Copy leaves the sources in place, while cut removes the file and the folder once
            ' they have been delivered.
            Assert.Equal(Not isCut, File.Exists(sourceFile))
            Assert.Equal(Not isCut, Directory.Exists(sourceFolder))
        Next
        ' Both transfers began while the sources were still there.
        Assert.Equal({True, True}, sourcesAtBegin.ToArray())
    End Function
End Class

''' <summary>A pair of its own, whose B manager the test below replaces with one made on a UI thread.</summary>
Public Class UiThreadDirectPeerFixture
    Inherits DirectPeerFixture
    Public Sub New()
        MyBase.New(39473)
    End Sub
End Class

''' <summary>
''' This class gets its own fixture, so replacing B's receiver here cannot disturb the sessions that
''' DirectPeerTests shares.
''' </summary>
Public Class DirectPeerUiThreadTests
    Implements IClassFixture(Of UiThreadDirectPeerFixture)

    Private ReadOnly F As UiThreadDirectPeerFixture

    Public Sub New(fixture As UiThreadDirectPeerFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub ChunksPostedToABusyUiThreadAreWrittenInArrivalOrder()
        ' The file is 24576 * 1000 = 24,576,000 bytes, which makes a long stream of chunk messages
        ' for the stalling UI thread to fall behind on.
        Dim source = F.NewFile(24576 * 1000), target = Path.Combine(F.NewDirectory(), "received.bin")
        ' The fixture's own B manager is stopped before a second manager is built on the same
        ' session below.
        F.ManagerB.StopAllTransfers()
        Dim sending As Task = Nothing
        UiThread.Run(Sub(host)
                         ' Made on the UI thread as frmMain makes it, so B's session thread posts each message here.
                         Dim receiver As New FileTransferManager(F.SessionB) With {.SelectIncomingDestination = Function(kind, name, id) target}
                         ' The UI thread stalls now and then, as it does while it draws screen frames, each time
                         ' longer, so the backlog of posted messages keeps outgrowing the loop's queue.
                         Dim busy As New System.Windows.Forms.Timer With {.Interval = 100}
                         Dim turn = 0
                         AddHandler busy.Tick, Sub()
                                                   ' The timer is stopped while the tick sleeps, so
                                                   ' ticks cannot queue up. It is restarted only when
                                                   ' the send is still running.
                                                   busy.Stop()
                                                   turn += 1
                                                   ' The stall grows by 100 ms each tick: 100 ms, then
                                                   ' 200 ms, then 300 ms. After n ticks the thread has
                                                   ' slept 100 * n * (n + 1) / 2 ms in total.
                                                   Thread.Sleep(100 * turn)
                                                   ' Once A's send has finished, the receiver is
                                                   ' stopped and the host is closed, which lets
                                                   ' UiThread.Run return.
                                                   If sending.IsCompleted Then
                                                       receiver.StopAllTransfers()
                                                       host.Close()
                                                   Else
                                                       busy.Start()
                                                   End If
                                               End Sub
                         ' sending is assigned before the timer starts, so the first tick never
                         ' sees Nothing. Task.Run keeps A's send off the UI thread that is being
                         ' stalled.
                         sending = Task.Run(Function() F.ManagerA.SendFileAsync(source))
                         busy.Start()
                     End Sub, 90000)
        ' Wait rethrows any failure from the send before the bytes are compared.
        sending.Wait()
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
    End Sub
End Class
