Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' LAN discovery, network diagnosis and UPnP mapping inside the network namespaces of
''' stubs/netns.sh, as tests/run.sh sets them up: this process in ellefen-app (10.77.0.2), the
''' LAN agent stand-in in ellefen-router (10.77.0.1). Each UPnP test starts its own gateway
''' stand-in there, so that it can choose the external address the router reports.
''' </summary>
Public Class NetworkDiscoveryTests

    ''' <summary>
    ''' The gateway stand-in in ellefen-router for one test. Its output lines name the mappings it
    ''' adds and deletes.
    ''' </summary>
    Private NotInheritable Class Gateway
        Implements IDisposable
        ''' <summary>
        ''' Filled from the process's asynchronous output reader while tests read it, so every
        ''' access takes its lock.
        ''' </summary>
        Private ReadOnly _output As New List(Of String)()
        Private ReadOnly _process As Process

        Public Sub New(externalAddress As String)
            ' Four levels up from the test output directory to the stubs project's build.
            Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin/Debug/net48/ElleFen.Stubs.exe"))
            ' ip netns exec runs mono with the gateway executable inside ellefen-router, passing
            ' the external address it is to report; output is redirected so its lines can be
            ' awaited.
            _process = New Process() With {.StartInfo = New ProcessStartInfo("ip", "netns exec ellefen-router mono """ & stubs & """ gateway " & externalAddress) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
            AddHandler _process.OutputDataReceived, Sub(sender, e)
                                                         SyncLock _output
                                                             ' A null Data marks the end of the stream and is not
                                                             ' kept.
                                                             If e.Data IsNot Nothing Then _output.Add(e.Data)
                                                         End SyncLock
                                                     End Sub
            _process.Start()
            ' Asynchronous reading can only begin after Start; the handler is attached before it,
            ' so no line is missed.
            _process.BeginOutputReadLine()
            ' Tests must not query the router before it listens; on a timeout the process is
            ' killed before the exception leaves the constructor.
            If Not Logged("listening") Then Dispose() : Throw New InvalidOperationException("The gateway stand-in did not start in ellefen-router.")
        End Sub

        ''' <summary>
        ''' Waits up to 15 s for an output line containing text.
        ''' </summary>
        Public Function Logged(text As String) As Boolean
            ' Every line since start stays in the list, so text logged before this call still
            ' counts; the result is False after 15000 ms without a match.
            Return SpinWait.SpinUntil(Function()
                                          SyncLock _output
                                              Return _output.Any(Function(line) line.Contains(text))
                                          End SyncLock
                                      End Function, 15000)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _process.HasExited Then _process.Kill()
            ' Waits for the exit so the next test's gateway does not start while this one still
            ' runs.
            _process.WaitForExit()
        End Sub
    End Class

    ''' <summary>
    ''' Discovery broadcasts and SSDP multicasts, so nothing here runs outside the namespace.
    ''' </summary>
    Public Sub New()
        ' IPv4, non-loopback unicast addresses of every adapter in this process's namespace.
        Dim addresses As String() = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().SelectMany(Function(adapter) adapter.GetIPProperties().UnicastAddresses).Select(Function(unicast) unicast.Address).Where(Function(address) address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(address)).Select(Function(address) address.ToString()).ToArray()
        If Not addresses.SequenceEqual({"10.77.0.2"}) Then Throw New InvalidOperationException("Needs the ellefen-app network namespace with the agent in ellefen-router: run tests/run.sh (IPv4 here: " & String.Join(", ", addresses) & ").")
    End Sub

    <Fact>
    Public Async Function DiscoverLanListsTheAgentsMachineNameAndAddress() As Task
        ' Exactly one agent must answer, and it reports this host's machine name from 10.77.0.1.
        Dim agent As DiscoveredPeer = Assert.Single(Await PeerDiscovery.DiscoverLanAgentsAsync())
        Assert.Equal(Environment.MachineName, agent.MachineName)
        Assert.Equal("10.77.0.1", agent.Address.ToString())
    End Function

    <Fact>
    Public Async Function RepliesWithBadPrefixVersionOrNameAreIgnoredAndTheFirstValidReplyWins() As Task
        Using responder As New UdpClient(New IPEndPoint(IPAddress.Any, 45872))
            Dim answering As Task = Task.Run(Sub()
                                                 Dim requester As IPEndPoint = Nothing
                                                 ' Blocks for the first request and takes its
                                                 ' sender's endpoint, which every reply below goes
                                                 ' to.
                                                 responder.Receive(requester)
                                                 ' In order: a wrong prefix, a version field of 2, a
                                                 ' name with a tab, then two valid replies; only the
                                                 ' one named first may be listed for 10.77.0.2.
                                                 For Each reply As String In {"WELLEDEX_REMOTE_AGENT_V2|prefix|1", "WELLEDEX_REMOTE_AGENT_V1|version|2", "WELLEDEX_REMOTE_AGENT_V1|con" & vbTab & "trol|1", "WELLEDEX_REMOTE_AGENT_V1|first|1", "WELLEDEX_REMOTE_AGENT_V1|second|1"}
                                                     responder.Send(Encoding.UTF8.GetBytes(reply), Encoding.UTF8.GetByteCount(reply), requester)
                                                 Next
                                             End Sub)
            Dim peers As List(Of DiscoveredPeer) = Await PeerDiscovery.DiscoverLanAgentsAsync()
            ' Surfaces any failure of the responder task.
            Await answering
            Assert.Equal({"10.77.0.1 " & Environment.MachineName, "10.77.0.2 first"}, peers.Select(Function(peer) peer.Address.ToString() & " " & peer.MachineName).OrderBy(Function(text) text))
        End Using
    End Function

    <Fact>
    Public Async Function NetworkDiagnosisReportsAdapterGatewayAndPublicRouterAddress() As Task
        Using New Gateway("203.0.113.7")
            Dim report As NetworkEnvironmentReport = Await NetworkEnvironment.InspectAsync()
            Assert.Equal({"10.77.0.2"}, report.LocalIPv4Addresses)
            Assert.Equal({"10.77.0.1"}, report.DefaultGateways)
            Assert.Equal("203.0.113.7", report.RouterExternalAddress)
            Assert.Equal("Router UPnP IGD", report.PublicAddressSource)
            Assert.Equal("Public IPv4 reported by router; NAT filtering type remains unknown", report.NatAssessment)
        End Using
    End Function

    <Fact>
    Public Async Function NetworkDiagnosisCallsAPrivateRouterAddressDoubleNat() As Task
        Using New Gateway("192.168.1.20")
            Dim report As NetworkEnvironmentReport = Await NetworkEnvironment.InspectAsync()
            Assert.Equal("192.168.1.20", report.RouterExternalAddress)
            Assert.Equal("Double NAT or ISP CGNAT is likely", report.NatAssessment)
        End Using
    End Function

    <Fact>
    Public Async Function NetworkDiagnosisWithoutAGatewaySaysSo() As Task
        ' No gateway is started, so no UPnP answer arrives and the external address stays Nothing.
        Dim report As NetworkEnvironmentReport = Await NetworkEnvironment.InspectAsync()
        Assert.Null(report.RouterExternalAddress)
        Assert.Equal("Unknown - no UPnP gateway response", report.NatAssessment)
    End Function

    <Fact>
    Public Async Function TcpMappingIsHeldByTheRouterUntilRemoved() As Task
        Using gateway As New Gateway("203.0.113.7")
            Dim mapping As UpnpMappingResult = Await UpnpPortMapper.TryCreateTcpMappingAsync(39501)
            Assert.True(mapping.Success, mapping.ErrorMessage)
            ' The external port equals the requested internal port 39501, at the address the
            ' gateway reports.
            Assert.Equal("203.0.113.7:39501", mapping.ExternalAddress & ":" & mapping.ExternalPort.ToString())
            ' The gateway logs the internal client as this namespace's 10.77.0.2.
            Assert.True(gateway.Logged("gateway mapping added TCP 39501 -> 10.77.0.2:39501"))

            ' Removal needs the control URL and service type the creation returned.
            Await UpnpPortMapper.RemoveTcpMappingAsync(mapping.ControlUrl, mapping.ServiceType, mapping.ExternalPort)
            Assert.True(gateway.Logged("gateway mapping deleted TCP 39501"))
            ' The router refuses to delete it again (UPnP fault 714), and removal passes that on.
            Await Assert.ThrowsAsync(Of WebException)(Function() UpnpPortMapper.RemoveTcpMappingAsync(mapping.ControlUrl, mapping.ServiceType, 39501))
        End Using
    End Function

    <Fact>
    Public Async Function MappingRequestsOnlyGoToWanConnectionServicesOnPrivateAddresses() As Task
        ' No gateway runs in this test, so each refusal comes from the arguments alone: version
        ' 2.0 of WANIPConnection and Layer3Forwarding both fail the service check.
        Dim unsupported As ArgumentException = Await Assert.ThrowsAsync(Of ArgumentException)(Function() UpnpPortMapper.RemoveTcpMappingAsync("http://10.77.0.1:5000/ctl/IPConn", "urn:schemas-upnp-org:service:WANIPConnection:2.0", 39501))
        Assert.Equal("Unsupported UPnP gateway service type.", unsupported.Message)
        unsupported = Await Assert.ThrowsAsync(Of ArgumentException)(Function() UpnpPortMapper.RemoveTcpMappingAsync("http://10.77.0.1:5000/ctl/IPConn", "urn:schemas-upnp-org:service:Layer3Forwarding:1", 39501))
        Assert.Equal("Unsupported UPnP gateway service type.", unsupported.Message)
        ' This service type passes, so the public control host reaches the separate host check.
        Dim publicHost As ArgumentException = Await Assert.ThrowsAsync(Of ArgumentException)(Function() UpnpPortMapper.RemoveTcpMappingAsync("http://203.0.113.7:5000/ctl/IPConn", "urn:schemas-upnp-org:service:WANPPPConnection:1", 39501))
        Assert.Equal("UPnP control endpoint must be a private local IPv4 address.", publicHost.Message)
    End Function

    <Fact>
    Public Async Function MappingRequestsOutsideThePortAndLeaseRangesAreRefusedWithoutARouter() As Task
        ' Port 0 is refused first; then 59 in the third argument is one under the 60 the message
        ' names.
        Assert.Equal("Invalid internal TCP port.", (Await UpnpPortMapper.TryCreateTcpMappingAsync(0)).ErrorMessage)
        Assert.Equal("UPnP lease must be between 60 and 86400 seconds.", (Await UpnpPortMapper.TryCreateTcpMappingAsync(39501, 0, 59)).ErrorMessage)
    End Function

    <Fact>
    Public Sub SameSubnetComparesTheMaskedAddresses()
        Assert.False(UpnpPortMapper.IsOnSameSubnet(IPAddress.Parse("10.77.1.2"), IPAddress.Parse("255.255.255.0"), IPAddress.Parse("10.77.0.1")))
        Assert.True(UpnpPortMapper.IsOnSameSubnet(IPAddress.Parse("10.77.1.2"), IPAddress.Parse("255.255.0.0"), IPAddress.Parse("10.77.0.1")))
    End Sub

    <Fact>
    Public Sub DiscoverLanInSettingsFillsHostWithTheFoundAgent()
        UiThread.Run(Sub(host)
                         Using settings As New frmDirectPeerSettings()
                             settings.Show(host)
                             ' The form holds one combo box, which lists what Discover LAN finds.
                             Dim found As ComboBox = settings.Controls.OfType(Of ComboBox)().Single()
                             settings.Controls.OfType(Of Button)().Single(Function(button) button.Text = "Discover LAN").PerformClick()
                             ' The list fills later, so it is polled for up to 8 s.
                             Assert.True(UiThread.WaitFor(Function() found.Items.Count > 0, 8000), "No agent listed.")
                             ' Items read as the machine name, two spaces, a bar, two spaces and
                             ' the address.
                             Assert.Equal(Environment.MachineName & "  |  10.77.0.1", found.Items(0))
                             ' The text box follows its caption label.
                             Assert.Equal("10.77.0.1", settings.Controls.Cast(Of Control)().SkipWhile(Function(control) control.Text <> "Host name / Public IP").ElementAt(1).Text)
                         End Using
                         host.Close()
                     End Sub)
    End Sub

End Class
