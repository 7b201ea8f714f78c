' Supplies a self-signed certificate with a private key for each nine-digit remote ID and reuses
' it across runs. GetOrCreate tries three sources in order: a protected PFX file under the user's
' local application data folder, then a matching valid certificate in the current user's personal
' store, then a newly generated RSA certificate. Certificates found in the store or newly
' generated are written through SaveProtectedIdentity. They are read back through
' LoadProtectedIdentity, and both methods bind the bytes to the current Windows user and the
' shared entropy. One shared lock serializes the whole lookup.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public NotInheritable Class DirectPeerCertificateStore
    ''' <summary>
    ''' Extra entropy mixed into every Protect and Unprotect call; changing it makes existing
    ''' identity files unreadable.
    ''' </summary>
    Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("ElleFen.DirectPeerIdentity.v1")
    Private Shared ReadOnly IdentityDirectory As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "ElleFen",
        "DirectPeerIdentity")
    ''' <summary>
    ''' Held for the whole of GetOrCreate, so file checks, store lookups and writes for all IDs run
    ''' one at a time within this process.
    ''' </summary>
    Private Shared ReadOnly IdentityLock As New Object()

    ''' <summary>
    ''' Private constructor, because the class exposes only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetOrCreate(remoteID As String) As X509Certificate2
        ' Accepts exactly nine ASCII digits. For example, "012345678" passes, while "12345678" or
        ' "01234567a" throws. This also keeps the ID usable as part of a file name.
        If String.IsNullOrWhiteSpace(remoteID) OrElse remoteID.Length <> 9 OrElse remoteID.Any(Function(ch) ch < "0"c OrElse ch > "9"c) Then
            Throw New ArgumentException("Remote ID must contain exactly 9 digits.", NameOf(remoteID))
        End If

        SyncLock IdentityLock
            Dim subject As String = "CN=ElleFen-" & remoteID
            Dim identityPath As String = Path.Combine(IdentityDirectory, remoteID & ".identity.bin")
            ' An existing file that fails validation throws here rather than falling through to
            ' the store or to regeneration.
            If File.Exists(identityPath) Then
                Return LoadProtectedIdentity(identityPath, subject)
            End If

            ' The store fallback returns a copy and also saves the certificate to the file, so
            ' later calls take the file path.
            Dim existing As X509Certificate2 = FindExistingStoreIdentity(subject)
            If existing IsNot Nothing Then
                Dim result As X509Certificate2
                Try
                    result = New X509Certificate2(existing)
                    Try
                        ' A failure to persist is swallowed, so the store certificate is still
                        ' returned.
                        SaveProtectedIdentity(identityPath, existing.Export(X509ContentType.Pfx, String.Empty))
                    Catch ex As Exception
                    End Try
                    Return result
                Finally
                    existing.Dispose()
                End Try
            End If

            Using rsa As RSA = RSA.Create()
                rsa.KeySize = 2048
                Dim request As New CertificateRequest(
                    subject,
                    rsa,
                    HashAlgorithmName.SHA256,
                    RSASignaturePadding.Pkcs1)

                ' Marks the certificate as an end entity, not a certificate authority, with the
                ' extension flagged critical.
                request.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, True))
                request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, True))

                Dim enhancedUsages As New OidCollection()
                ' The two enhanced usages are TLS server and client authentication, so the same
                ' certificate works on either side of a connection.
                enhancedUsages.Add(New Oid("1.3.6.1.5.5.7.3.1"))
                enhancedUsages.Add(New Oid("1.3.6.1.5.5.7.3.2"))
                request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(enhancedUsages, True))
                request.CertificateExtensions.Add(New X509SubjectKeyIdentifierExtension(request.PublicKey, False))

                ' Validity starts five minutes in the past to tolerate small clock differences
                ' between peers, and lasts five years.
                Dim generated As X509Certificate2 = request.CreateSelfSigned(
                    DateTimeOffset.UtcNow.AddMinutes(-5),
                    DateTimeOffset.UtcNow.AddYears(5))

                Try
                    If Not generated.HasPrivateKey Then
                        Throw New CryptographicException("Generated direct peer certificate has no private key.")
                    End If

                    ' Round-trips through the protected file, so the returned certificate carries
                    ' a key imported with PersistKeySet rather than the generated object's key.
                    Dim pfx As Byte() = generated.Export(X509ContentType.Pfx, String.Empty)
                    SaveProtectedIdentity(identityPath, pfx)
                    Return LoadProtectedIdentity(identityPath, subject)
                Finally
                    generated?.Dispose()
                End Try
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a copy of the first certificate with this subject that has a private key and is
    ''' currently valid; a CryptographicException from the store yields Nothing.
    ''' </summary>
    Private Shared Function FindExistingStoreIdentity(subject As String) As X509Certificate2
        Try
            Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)

                For Each certificate As X509Certificate2 In store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, subject, False)
                    If Not certificate.HasPrivateKey Then Continue For

                    If DateTime.UtcNow < certificate.NotBefore.ToUniversalTime() OrElse DateTime.UtcNow > certificate.NotAfter.ToUniversalTime() Then
                        Continue For
                    End If

                    Return New X509Certificate2(certificate)
                Next
            End Using
        Catch ex As CryptographicException
        End Try

        Return Nothing
    End Function

    Private Shared Function LoadProtectedIdentity(identityPath As String, expectedSubject As String) As X509Certificate2
        Dim protectedBytes As Byte() = File.ReadAllBytes(identityPath)
        ' Rejects empty files and files over 1 MiB before attempting to decrypt.
        If protectedBytes.Length = 0 OrElse protectedBytes.Length > (1024 * 1024) Then
            Throw New InvalidDataException("Direct peer identity file size is invalid.")
        End If

        Dim pfx As Byte() = ProtectedData.Unprotect(protectedBytes, Entropy, DataProtectionScope.CurrentUser)
        ' PersistKeySet keeps the imported private key in the user key set after this object is
        ' disposed.
        Dim certificate As New X509Certificate2(pfx, String.Empty, X509KeyStorageFlags.UserKeySet Or X509KeyStorageFlags.PersistKeySet)

        ' The subject comparison ignores case; the certificate must also have a private key and be
        ' inside its validity window.
        If Not certificate.HasPrivateKey OrElse
           Not String.Equals(certificate.Subject, expectedSubject, StringComparison.OrdinalIgnoreCase) OrElse
           DateTime.UtcNow < certificate.NotBefore.ToUniversalTime() OrElse
           DateTime.UtcNow > certificate.NotAfter.ToUniversalTime() Then

            certificate.Dispose()
            Throw New CryptographicException("Stored direct peer identity is invalid, expired, or does not match this Remote ID.")
        End If

        Return certificate
    End Function

    Private Shared Sub SaveProtectedIdentity(identityPath As String, pfx As Byte())
        If pfx Is Nothing OrElse pfx.Length = 0 OrElse pfx.Length > (1024 * 1024) Then
            Throw New CryptographicException("Generated direct peer identity has an invalid size.")
        End If

        Directory.CreateDirectory(IdentityDirectory)
        Dim protectedBytes As Byte() = ProtectedData.Protect(pfx, Entropy, DataProtectionScope.CurrentUser)
        ' Writes to a uniquely named temporary file first, then File.Replace or File.Move puts it
        ' in place, so the identity file is never half-written.
        Dim temporaryPath As String = identityPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllBytes(temporaryPath, protectedBytes)
            If File.Exists(identityPath) Then
                File.Replace(temporaryPath, identityPath, Nothing)
            Else
                File.Move(temporaryPath, identityPath)
            End If
        Finally
            ' Removes the temporary file if the write or the swap threw; after a successful swap
            ' it no longer exists.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    Public Shared Function GetSha256Pin(certificate As X509Certificate2) As String
        ' Delegates the pin computation entirely to DirectPeerTransport.
        Return DirectPeerTransport.GetSha256CertificatePin(certificate)
    End Function
End Class
