' Entry point of the stand-in servers (see RelayServer, LanAgent, UpnpGateway). One argument
' chooses which one runs:
'   relay [host] [port]           relay server, default 127.0.0.1 9000
'   agent [machine name]          LAN discovery agent on UDP 45872 (inside netns.sh's router namespace)
'   gateway <external IPv4> [port] UPnP gateway, SSDP on 1900 and HTTP on port (default 5000)
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim mode As String = If(args.Length > 0, args(0), "relay")
        Select Case mode
            Case "relay"
                Dim server As New RelayServer(If(args.Length > 2, CInt(args(2)), 9000), If(args.Length > 1, args(1), "127.0.0.1"))
                server.Start()
                Console.WriteLine("relay listening on " & If(args.Length > 1, args(1), "127.0.0.1") & ":" & server.Port.ToString())
                Thread.Sleep(Timeout.Infinite)
            Case "agent"
                Call New LanAgent(If(args.Length > 1, args(1), Environment.MachineName)).Run()
            Case "gateway"
                If args.Length < 2 Then
                    Console.Error.WriteLine("gateway needs the external IPv4 address it reports")
                    Environment.Exit(2)
                End If
                Call New UpnpGateway(args(1), If(args.Length > 2, CInt(args(2)), 5000)).Run()
            Case Else
                Console.Error.WriteLine("usage: ElleFen.Stubs.exe relay [host] [port] | agent [machine name] | gateway <external IPv4> [http port]")
                Environment.Exit(2)
        End Select
    End Sub
End Module
