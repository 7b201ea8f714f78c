' Stand-in for the router's UPnP Internet Gateway Device that UpnpPortMapper talks to. It answers
' an SSDP M-SEARCH for InternetGatewayDevice:1 on 239.255.255.250:1900 with a LOCATION on its
' own address, serves the device description there, and runs the WANIPConnection:1 control
' (GetExternalIPAddress, AddPortMapping, DeletePortMapping) over a real TCP mapping table. The
' external address is given on the command line, so a run can make it public or private. SSDP
' is multicast, so it runs only inside the run's network namespace (netns.sh).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq

Public Class UpnpGateway
    Private Const ServiceType As String = "urn:schemas-upnp-org:service:WANIPConnection:1"
    Private Const ControlPath As String = "/ctl/IPConn"
    Private ReadOnly _externalAddress As String
    Private ReadOnly _httpPort As Integer
    ''' <summary>
    ''' TCP external port to "internal client:internal port".
    ''' </summary>
    Private ReadOnly _mappings As New Dictionary(Of Integer, String)()

    Public Sub New(externalAddress As String, httpPort As Integer)
        _externalAddress = externalAddress
        _httpPort = httpPort
    End Sub

    ''' <summary>
    ''' Serves HTTP on its own thread and SSDP on this one until the process ends.
    ''' </summary>
    Public Sub Run()
        Dim http As New HttpListener()
        http.Prefixes.Add("http://*:" & _httpPort.ToString() & "/")
        http.Start()
        Dim httpThread As New Threading.Thread(Sub() ServeHttp(http)) With {.IsBackground = True}
        httpThread.Start()

        Using udp As New UdpClient()
            udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            udp.Client.Bind(New IPEndPoint(IPAddress.Any, 1900))
            ' The group is joined on the interface the multicast route names (netns.sh adds it).
            udp.JoinMulticastGroup(IPAddress.Parse("239.255.255.250"))
            Console.WriteLine("gateway " & _externalAddress & " listening on SSDP 1900, HTTP " & _httpPort.ToString())
            Do
                Dim sender As IPEndPoint = Nothing
                Dim search As String = Encoding.ASCII.GetString(udp.Receive(sender))
                If Not search.StartsWith("M-SEARCH", StringComparison.Ordinal) OrElse Not search.Contains("urn:schemas-upnp-org:device:InternetGatewayDevice:1") Then Continue Do
                Dim answer As Byte() = Encoding.ASCII.GetBytes(
                    "HTTP/1.1 200 OK" & vbCrLf &
                    "CACHE-CONTROL: max-age=120" & vbCrLf &
                    "EXT:" & vbCrLf &
                    "LOCATION: http://" & AddressFacing(sender).ToString() & ":" & _httpPort.ToString() & "/rootDesc.xml" & vbCrLf &
                    "ST: urn:schemas-upnp-org:device:InternetGatewayDevice:1" & vbCrLf &
                    "USN: uuid:ellefen-gateway::urn:schemas-upnp-org:device:InternetGatewayDevice:1" & vbCrLf & vbCrLf)
                udp.Send(answer, answer.Length, sender)
                Console.WriteLine("gateway answered M-SEARCH from " & sender.ToString())
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' The address this host sends from towards the searcher, which is what the client requires
    ''' LOCATION to name.
    ''' </summary>
    Private Shared Function AddressFacing(remote As IPEndPoint) As IPAddress
        Using probe As New UdpClient()
            probe.Connect(remote)
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Address
        End Using
    End Function

    Private Sub ServeHttp(http As HttpListener)
        Do
            Dim context As HttpListenerContext = http.GetContext()
            Dim status As Integer = 200
            Dim body As String
            If context.Request.HttpMethod = "GET" AndAlso context.Request.Url.AbsolutePath = "/rootDesc.xml" Then
                body = Description()
            ElseIf context.Request.HttpMethod = "POST" AndAlso context.Request.Url.AbsolutePath = ControlPath Then
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    body = Control(reader.ReadToEnd(), status)
                End Using
            Else
                status = 404
                body = ""
            End If
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentType = "text/xml; charset=""utf-8"""
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Shared Function Description() As String
        Return "<?xml version=""1.0""?><root xmlns=""urn:schemas-upnp-org:device-1-0""><specVersion><major>1</major><minor>0</minor></specVersion>" &
            "<device><deviceType>urn:schemas-upnp-org:device:InternetGatewayDevice:1</deviceType><friendlyName>ElleFen test gateway</friendlyName><UDN>uuid:ellefen-gateway</UDN><deviceList>" &
            "<device><deviceType>urn:schemas-upnp-org:device:WANDevice:1</deviceType><deviceList>" &
            "<device><deviceType>urn:schemas-upnp-org:device:WANConnectionDevice:1</deviceType><serviceList>" &
            "<service><serviceType>" & ServiceType & "</serviceType><serviceId>urn:upnp-org:serviceId:WANIPConn1</serviceId>" &
            "<controlURL>" & ControlPath & "</controlURL><eventSubURL>/evt/IPConn</eventSubURL><SCPDURL>/WANIPCn.xml</SCPDURL></service>" &
            "</serviceList></device></deviceList></device></deviceList></device></root>"
    End Function

    ''' <summary>
    ''' Runs one SOAP action. Errors come back as a UPnP fault with HTTP 500, as a router sends
    ''' them: 718 for an external port held by another client, 714 for deleting a mapping that is
    ''' not there, 401 for any other action.
    ''' </summary>
    Private Function Control(soap As String, ByRef status As Integer) As String
        Dim action As XElement = XDocument.Parse(soap).Descendants().First(Function(element) element.Name.LocalName = "Body").Elements().First()
        Dim argument = Function(name As String) action.Elements().Where(Function(element) element.Name.LocalName = name).Select(Function(element) element.Value.Trim()).FirstOrDefault()
        Dim result As String = ""

        SyncLock _mappings
            Select Case action.Name.LocalName
                Case "GetExternalIPAddress"
                    result = "<NewExternalIPAddress>" & _externalAddress & "</NewExternalIPAddress>"
                Case "AddPortMapping"
                    Dim externalPort As Integer = CInt(argument("NewExternalPort"))
                    Dim target As String = argument("NewInternalClient") & ":" & argument("NewInternalPort")
                    If argument("NewProtocol") <> "TCP" Then Return Fault(status, 401, "Invalid Action")
                    If _mappings.ContainsKey(externalPort) AndAlso Not _mappings(externalPort).StartsWith(argument("NewInternalClient") & ":") Then Return Fault(status, 718, "ConflictInMappingEntry")
                    _mappings(externalPort) = target
                    Console.WriteLine("gateway mapping added TCP " & externalPort.ToString() & " -> " & target)
                Case "DeletePortMapping"
                    Dim externalPort As Integer = CInt(argument("NewExternalPort"))
                    If argument("NewProtocol") <> "TCP" OrElse Not _mappings.Remove(externalPort) Then Return Fault(status, 714, "NoSuchEntryInArray")
                    Console.WriteLine("gateway mapping deleted TCP " & externalPort.ToString())
                Case Else
                    Return Fault(status, 401, "Invalid Action")
            End Select
        End SyncLock

        Return "<?xml version=""1.0""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><s:Body>" &
            "<u:" & action.Name.LocalName & "Response xmlns:u=""" & ServiceType & """>" & result & "</u:" & action.Name.LocalName & "Response></s:Body></s:Envelope>"
    End Function

    Private Shared Function Fault(ByRef status As Integer, code As Integer, text As String) As String
        status = 500
        Console.WriteLine("gateway fault " & code.ToString() & " " & text)
        Return "<?xml version=""1.0""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><s:Body><s:Fault>" &
            "<faultcode>s:Client</faultcode><faultstring>UPnPError</faultstring><detail><UPnPError xmlns=""urn:schemas-upnp-org:control-1-0"">" &
            "<errorCode>" & code.ToString() & "</errorCode><errorDescription>" & text & "</errorDescription></UPnPError></detail></s:Fault></s:Body></s:Envelope>"
    End Function
End Class
