' Finds remote agents on the local IPv4 network and reports on the host's network setup.
' PeerDiscovery sends one UDP request to the limited broadcast address and to each up adapter's
' subnet broadcast, then collects matching replies until a clamped deadline passes.
' NetworkEnvironment gathers local addresses and gateways, asks UpnpPortMapper for the router's
' external address, and sorts that address into private, carrier-grade NAT or public ranges. Its
' two range tests are public and can also be used on their own.
Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public NotInheritable Class PeerDiscovery
    ''' <summary>
    ''' Requests go to this port, and a reply is kept only if its source port is also this one.
    ''' </summary>
    Private Const DiscoveryPort As Integer = 45872
    Private Const DiscoveryRequest As String = "WELLEDEX_REMOTE_DISCOVER_V1"
    Private Const DiscoveryPrefix As String = "WELLEDEX_REMOTE_AGENT_V1"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns one peer per replying address, sorted by machine name, or an empty list if nothing
    ''' valid answers in time.
    ''' </summary>
    Public Shared Async Function DiscoverLanAgentsAsync(Optional timeoutMilliseconds As Integer = 1800) As Task(Of List(Of DiscoveredPeer))
        Dim peers As New Dictionary(Of String, DiscoveredPeer)(StringComparer.OrdinalIgnoreCase)
        ' Clamps the listening window to between 250 and 30000 ms, so 100 becomes 250 and 60000
        ' becomes 30000.
        Dim window As Integer = Math.Max(250, Math.Min(timeoutMilliseconds, 30000))

        Using client As New UdpClient()
            client.EnableBroadcast = True
            Dim requestBytes As Byte() = Encoding.ASCII.GetBytes(DiscoveryRequest)
            ' Starts with the limited broadcast address, and the set drops duplicate subnet
            ' broadcasts when several adapters share a subnet.
            Dim targets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {IPAddress.Broadcast.ToString()}

            For Each networkInterface As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If networkInterface.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up Then Continue For

                For Each address As Net.NetworkInformation.UnicastIPAddressInformation In networkInterface.GetIPProperties().UnicastAddresses
                    ' Only IPv4 addresses with a known mask can give a subnet broadcast address.
                    If address.Address.AddressFamily <> AddressFamily.InterNetwork OrElse address.IPv4Mask Is Nothing Then Continue For
                    Dim ip As Byte() = address.Address.GetAddressBytes()
                    Dim mask As Byte() = address.IPv4Mask.GetAddressBytes()
                    Dim broadcast As Byte() = New Byte(3) {}
                    For i As Integer = 0 To 3
                        broadcast(i) = CByte(ip(i) Or (255 Xor mask(i)))
                    Next
                    targets.Add(New IPAddress(broadcast).ToString())
                Next
            Next

            For Each target As String In targets
                Try
                    ' A send that fails for one target is ignored, so the other targets still get
                    ' the request.
                    Await client.SendAsync(requestBytes, requestBytes.Length, New IPEndPoint(IPAddress.Parse(target), DiscoveryPort))
                Catch ex As SocketException
                End Try
            Next

            Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(window)
            Do While DateTime.UtcNow < deadline
                Dim remaining As Integer
                ' Keeps the wait at least 1 ms, so a deadline that is just passing never gives
                ' Task.Delay zero or a negative value.
                remaining = CInt(Math.Max(1.0R, (deadline - DateTime.UtcNow).TotalMilliseconds))
                Dim receiveTask As Task(Of UdpReceiveResult) = client.ReceiveAsync()
                Dim completed As Task = Await Task.WhenAny(receiveTask, Task.Delay(remaining))
                If completed IsNot receiveTask Then
                    ' Closing the client makes the pending receive end. Awaiting it below observes
                    ' that ending, and the loop exits even if a datagram arrived at the same
                    ' moment.
                    client.Close()
                    Try
                        Await receiveTask
                        Exit Do
                    Catch ex As ObjectDisposedException
                        Exit Do
                    Catch ex As SocketException
                        Exit Do
                    End Try
                End If

                Dim result As UdpReceiveResult = Await receiveTask
                If result.RemoteEndPoint Is Nothing OrElse result.RemoteEndPoint.Port <> DiscoveryPort Then Continue Do
                ' Empty replies and replies over 512 bytes are dropped before decoding.
                If result.Buffer Is Nothing OrElse result.Buffer.Length = 0 OrElse result.Buffer.Length > 512 Then Continue Do

                Dim parts As String()
                Try
                    ' Strict UTF-8 decoding throws on invalid bytes, so malformed text is skipped
                    ' rather than turned into replacement characters.
                    parts = (New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)).GetString(result.Buffer).Split("|"c)
                Catch ex As DecoderFallbackException
                    Continue Do
                End Try
                Dim version As Integer
                ' A valid reply has exactly three pipe-separated fields: the agent prefix, a
                ' machine name, and version 1.
                If parts.Length <> 3 OrElse parts(0) <> DiscoveryPrefix OrElse Not Integer.TryParse(parts(2), version) OrElse version <> 1 Then Continue Do

                Dim machineName As String = parts(1)
                ' Rejects blank names, names over 255 characters, and names holding control
                ' characters.
                If String.IsNullOrWhiteSpace(machineName) OrElse machineName.Length > 255 OrElse machineName.Any(Function(character As Char) Char.IsControl(character)) Then Continue Do

                Dim key As String = result.RemoteEndPoint.Address.ToString()
                ' Peers are keyed by source address, so the first valid reply from an address wins
                ' and later replies from it are ignored.
                If Not peers.ContainsKey(key) Then
                    peers.Add(key, New DiscoveredPeer With {
                        .MachineName = machineName,
                        .Address = result.RemoteEndPoint.Address,
                        .Port = DiscoveryPort
                    })
                End If
            Loop
        End Using

        Return peers.Values.OrderBy(Function(peer As DiscoveredPeer) peer.MachineName).ToList()
    End Function
End Class

''' <summary>
''' Result of InspectAsync. The text fields hold readable status messages, not codes.
''' </summary>
Public Class NetworkEnvironmentReport
    Public Property LocalIPv4Addresses As List(Of String)
    Public Property DefaultGateways As List(Of String)
    Public Property RouterExternalAddress As String
    Public Property NatAssessment As String
    Public Property PublicAddressSource As String
    Public Property Diagnostic As String
