' Stand-in for a discovery agent on another machine of the LAN, the one
' PeerDiscovery.DiscoverLanAgentsAsync broadcasts for. It listens on UDP 45872 and answers each
' "WELLEDEX_REMOTE_DISCOVER_V1" datagram from that same port with
' "WELLEDEX_REMOTE_AGENT_V1|<machine name>|1". The requests are broadcasts, so it runs only
' inside the run's network namespace (netns.sh), never on the machine's own network.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class LanAgent
    Private Const DiscoveryPort As Integer = 45872
    Private ReadOnly _machineName As String

    Public Sub New(machineName As String)
        _machineName = machineName
    End Sub

    ''' <summary>
    ''' Answers requests until the process ends. Any other datagram gets no answer.
    ''' </summary>
    Public Sub Run()
        Dim answer As Byte() = Encoding.UTF8.GetBytes("WELLEDEX_REMOTE_AGENT_V1|" & _machineName & "|1")
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Any, DiscoveryPort))
            Console.WriteLine("agent " & _machineName & " listening on UDP " & DiscoveryPort.ToString())
            Do
                Dim sender As IPEndPoint = Nothing
                Dim request As Byte() = udp.Receive(sender)
                If Encoding.ASCII.GetString(request) <> "WELLEDEX_REMOTE_DISCOVER_V1" Then Continue Do
                udp.Send(answer, answer.Length, sender)
                Console.WriteLine("agent answered " & sender.ToString())
            Loop
        End Using
    End Sub
End Class
