' Discovers a UPnP Internet Gateway on the local network and drives its WAN connection service
' over SOAP to read the external IPv4 address and to add or delete TCP port mappings. Reading the
' address and creating a mapping both start with SSDP discovery: one multicast search, the first
' reply's LOCATION, then a description download that yields the control URL and service type.
' SendSoapAsync posts each action to that URL, and its bounded reader feeds
' ExtractExternalAddress. No state is kept between calls, so removing a mapping needs the
' ControlUrl and ServiceType that creation returned.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Public NotInheritable Class UpnpPortMapper
    ''' <summary>
    ''' Every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The multicast group and port are used both in the HOST header and as the datagram
    ''' destination.
    ''' </summary>
    Private Const SsdpAddress As String = "239.255.255.250"
    Private Const SsdpPort As Integer = 1900

    ''' <summary>
    ''' Carries discovery output to the SOAP calls; GatewayAddress is the SSDP sender, later used to
    ''' pick the local address a mapping forwards to.
    ''' </summary>
    Private NotInheritable Class GatewayService
        Public Property ControlUrl As String
        Public Property ServiceType As String
        Public Property GatewayAddress As IPAddress
    End Class

    ''' <summary>
    ''' Returns the first usable IPv4 address that shares a subnet with the gateway on an up,
    ''' non-loopback interface that also lists the gateway as its default gateway; failing that, the
    ''' first same-subnet address on any interface; otherwise Nothing.
    ''' </summary>
    Private Shared Function GetLocalIPv4Address(ByVal gatewayAddress As IPAddress) As String
        If gatewayAddress Is Nothing OrElse gatewayAddress.AddressFamily <> AddressFamily.InterNetwork Then Return Nothing
        Dim fallbackAddress As String = Nothing

        For Each iface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If iface.OperationalStatus <> OperationalStatus.Up OrElse iface.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            Dim ipProps As IPInterfaceProperties = iface.GetIPProperties()
            Dim hasMatchingDefaultGateway As Boolean = ipProps.GatewayAddresses.Any(Function(item) item.Address.Equals(gatewayAddress))

            For Each unicast As UnicastIPAddressInformation In ipProps.UnicastAddresses
                ' Addresses without a mask cannot be subnet-tested, so they are skipped.
                If unicast.Address.AddressFamily <> AddressFamily.InterNetwork OrElse IPAddress.IsLoopback(unicast.Address) OrElse Not IsUsableLocalIPv4(unicast.Address) OrElse unicast.IPv4Mask Is Nothing Then Continue For
                If Not IsOnSameSubnet(unicast.Address, unicast.IPv4Mask, gatewayAddress) Then Continue For
                If hasMatchingDefaultGateway Then Return unicast.Address.ToString()
                If fallbackAddress Is Nothing Then fallbackAddress = unicast.Address.ToString()
            Next
        Next

        Return fallbackAddress
    End Function

    ''' <summary>
    ''' Rejects 0.x, 127.x, 169.254.x and every first byte of 224 or above, leaving unicast
    ''' addresses that are not loopback or auto-configured.
    ''' </summary>
    Private Shared Function IsUsableLocalIPv4(ByVal address As IPAddress) As Boolean
        If address Is Nothing OrElse address.AddressFamily <> AddressFamily.InterNetwork Then Return False
        Dim bytes As Byte() = address.GetAddressBytes()
        Return bytes(0) <> 0 AndAlso bytes(0) <> 127 AndAlso Not (bytes(0) = 169 AndAlso bytes(1) = 254) AndAlso bytes(0) < 224
    End Function

    Public Shared Function IsOnSameSubnet(ByVal localAddress As IPAddress, ByVal subnetMask As IPAddress, ByVal gatewayAddress As IPAddress) As Boolean
        If localAddress Is Nothing OrElse subnetMask Is Nothing OrElse gatewayAddress Is Nothing OrElse localAddress.AddressFamily <> AddressFamily.InterNetwork OrElse subnetMask.AddressFamily <> AddressFamily.InterNetwork OrElse gatewayAddress.AddressFamily <> AddressFamily.InterNetwork Then Return False
        Dim localBytes As Byte() = localAddress.GetAddressBytes()
        Dim maskBytes As Byte() = subnetMask.GetAddressBytes()
        Dim gatewayBytes As Byte() = gatewayAddress.GetAddressBytes()

        For index As Integer = 0 To 3
            If (localBytes(index) And maskBytes(index)) <> (gatewayBytes(index) And maskBytes(index)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive check that the URN is WANIPConnection or WANPPPConnection with a
    ''' numeric version from 1 to 10, e.g. "...WANIPConnection:2" passes while ":0" or ":2a" fails.
    ''' The type is placed unescaped into the SOAP envelope and header, so SendSoapAsync repeats
    ''' this check.
    ''' </summary>
    Private Shared Function IsSupportedGatewayServiceType(ByVal serviceType As String) As Boolean
        If String.IsNullOrWhiteSpace(serviceType) Then Return False
        Dim baseType As String = Nothing

        If serviceType.StartsWith("urn:schemas-upnp-org:service:WANIPConnection:", StringComparison.Ordinal) Then
            baseType = "urn:schemas-upnp-org:service:WANIPConnection:"
        ElseIf serviceType.StartsWith("urn:schemas-upnp-org:service:WANPPPConnection:", StringComparison.Ordinal) Then
            baseType = "urn:schemas-upnp-org:service:WANPPPConnection:"
        Else
            Return False
        End If

        Dim version As Integer
        Return Integer.TryParse(serviceType.Substring(baseType.Length), version) AndAlso version >= 1 AndAlso version <= 10
    End Function

    ''' <summary>
    ''' Matches 10/8, 172.16/12, 192.168/16 and link-local 169.254/16.
    ''' </summary>
    Private Shared Function IsPrivateOrLinkLocalIPv4(ByVal address As IPAddress) As Boolean
        If address Is Nothing OrElse address.AddressFamily <> AddressFamily.InterNetwork Then Return False
        Dim bytes As Byte() = address.GetAddressBytes()
        If bytes(0) = 10 Then Return True
        If bytes(0) = 172 AndAlso bytes(1) >= 16 AndAlso bytes(1) <= 31 Then Return True
        If bytes(0) = 192 AndAlso bytes(1) = 168 Then Return True
        Return bytes(0) = 169 AndAlso bytes(1) = 254
    End Function

    ''' <summary>
    ''' Ampersand is replaced first so the entities produced by later replacements are not escaped
    ''' again.
    ''' </summary>
    Private Shared Function SecurityElementEscape(ByVal value As String) As String
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    ''' <summary>
    ''' Shared by both XML parses: a DTD makes the reader throw, nothing external is resolved, and
    ''' documents over 1,048,576 characters fail.
    ''' </summary>
    Private Shared Function CreateSafeXmlSettings() As XmlReaderSettings
        Return New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = 1048576,
            .MaxCharactersFromEntities = 0
        }
    End Function

    ''' <summary>
    ''' Any limit or parse failure surfaces as an exception to the caller.
    ''' </summary>
    Private Shared Function LoadBoundedXml(ByVal stream As Stream) As XDocument
        Using reader As XmlReader = XmlReader.Create(stream, CreateSafeXmlSettings())
            Return XDocument.Load(reader)
        End Using
    End Function

    ''' <summary>
    ''' Returns the text of the first NewExternalIPAddress element in any namespace, or Nothing for
    ''' null, blank or missing input; malformed XML throws.
    ''' </summary>
    Private Shared Function ExtractExternalAddress(ByVal responseXml As String) As String
        If responseXml Is Nothing Then Return Nothing
        ' The length check precedes the blank check, so an oversized all-whitespace reply still
        ' throws.
        If responseXml.Length > 1048576 Then Throw New InvalidDataException("UPnP SOAP response exceeds the 1 MiB limit.")
        If String.IsNullOrWhiteSpace(responseXml) Then Return Nothing
        Dim xmlDoc As XDocument

        Using stringReader As New StringReader(responseXml)
            Using reader As XmlReader = XmlReader.Create(stringReader, CreateSafeXmlSettings())
                xmlDoc = XDocument.Load(reader)
            End Using
        End Using

        Dim node As XElement = xmlDoc.Descendants().FirstOrDefault(Function(item) item.Name.LocalName = "NewExternalIPAddress")
        If node Is Nothing Then Return Nothing
        Return node.Value
    End Function

    ''' <summary>
    ''' Returns Nothing when no gateway answers; discovery and SOAP exceptions propagate.
    ''' </summary>
    Public Shared Async Function GetExternalIPAddressAsync() As Task(Of String)
        Dim gatewayService As GatewayService = Await FindInternetGatewayAsync()
        If gatewayService Is Nothing Then Return Nothing
        Dim response As String = Await SendSoapAsync(gatewayService.ControlUrl, gatewayService.ServiceType, "GetExternalIPAddress", "<NewRemoteHost></NewRemoteHost>")
        Return ExtractExternalAddress(response)
    End Function

    ''' <summary>
    ''' Reports every failure through ErrorMessage instead of throwing. An external port of 0 means
    ''' "same as internal", so 8080 maps to 8080; the lease is limited to one minute through one
    ''' day.
    ''' </summary>
    Public Shared Async Function TryCreateTcpMappingAsync(ByVal internalPort As Integer, Optional ByVal externalPort As Integer = 0, Optional ByVal leaseSeconds As Integer = 3600) As Task(Of UpnpMappingResult)
        Dim result As New UpnpMappingResult()
        ' Input is validated before discovery, so bad arguments cause no network traffic.
        If internalPort < 1 OrElse internalPort > 65535 Then result.ErrorMessage = "Invalid internal TCP port." : Return result
        If externalPort = 0 Then externalPort = internalPort
        If externalPort < 1 OrElse externalPort > 65535 Then result.ErrorMessage = "Invalid external TCP port." : Return result
        If leaseSeconds < 60 OrElse leaseSeconds > 86400 Then result.ErrorMessage = "UPnP lease must be between 60 and 86400 seconds." : Return result

        Try
            Dim gatewayService As GatewayService = Await FindInternetGatewayAsync()
            If gatewayService Is Nothing Then result.ErrorMessage = "No UPnP Internet Gateway was discovered." : Return result
            ' The address is chosen relative to the SSDP sender, so the router is told to forward
            ' to the interface it can reach.
            Dim localAddress As String = GetLocalIPv4Address(gatewayService.GatewayAddress)
            If String.IsNullOrEmpty(localAddress) Then result.ErrorMessage = "Could not determine the local IPv4 address." : Return result

            Dim externalAddressXml As String = Await SendSoapAsync(gatewayService.ControlUrl, gatewayService.ServiceType, "GetExternalIPAddress", "<NewRemoteHost></NewRemoteHost>")
            ' Parsed before the mapping is added, so a reply that does not parse leaves no mapping.
            Dim externalAddress As String = ExtractExternalAddress(externalAddressXml)
            ' Ports and lease are formatted integers and cannot contain markup; only the local
            ' address goes through escaping.
            Dim args As String = "<NewRemoteHost></NewRemoteHost><NewExternalPort>" & externalPort.ToString() & "</NewExternalPort><NewProtocol>TCP</NewProtocol><NewInternalPort>" & internalPort.ToString() & "</NewInternalPort><NewInternalClient>" & SecurityElementEscape(localAddress) & "</NewInternalClient><NewEnabled>1</NewEnabled><NewPortMappingDescription>WELLEDEX Remote</NewPortMappingDescription><NewLeaseDuration>" & leaseSeconds.ToString() & "</NewLeaseDuration>"
            ' The reply body is discarded; success means SendSoapAsync returned without throwing,
            ' and an HTTP error status from the gateway surfaces as a WebException.
            Await SendSoapAsync(gatewayService.ControlUrl, gatewayService.ServiceType, "AddPortMapping", args)

            result.Success = True
            result.ExternalAddress = externalAddress
            result.ExternalPort = externalPort
            ' Returned so RemoveTcpMappingAsync can delete the mapping later without rediscovery.
            result.ControlUrl = gatewayService.ControlUrl
            result.ServiceType = gatewayService.ServiceType
        Catch ex As Exception
            result.ErrorMessage = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Throws ArgumentException on blank details or an out-of-range port; the protocol is always
    ''' TCP.
    ''' </summary>
    Public Shared Async Function RemoveTcpMappingAsync(ByVal controlUrl As String, ByVal serviceType As String, ByVal externalPort As Integer) As Task
        If String.IsNullOrWhiteSpace(controlUrl) OrElse String.IsNullOrWhiteSpace(serviceType) OrElse externalPort < 1 OrElse externalPort > 65535 Then Throw New ArgumentException("Invalid UPnP mapping details.")
        Await SendSoapAsync(controlUrl, serviceType, "DeletePortMapping", "<NewRemoteHost></NewRemoteHost><NewExternalPort>" & externalPort.ToString() & "</NewExternalPort><NewProtocol>TCP</NewProtocol>")
    End Function

    ''' <summary>
    ''' Returns Nothing on no reply within 2.5 seconds, no LOCATION header, a rejected location or
    ''' no supported service; a malformed URI, HTTP failure or bad XML throws instead.
    ''' </summary>
    Private Shared Async Function FindInternetGatewayAsync() As Task(Of GatewayService)
        ' MX 2 asks devices to answer within two seconds, inside the 2.5-second wait below.
        Dim searchMessage As String = "M-SEARCH * HTTP/1.1" & vbCrLf &
            "HOST: " & SsdpAddress & ":" & SsdpPort.ToString() & vbCrLf &
            "MAN: ""ssdp:discover""" & vbCrLf &
            "MX: 2" & vbCrLf &
            "ST: urn:schemas-upnp-org:device:InternetGatewayDevice:1" & vbCrLf & vbCrLf

        Using udpClient As New UdpClient()
            ' ReceiveTimeout affects only synchronous receives; the asynchronous wait is bounded
            ' by the Task.Delay race.
            udpClient.Client.ReceiveTimeout = 2500
            Dim searchBytes As Byte() = Encoding.ASCII.GetBytes(searchMessage)
            Await udpClient.SendAsync(searchBytes, searchBytes.Length, New IPEndPoint(IPAddress.Parse(SsdpAddress), SsdpPort))

            ' Only the first datagram is read, so replies from any other device are ignored.
            Dim receiveTask As Task(Of UdpReceiveResult) = udpClient.ReceiveAsync()
            Dim completedTask As Task = Await Task.WhenAny(receiveTask, Task.Delay(2500))
            If completedTask IsNot receiveTask Then
                ' Closing the socket ends the pending receive; awaiting it then observes the
                ' resulting exception so it does not go unobserved.
                udpClient.Close()
                Try
                    Await receiveTask
                Catch ex As ObjectDisposedException
                Catch ex As SocketException
                End Try
                Return Nothing
            End If

            Dim udpResult As UdpReceiveResult = Await receiveTask
            Dim response As String = Encoding.ASCII.GetString(udpResult.Buffer)
            ' Lines are split on CRLF and the header name is matched case-insensitively.
            Dim locationLine As String = response.Split(New String() {vbCrLf}, StringSplitOptions.None).FirstOrDefault(Function(line) line.StartsWith("LOCATION:", StringComparison.OrdinalIgnoreCase))
            If locationLine Is Nothing Then Return Nothing
            Dim locationUri As New Uri(locationLine.Substring("LOCATION:".Length).Trim())
            Dim locationAddress As IPAddress = Nothing
            If locationUri.Scheme <> Uri.UriSchemeHttp OrElse
               Not String.IsNullOrEmpty(locationUri.UserInfo) OrElse
               Not IPAddress.TryParse(locationUri.Host, locationAddress) OrElse
               Not locationAddress.Equals(udpResult.RemoteEndPoint.Address) OrElse
               Not IsPrivateOrLinkLocalIPv4(udpResult.RemoteEndPoint.Address) Then
                Return Nothing
            End If

            Dim request As HttpWebRequest = CType(WebRequest.Create(locationUri), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 4000
            ' With redirects off, the download stays on the URI just checked.
            request.AllowAutoRedirect = False

            ' Timeout governs only the synchronous calls, so the request runs on the thread pool.
            Using descriptionResponse As WebResponse = Await Task.Run(Function() request.GetResponse())
                Using stream As Stream = descriptionResponse.GetResponseStream()
                    Dim xmlDoc As XDocument = LoadBoundedXml(stream)
                    ' WANIPConnection is preferred anywhere in the document, with WANPPPConnection
                    ' as fallback; Contains is a loose match, so the strict version check follows.
                    Dim serviceTypeNode As XElement = xmlDoc.Descendants().FirstOrDefault(Function(element) element.Name.LocalName = "service" AndAlso element.Elements().Any(Function(child) child.Name.LocalName = "serviceType" AndAlso child.Value.Contains("WANIPConnection")))
                    If serviceTypeNode Is Nothing Then serviceTypeNode = xmlDoc.Descendants().FirstOrDefault(Function(element) element.Name.LocalName = "service" AndAlso element.Elements().Any(Function(child) child.Name.LocalName = "serviceType" AndAlso child.Value.Contains("WANPPPConnection")))
                    If serviceTypeNode Is Nothing Then Return Nothing
                    Dim serviceType As String = serviceTypeNode.Elements().First(Function(child) child.Name.LocalName = "serviceType").Value
                    If Not IsSupportedGatewayServiceType(serviceType) Then Return Nothing
                    ' First throws if the chosen service has no controlURL element.
                    Dim controlUrl As String = serviceTypeNode.Elements().First(Function(child) child.Name.LocalName = "controlURL").Value
                    Dim absoluteControlUri As New Uri(locationUri, controlUrl)
                    If absoluteControlUri.Scheme <> Uri.UriSchemeHttp OrElse
                       Not String.IsNullOrEmpty(absoluteControlUri.UserInfo) OrElse
                       Not String.Equals(absoluteControlUri.Host, locationUri.Host, StringComparison.OrdinalIgnoreCase) Then
                        Return Nothing
                    End If
                    Return New GatewayService() With {.ServiceType = serviceType, .ControlUrl = absoluteControlUri.AbsoluteUri, .GatewayAddress = udpResult.RemoteEndPoint.Address}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Posts one SOAP action and returns the response text. The checks are repeated here because
    ''' RemoveTcpMappingAsync passes caller-supplied values; action and arguments are inserted
    ''' verbatim.
    ''' </summary>
    Private Shared Async Function SendSoapAsync(ByVal controlUrl As String, ByVal serviceType As String, ByVal action As String, ByVal arguments As String) As Task(Of String)
        If Not IsSupportedGatewayServiceType(serviceType) Then Throw New ArgumentException("Unsupported UPnP gateway service type.")

        Dim controlUri As Uri = Nothing
        Dim controlAddress As IPAddress = Nothing
        ' OrElse short-circuits, so controlUri is only inspected after TryCreate succeeds;
        ' hostnames fail the IP parse and are rejected.
        If Not Uri.TryCreate(controlUrl, UriKind.Absolute, controlUri) OrElse
           controlUri.Scheme <> Uri.UriSchemeHttp OrElse
           Not String.IsNullOrEmpty(controlUri.UserInfo) OrElse
           Not IPAddress.TryParse(controlUri.Host, controlAddress) OrElse
           Not IsPrivateOrLinkLocalIPv4(controlAddress) Then
            Throw New ArgumentException("UPnP control endpoint must be a private local IPv4 address.")
        End If

        Dim soap As String = "<?xml version=""1.0""?>" &
            "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" &
            "<s:Body>" &
            "<u:" & action & " xmlns:u=""" & serviceType & """>" & arguments & "</u:" & action & ">" &
            "</s:Body>" &
            "</s:Envelope>"

        Dim request As HttpWebRequest = CType(WebRequest.Create(controlUrl), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=""utf-8"""
        ' The header value is the quoted "serviceType#action" pair that identifies the invoked
        ' action.
        request.Headers.Add("SOAPACTION", """" & serviceType & "#" & action & """")
        request.Timeout = 5000
        request.AllowAutoRedirect = False

        Dim body As Byte() = Encoding.UTF8.GetBytes(soap)
        ' Set from the UTF-8 byte count, not the character count, and before the request stream is
        ' opened.
        request.ContentLength = body.Length

        ' Timeout governs only the synchronous calls, so these run on the thread pool.
        Using stream As Stream = Await Task.Run(Function() request.GetRequestStream())
            ' Disposing the request stream finishes the body before GetResponse is called.
            Await stream.WriteAsync(body, 0, body.Length)
        End Using

        Using response As WebResponse = Await Task.Run(Function() request.GetResponse())
            Using stream As Stream = response.GetResponseStream()
                Return Await ReadBoundedResponseAsync(stream)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads in 4096-character chunks and throws once the text would pass 1,048,576 characters, the
    ''' same figure the XML reader enforces; a byte order mark overrides the UTF-8 default.
    ''' </summary>
    Private Shared Async Function ReadBoundedResponseAsync(ByVal stream As Stream) As Task(Of String)
        ' Leave the shared transport stream open so nested reader disposal cannot
        ' close the underlying response before ownership returns to the caller.
        Using reader As New StreamReader(stream, Encoding.UTF8, True, 4096, True)
            Dim output As New StringBuilder()
            Dim buffer(4095) As Char
            Do
                Dim read As Integer = Await reader.ReadAsync(buffer, 0, buffer.Length)
                If read = 0 Then Exit Do
                ' The check precedes the append: with 1,046,528 characters held and 4,096 more
                ' read, 1,050,624 exceeds the limit and nothing is added.
                If output.Length + read > 1048576 Then Throw New InvalidDataException("UPnP SOAP response exceeds the 1 MiB limit.")
                output.Append(buffer, 0, read)
            Loop
            Return output.ToString()
        End Using
    End Function

End Class