End Class

Public NotInheritable Class NetworkEnvironment
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Always returns a report. Its lists are sorted and free of duplicates, and it returns early
    ''' without a UPnP query when no IPv4 adapter is up.
    ''' </summary>
    Public Shared Async Function InspectAsync() As Task(Of NetworkEnvironmentReport)
        Dim report As New NetworkEnvironmentReport With {
            .LocalIPv4Addresses = New List(Of String)(),
            .DefaultGateways = New List(Of String)(),
            .NatAssessment = "Unknown",
            .PublicAddressSource = "Not available without router UPnP or a manually supplied address",
            .Diagnostic = String.Empty
        }

        For Each networkInterface As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            ' Skips adapters that are down and loopback adapters. An adapter whose properties
            ' cannot be read is skipped by the catch below.
            If networkInterface.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up OrElse networkInterface.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback Then Continue For
            Try
                Dim properties As Net.NetworkInformation.IPInterfaceProperties = networkInterface.GetIPProperties()
                For Each address As Net.NetworkInformation.UnicastIPAddressInformation In properties.UnicastAddresses
                    If address.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(address.Address) Then
                        report.LocalIPv4Addresses.Add(address.Address.ToString())
                    End If
                Next
                For Each gateway As Net.NetworkInformation.GatewayIPAddressInformation In properties.GatewayAddresses
                    If gateway.Address.AddressFamily = AddressFamily.InterNetwork Then report.DefaultGateways.Add(gateway.Address.ToString())
                Next
            Catch ex As Net.NetworkInformation.NetworkInformationException
            End Try
        Next

        report.LocalIPv4Addresses = report.LocalIPv4Addresses.Distinct().OrderBy(Function(x As String) x).ToList()
        report.DefaultGateways = report.DefaultGateways.Distinct().OrderBy(Function(x As String) x).ToList()

        If report.LocalIPv4Addresses.Count = 0 Then
            report.Diagnostic = "No active IPv4 network adapter was found."
            Return report
        End If

        Dim externalAddress As String = Nothing
        Try
            ' Any exception from the router query is stored in Diagnostic, and NatAssessment then
            ' stays "Unknown".
            externalAddress = Await UpnpPortMapper.GetExternalIPAddressAsync().ConfigureAwait(False)
        Catch ex As Exception
            report.Diagnostic = "Router UPnP query failed: " & ex.Message
        End Try

        If Not String.IsNullOrWhiteSpace(externalAddress) Then
            Dim parsed As IPAddress = Nothing
            ' Only a parseable IPv4 address is reported. IPv6 text or garbage goes to the
            ' invalid-address message.
            If IPAddress.TryParse(externalAddress, parsed) AndAlso parsed.AddressFamily = AddressFamily.InterNetwork Then
                report.RouterExternalAddress = parsed.ToString()
                report.PublicAddressSource = "Router UPnP IGD"
                If IsPrivateIPv4(parsed) OrElse IsCarrierGradeNatIPv4(parsed) Then
                    report.NatAssessment = "Double NAT or ISP CGNAT is likely"
                    report.Diagnostic = "The router-reported WAN address is private or carrier-grade NAT space. Direct inbound IPv4 may not be reachable."
                Else
                    report.NatAssessment = "Public IPv4 reported by router; NAT filtering type remains unknown"
                    report.Diagnostic = "A public WAN address is visible through UPnP. Inbound reachability still depends on router mapping and firewall rules."
                End If
            Else
                report.Diagnostic = "The router returned an invalid external IPv4 address."
            End If
        ElseIf report.Diagnostic.Length = 0 Then
            report.NatAssessment = "Unknown - no UPnP gateway response"
            report.Diagnostic = "No UPnP Internet Gateway was found. This does not prove that UPnP is disabled; the router may not expose IGD."
        End If

        Return report
    End Function

    ''' <summary>
    ''' Also returns true for 169.254.x.x link-local and 127.x.x.x loopback addresses, besides 10/8,
    ''' 172.16/12 and 192.168/16. Returns false for null or non-IPv4 input.
    ''' </summary>
    Public Shared Function IsPrivateIPv4(address As IPAddress) As Boolean
        If address Is Nothing OrElse address.AddressFamily <> AddressFamily.InterNetwork Then Return False
        Dim b As Byte() = address.GetAddressBytes()
        Return b(0) = 10 OrElse
               (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse
               (b(0) = 192 AndAlso b(1) = 168) OrElse
               (b(0) = 169 AndAlso b(1) = 254) OrElse
               b(0) = 127
    End Function

    Public Shared Function IsCarrierGradeNatIPv4(address As IPAddress) As Boolean
        If address Is Nothing OrElse address.AddressFamily <> AddressFamily.InterNetwork Then Return False
        Dim b As Byte() = address.GetAddressBytes()
        Return b(0) = 100 AndAlso b(1) >= 64 AndAlso b(1) <= 127
    End Function
End Class
