' Keeps a per-user list of direct peer endpoints on disk, encrypted with Windows DPAPI, and
' defines a result record for UPnP port mapping. DirectPeerEndpointStore serializes the whole list
' to XML, protects it with DataProtectionScope.CurrentUser plus fixed entropy, and writes it
' through a temporary file; LoadAll reverses those steps and re-checks each entry.
' ValidateEndpoint is the shared gate for both directions, and it also normalizes host and pin in
' place, so saved and loaded entries come out trimmed and upper-cased. FindByRemoteID reads and
' decrypts the whole file on each call rather than caching.
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' XmlSerializer in the store uses the public parameterless constructor below, and property names
''' become XML element names, so renaming one leaves that field empty when older files load, which
''' then fails validation.
''' </summary>
<Serializable>
Public Class DirectPeerEndpoint

    ''' <summary>
    ''' Must be exactly nine ASCII digits, e.g. 123456789, and unique within the store under ordinal
    ''' comparison.
    ''' </summary>
    Public Property RemoteID As String

    Public Property Host As String

    Public Property Port As Integer

    ''' <summary>
    ''' Held as 64 hex characters of a SHA-256 digest; validation upper-cases it, so a lowercase pin
    ''' is stored in upper case.
    ''' </summary>
    Public Property CertificatePin As String

    Public Sub New()
    End Sub

    Public Sub New(remoteID As String, host As String, port As Integer, certificatePin As String)
        Me.RemoteID = remoteID
        Me.Host = host
        Me.Port = port
        Me.CertificatePin = certificatePin
    End Sub

End Class

Public NotInheritable Class DirectPeerEndpointStore

    ''' <summary>
    ''' Extra DPAPI entropy; Protect and Unprotect must use the same bytes, so changing this makes
    ''' existing store files undecryptable.
    ''' </summary>
    Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("ElleFen.DirectPeerDirectory.v1")

    Private Shared ReadOnly DirectoryPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ElleFen")

    ''' <summary>
    ''' Computed once at type initialization and relies on DirectoryPath already being set, which
    ''' holds because shared fields initialize in declaration order; moving this field above
    ''' DirectoryPath would pass Nothing to Path.Combine.
    ''' </summary>
    Private Shared ReadOnly StorePath As String = ResolveStorePath()

    Private Shared Function ResolveStorePath() As String
        ' When set, this variable replaces the default location; it is read once, when the type
        ' initializes.
        Dim testStorePath = Environment.GetEnvironmentVariable("ELLEFEN_TEST_PEER_STORE_PATH")
        If Not String.IsNullOrWhiteSpace(testStorePath) Then
            Return Path.GetFullPath(testStorePath)
        End If

        Return Path.Combine(DirectoryPath, "direct-peers.bin")
    End Function

    Private Sub New()
    End Sub

    Public Shared Function LoadAll() As List(Of DirectPeerEndpoint)
        If Not File.Exists(StorePath) Then
            Return New List(Of DirectPeerEndpoint)()
        End If

        Dim protectedBytes = File.ReadAllBytes(StorePath)
        ' Rejects empty files and anything over 1 MiB (1048576 bytes) before attempting
        ' decryption.
        If protectedBytes.Length = 0 OrElse protectedBytes.Length > 1048576 Then
            Throw New InvalidDataException("Peer directory file size is invalid.")
        End If

        ' Throws CryptographicException if the file was protected under another Windows user or
        ' with different entropy.
        Dim serialized = ProtectedData.Unprotect(protectedBytes, Entropy, DataProtectionScope.CurrentUser)
        Using input = New MemoryStream(serialized, False)
            Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(List(Of DirectPeerEndpoint)))
            ' Prohibiting DTDs and external resolution and capping document size keep XML parsing
            ' bounded.
            Dim settings = New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = 1048576
            }

            Using reader = XmlReader.Create(input, settings)
                Dim endpoints = CType(serializer.Deserialize(reader), List(Of DirectPeerEndpoint))
                If endpoints Is Nothing OrElse endpoints.Count > 1000 Then
                    Throw New InvalidDataException("Peer directory contains an invalid number of entries.")
                End If

                ' Validation also trims hosts and upper-cases pins on the returned objects.
                For Each endpoint In endpoints
                    ValidateEndpoint(endpoint)
                Next

                ' Duplicates are found by comparing distinct IDs with the total; e.g. three
                ' entries where two share an ID give 2 against 3 and throw.
                Dim distinctCount = endpoints.Select(Function(x) x.RemoteID).Distinct(StringComparer.Ordinal).Count()
                If distinctCount <> endpoints.Count Then
                    Throw New InvalidDataException("Peer directory contains duplicate Remote IDs.")
                End If

                Return endpoints
            End Using
        End Using
    End Function

    Public Shared Sub SaveAll(endpoints As IEnumerable(Of DirectPeerEndpoint))
        If endpoints Is Nothing Then
            Throw New ArgumentNullException(NameOf(endpoints))
        End If

        ' Materializing once keeps the checks and serialization on the same snapshot of a possibly
        ' lazy sequence.
        Dim endpointList = endpoints.ToList()
        If endpointList.Count > 1000 Then
            Throw New InvalidDataException("Peer directory limit is 1000 entries.")
        End If

        For Each endpoint In endpointList
            ValidateEndpoint(endpoint)
        Next

        Dim distinctCount = endpointList.Select(Function(x) x.RemoteID).Distinct(StringComparer.Ordinal).Count()
        If distinctCount <> endpointList.Count Then
            Throw New InvalidDataException("Each Remote ID must be unique.")
        End If

        ' Creates the parent folder, which for the default path is under local application data.
        Directory.CreateDirectory(Path.GetDirectoryName(StorePath))

        Dim serialized As Byte()
        Using output = New MemoryStream()
            Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(List(Of DirectPeerEndpoint)))
            serializer.Serialize(output, endpointList)
            serialized = output.ToArray()
        End Using

        Dim protectedBytes = ProtectedData.Protect(serialized, Entropy, DataProtectionScope.CurrentUser)
        ' A random GUID suffix keeps concurrent saves from sharing one temporary file.
        Dim temporaryPath = StorePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllBytes(temporaryPath, protectedBytes)
            ' File.Replace swaps the new contents into an existing file; File.Move handles the
            ' first save because Replace throws when the destination is missing.
            If File.Exists(StorePath) Then
                File.Replace(temporaryPath, StorePath, Nothing)
            Else
                File.Move(temporaryPath, StorePath)
            End If
        Finally
            ' After a successful replace or move the temporary file no longer exists, so this only
            ' removes leftovers from a failed write.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    Public Shared Function FindByRemoteID(remoteID As String) As DirectPeerEndpoint
        If String.IsNullOrWhiteSpace(remoteID) Then
            Return Nothing
        End If

        ' Trimming lets input such as " 123456789 " match a stored ID.
        Dim normalized = remoteID.Trim()
        Return LoadAll().FirstOrDefault(Function(x) String.Equals(x.RemoteID, normalized, StringComparison.Ordinal))
    End Function

    Public Shared Sub ValidateEndpoint(endpoint As DirectPeerEndpoint)
        If endpoint Is Nothing Then
            Throw New ArgumentNullException(NameOf(endpoint))
        End If

        ' The range check admits only ASCII 0-9, not other Unicode digits.
        If String.IsNullOrWhiteSpace(endpoint.RemoteID) OrElse endpoint.RemoteID.Length <> 9 OrElse endpoint.RemoteID.Any(Function(ch) ch < "0"c OrElse ch > "9"c) Then
            Throw New ArgumentException("Remote ID must contain exactly 9 digits.")
        End If

        ' Rejects whitespace, control characters and the listed separators; 253 is the maximum
        ' length of a DNS name.
        If String.IsNullOrWhiteSpace(endpoint.Host) OrElse endpoint.Host.Length > 253 OrElse endpoint.Host.Any(Function(ch) Char.IsWhiteSpace(ch) OrElse ch < "!"c OrElse ch = "|"c OrElse ch = "/"c OrElse ch = "\"c OrElse ch = "@"c) Then
            Throw New ArgumentException("Enter a valid host name or IP address.")
        End If

        Dim normalizedHost = endpoint.Host.Trim()
        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(normalizedHost, address) AndAlso Uri.CheckHostName(normalizedHost) <> UriHostNameType.Dns Then
            Throw New ArgumentException("Enter a valid DNS host name or IP address.")
        End If

        If endpoint.Port < 1 OrElse endpoint.Port > 65535 Then
            Throw New ArgumentOutOfRangeException(NameOf(endpoint.Port), "Port must be between 1 and 65535.")
        End If

        ' A null pin becomes empty and then fails the length check.
        Dim normalizedPin = If(endpoint.CertificatePin, String.Empty).Trim().ToUpperInvariant()
        If normalizedPin.Length <> 64 OrElse normalizedPin.Any(Function(ch) Not Uri.IsHexDigit(ch)) Then
            Throw New ArgumentException("Certificate pin must be 64 hexadecimal SHA-256 characters.")
        End If

        ' Writes normalized values back into the caller's object, so validation changes its input.
        endpoint.Host = endpoint.Host.Trim()
        endpoint.CertificatePin = normalizedPin
    End Sub

End Class

''' <summary>
''' Plain container for the outcome of a UPnP mapping attempt, with no logic of its own.
''' </summary>
Public Class UpnpMappingResult

    Public Property Success As Boolean

    Public Property ExternalAddress As String

    Public Property ExternalPort As Integer

    Public Property ControlUrl As String

    Public Property ServiceType As String

    Public Property ErrorMessage As String

End Class
