' Builds a dialog in code for keeping a per-user directory of direct peer endpoints, each a Remote
' ID, host, TCP port and certificate pin, loaded from and written back to DirectPeerEndpointStore.
' The in-memory peers list stays unsorted, while the list box shows it sorted by Remote ID, so
' every handler that maps a list-box index back to an entry re-sorts through OrderedPeers. LAN
' discovery fills a separate combo box whose item order matches discoveredPeers, and choosing one
' only fills the host field. The dialog also shows this PC's Remote ID and certificate pin for
' copying, and offers a timed TCP reachability test and a network report.
Imports System.Net.Sockets

Public Class frmDirectPeerSettings

    ''' <summary>
    ''' Unsorted source of truth for saved entries, keyed by RemoteID; the list box never indexes it
    ''' directly.
    ''' </summary>
    Private ReadOnly peers As New List(Of DirectPeerEndpoint)()
    ''' <summary>
    ''' Replaced wholesale by each discovery run; its order must match the combo box items
    ''' one-for-one.
    ''' </summary>
    Private discoveredPeers As New List(Of DiscoveredPeer)()

    Public Sub New()
        Text = "WELLEDEX Remote - Direct Peer Settings"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(720, 620)
        Font = New Font("Segoe UI", 9.0F)

        ' Controls are placed at fixed pixel positions inside a fixed, non-resizable client area.
        Controls.Add(New Label() With {.Text = "Manual Direct Peer Directory", .Font = New Font("Segoe UI Semibold", 15.0F), .AutoSize = True, .Location = New Point(18, 16)})
        peerList.Location = New Point(18, 58) : peerList.Size = New Size(330, 330)
        AddHandler peerList.SelectedIndexChanged, AddressOf PeerSelected
        Controls.Add(peerList)

        discoveredList.Location = New Point(18, 400) : discoveredList.Size = New Size(330, 26)
        discoveredList.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(discoveredList)
        discoverButton.Text = "Discover LAN" : discoverButton.Location = New Point(18, 435) : discoverButton.Size = New Size(120, 30)
        AddHandler discoverButton.Click, AddressOf DiscoverLanAsync
        Controls.Add(discoverButton)
        AddHandler discoveredList.SelectedIndexChanged, AddressOf DiscoveredPeerSelected
        AddField("Remote ID (9 digits)", idBox, 370, 66)
        AddField("Host name / Public IP", hostBox, 370, 130)
        AddField("TCP Port", portBox, 370, 194)
        AddField("Trusted certificate SHA-256 pin (64 hex)", pinBox, 370, 258)

        Dim addButton As New Button() With {.Text = "Add / Update", .Location = New Point(370, 330), .Size = New Size(112, 34)}
        AddHandler addButton.Click, AddressOf AddOrUpdatePeer
        Controls.Add(addButton)
        Dim removeButton As New Button() With {.Text = "Remove", .Location = New Point(490, 330), .Size = New Size(90, 34)}
        AddHandler removeButton.Click, AddressOf RemovePeer
        Controls.Add(removeButton)

        Dim testButton As New Button() With {.Text = "Test TCP", .Location = New Point(370, 372), .Size = New Size(112, 30)}
        AddHandler testButton.Click, AddressOf TestSelectedEndpointAsync
        Controls.Add(testButton)
        Dim diagnosisButton As New Button() With {.Text = "Network Diagnosis", .Location = New Point(490, 372), .Size = New Size(150, 30)}
        AddHandler diagnosisButton.Click, AddressOf InspectNetworkAsync
        Controls.Add(diagnosisButton)

        statusLabel.Location = New Point(370, 410) : statusLabel.Size = New Size(325, 42)
        statusLabel.ForeColor = Color.DimGray : Controls.Add(statusLabel)

        Controls.Add(New Label() With {.Text = "This PC - Direct Peer Identity (share securely with the peer)", .AutoSize = True, .Location = New Point(370, 466)})
        localIdentityBox.Location = New Point(370, 488) : localIdentityBox.Size = New Size(325, 48)
        localIdentityBox.Multiline = True : localIdentityBox.ReadOnly = True : localIdentityBox.ScrollBars = ScrollBars.Vertical
        localIdentityBox.Font = New Font("Consolas", 8.0F) : Controls.Add(localIdentityBox)
        Dim copyIdentityButton As New Button() With {.Text = "Copy My Identity", .Location = New Point(370, 542), .Size = New Size(140, 30)}
        AddHandler copyIdentityButton.Click, AddressOf CopyLocalIdentity
        Controls.Add(copyIdentityButton)

        Controls.Add(New Label() With {.Text = "Direct listener TCP port: 9001. Allow this port through Windows Firewall and configure router port forwarding where required.", .AutoSize = False, .Location = New Point(18, 584), .Size = New Size(680, 28), .ForeColor = Color.DarkOrange})

        ' Serving as both AcceptButton and CancelButton, this button closes the dialog with OK on
        ' Enter or Esc.
        Dim closeButton As New Button() With {.Text = "Close", .DialogResult = DialogResult.OK, .Location = New Point(600, 550), .Size = New Size(90, 28)}
        Controls.Add(closeButton) : AcceptButton = closeButton : CancelButton = closeButton
        AppBranding.ApplyFormIcon(Me)

        ' If LoadAll throws, nothing is added and the list and identity box stay empty, so the
        ' copy button later reports the identity as unavailable.
        Try
            peers.AddRange(DirectPeerEndpointStore.LoadAll())
            RefreshList() : LoadLocalIdentity() : statusLabel.Text = "Entries are stored for this Windows user and protected with Windows DPAPI."
        Catch ex As Exception
            statusLabel.Text = "Could not load peer directory: " & ex.Message : statusLabel.ForeColor = Color.Firebrick
        End Try
    End Sub

    ''' <summary>
    ''' Fills the identity box with this PC's Remote ID and the SHA-256 pin of the certificate that
    ''' GetOrCreate returns for it.
    ''' </summary>
    Private Sub LoadLocalIdentity()
        Try
            Dim remoteId As String = RemoteIDManager.GetRemoteID()
            ' The certificate is only needed long enough to compute its pin, so it is disposed
            ' straight after.
            Using certificate = DirectPeerCertificateStore.GetOrCreate(remoteId)
                Dim pin As String = DirectPeerCertificateStore.GetSha256Pin(certificate)
                localIdentityBox.Text = "Remote ID: " & remoteId & Environment.NewLine &
                                        "SHA-256: " & pin
            End Using
        Catch ex As Exception
            ' The "Unable to" prefix here is what CopyLocalIdentity checks to refuse copying an
            ' error message.
            localIdentityBox.Text = "Unable to load local certificate identity: " & ex.GetBaseException().Message
        End Try
    End Sub

    Private Sub CopyLocalIdentity(sender As Object, e As EventArgs)
        ' Covers both failure modes: an empty box when the constructor's load failed, and the
        ' error text written by LoadLocalIdentity.
        If String.IsNullOrWhiteSpace(localIdentityBox.Text) OrElse localIdentityBox.Text.StartsWith("Unable to", StringComparison.Ordinal) Then
            statusLabel.Text = "Local certificate identity is unavailable."
            statusLabel.ForeColor = Color.Firebrick
            Return
        End If
        Try
            Clipboard.SetText(localIdentityBox.Text)
            statusLabel.Text = "Local identity copied. Share it with the intended peer through a separately verified secure channel."
            statusLabel.ForeColor = Color.DarkGreen
        Catch ex As Exception
            statusLabel.Text = "Could not copy local identity: " & ex.Message
            statusLabel.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Sub DiscoveredPeerSelected(sender As Object, e As EventArgs)
        ' The bounds check guards against the cleared combo box firing with index -1 and against
        ' any mismatch with discoveredPeers.
        If discoveredList.SelectedIndex < 0 OrElse discoveredList.SelectedIndex >= discoveredPeers.Count Then Return
        Dim peer = discoveredPeers(discoveredList.SelectedIndex)
        hostBox.Text = peer.Address.ToString()
        statusLabel.Text = "LAN address selected. Enter the peer's verified TCP port, Remote ID and SHA-256 certificate pin before saving."
        statusLabel.ForeColor = Color.DarkOrange
    End Sub

    ''' <summary>
    ''' Places the caption at (x, y) and the text box 22 pixels below it; for example, (370, 66)
    ''' puts the box at y = 88, and the 64-pixel steps between callers keep the fields from
    ''' overlapping.
    ''' </summary>
    Private Sub AddField(caption As String, input As TextBox, x As Integer, y As Integer)
        Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Location = New Point(x, y)})
        input.Location = New Point(x, y + 22) : input.Size = New Size(325, 25) : Controls.Add(input)
    End Sub

    ''' <summary>
    ''' Ordinal ordering by RemoteID gives the same order on every call, which is what lets a
    ''' list-box index be turned back into an entry.
    ''' </summary>
    Private Function OrderedPeers() As List(Of DirectPeerEndpoint)
        Return peers.OrderBy(Function(x) x.RemoteID, StringComparer.Ordinal).ToList()
    End Function
    Private Sub RefreshList()
        peerList.BeginUpdate()
        Try
            ' Clearing the items resets the selection, which can fire PeerSelected with index -1.
            peerList.Items.Clear()
            For Each peer In OrderedPeers()
                peerList.Items.Add(peer.RemoteID & "  |  " & peer.Host & ":" & peer.Port.ToString())
            Next
        Finally
            peerList.EndUpdate()
        End Try
    End Sub
    Private Sub PeerSelected(sender As Object, e As EventArgs)
        If peerList.SelectedIndex < 0 Then Return
        ' The entry is found by sorting again rather than by indexing peers, because the displayed
        ' order differs from insertion order.
        Dim peer = OrderedPeers()(peerList.SelectedIndex)
        idBox.Text = peer.RemoteID : hostBox.Text = peer.Host
        portBox.Text = peer.Port.ToString() : pinBox.Text = peer.CertificatePin
    End Sub

    ''' <summary>
    ''' Upserts by RemoteID: validation runs before anything changes, a new ID is appended, and an
    ''' existing ID has its host, port and pin overwritten in place.
    ''' </summary>
    Private Sub AddOrUpdatePeer(sender As Object, e As EventArgs)
        Try
            ' A non-numeric port is turned into an exception so that it reaches the same
            ' status-label path as store validation errors.
            Dim port As Integer : If Not Integer.TryParse(portBox.Text.Trim(), port) Then Throw New ArgumentException("Enter a numeric TCP port.")
            Dim endpoint As New DirectPeerEndpoint(idBox.Text.Trim(), hostBox.Text.Trim(), port, pinBox.Text.Trim())
            DirectPeerEndpointStore.ValidateEndpoint(endpoint)
            ' Matching uses ordinary string equality on the trimmed ID, so the same ID entered
            ' again updates its entry instead of adding a second one.
            Dim existing = peers.FirstOrDefault(Function(x) x.RemoteID = endpoint.RemoteID)
            If existing Is Nothing Then
                peers.Add(endpoint)
            Else
                existing.Host = endpoint.Host : existing.Port = endpoint.Port : existing.CertificatePin = endpoint.CertificatePin
            End If
            DirectPeerEndpointStore.SaveAll(peers) : RefreshList()
            statusLabel.Text = "Peer endpoint saved. A directory entry alone does not establish a remote session." : statusLabel.ForeColor = Color.DarkGreen
        Catch ex As Exception
            statusLabel.Text = ex.Message : statusLabel.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Sub RemovePeer(sender As Object, e As EventArgs)
        If peerList.SelectedIndex < 0 Then Return
        Dim selected = OrderedPeers()(peerList.SelectedIndex)
        ' RemoveAll removes every entry with the selected RemoteID, not just the one at the
        ' selected position.
        peers.RemoveAll(Function(x) x.RemoteID = selected.RemoteID)
        Try
            DirectPeerEndpointStore.SaveAll(peers) : RefreshList()
            idBox.Clear() : hostBox.Clear() : portBox.Clear() : pinBox.Clear()
            statusLabel.Text = "Peer endpoint removed." : statusLabel.ForeColor = Color.DarkGreen
        Catch ex As Exception
            statusLabel.Text = "Could not save peer directory: " & ex.Message : statusLabel.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Async Sub DiscoverLanAsync(sender As Object, e As EventArgs)
        ' Disabling the button stops a second discovery from starting while one is running;
        ' Finally turns it back on even after a failure.
        discoverButton.Enabled = False : discoveredList.Items.Clear() : discoveredPeers.Clear()
        statusLabel.Text = "Searching for WELLEDEX Agents on this local network..." : statusLabel.ForeColor = Color.DimGray
        Try
            ' The list is replaced, not merged, so earlier results cannot leave the combo box and
            ' discoveredPeers out of step.
            discoveredPeers = Await PeerDiscovery.DiscoverLanAgentsAsync(2500)
            For Each peer In discoveredPeers
                discoveredList.Items.Add(peer.MachineName & "  |  " & peer.Address.ToString())
            Next
            If discoveredPeers.Count = 0 Then
                statusLabel.Text = "No LAN Agent found. Discovery works only on the same local network; it does not test Internet reachability."
            Else
                ' Selecting the first result fires DiscoveredPeerSelected, which copies that
                ' peer's address into the host field right away.
                discoveredList.SelectedIndex = 0
                statusLabel.Text = discoveredPeers.Count.ToString() & " LAN Agent(s) found. Select one to fill its IP address. Remote ID and trusted certificate pin are still required."
            End If
        Catch ex As Exception
            statusLabel.Text = "LAN discovery failed: " & ex.Message : statusLabel.ForeColor = Color.Firebrick
        Finally
            discoverButton.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Tests the host and port typed in the fields, not the saved entry, so unsaved edits can be
    ''' tested too.
    ''' </summary>
    Private Async Sub TestSelectedEndpointAsync(sender As Object, e As EventArgs)
        Dim host As String = hostBox.Text.Trim()
        Dim port As Integer
        ' Rejects values that parse but fall outside 1 to 65535; for example, "70000" parses as an
        ' integer and then fails the range check.
        If String.IsNullOrWhiteSpace(host) OrElse Not Integer.TryParse(portBox.Text.Trim(), port) OrElse port < 1 OrElse port > 65535 Then
            statusLabel.Text = "Select a peer and enter a valid host and TCP port."
            statusLabel.ForeColor = Color.Firebrick
            Return
        End If

        Using client As New TcpClient()
            Try
                statusLabel.Text = "Testing TCP connection..."
                statusLabel.ForeColor = Color.DimGray
                Dim connection = client.ConnectAsync(host, port)
                ' Races the connect against a 5000 ms delay, and whichever task finishes first is
                ' returned.
                Dim completed = Await Task.WhenAny(connection, Task.Delay(5000))
                ' Reference comparison tells which task won; if it is the delay, the client is
                ' closed to abandon the pending connect.
                If Not Object.ReferenceEquals(completed, connection) Then
                    client.Close()
                    statusLabel.Text = "TCP test timed out after 5 seconds."
                    statusLabel.ForeColor = Color.Firebrick
                    Return
                End If

                ' Awaiting the finished connect task rethrows its exception if the connect failed,
                ' which sends it to the Catch block.
                Await connection
                statusLabel.Text = "TCP port is reachable. This does not verify the peer certificate or authenticate a remote session."
                statusLabel.ForeColor = Color.DarkGreen
            Catch ex As Exception
                ' GetBaseException shows the innermost socket error rather than any wrapper
                ' message.
                statusLabel.Text = "TCP connection failed: " & ex.GetBaseException().Message
                statusLabel.ForeColor = Color.Firebrick
            End Try
        End Using
    End Sub

    Private Async Sub InspectNetworkAsync(sender As Object, e As EventArgs)
        ' Async Sub handlers have no caller to catch exceptions, so each one catches everything
        ' itself and reports it on the status label.
        statusLabel.Text = "Inspecting local adapters and router UPnP information..." : statusLabel.ForeColor = Color.DimGray
        Try
            Dim report = Await NetworkEnvironment.InspectAsync()
            ' A blank router external address is shown as "Unavailable" so the line is never
            ' empty.
            Dim message = "Local IPv4: " & String.Join(", ", report.LocalIPv4Addresses) & Environment.NewLine &
                          "Gateway: " & String.Join(", ", report.DefaultGateways) & Environment.NewLine &
                          "Router WAN: " & If(String.IsNullOrWhiteSpace(report.RouterExternalAddress), "Unavailable", report.RouterExternalAddress) & Environment.NewLine &
                          "NAT: " & report.NatAssessment & Environment.NewLine &
                          report.Diagnostic
            statusLabel.Text = "Network diagnosis completed. See details." : statusLabel.ForeColor = Color.DarkGreen
            MessageBox.Show(Me, message, "WELLEDEX Remote - Network Diagnosis", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            statusLabel.Text = "Network diagnosis failed: " & ex.GetBaseException().Message
            statusLabel.ForeColor = Color.Firebrick
        End Try
    End Sub
End Class
