' Stand-in for System.Security.Cryptography.X509Certificates.CertificateRequest (System.Core on
' .NET Framework 4.7.2+), which Mono lacks (its own copy throws PlatformNotSupportedException).
' Compiled into the program only off Windows. Builds a real self-signed RSA certificate with the
' requested extensions through Mono.Security (X509CertificateBuilder, PKCS12) and returns it with
' its private key, loaded from a PKCS#12 that Mono can read and exported as that same PKCS#12.
Imports System.Collections.ObjectModel
Imports Mono.Security
Imports MonoX509 = Mono.Security.X509

Namespace Global.System.Security.Cryptography.X509Certificates

    Public NotInheritable Class CertificateRequest
        Private ReadOnly _subject As String
        Private ReadOnly _key As RSA
        Private ReadOnly _hashName As String

        Public ReadOnly Property CertificateExtensions As New Collection(Of X509Extension)()

        ''' <summary>
        ''' SubjectPublicKeyInfo parts of the key: rsaEncryption OID, NULL parameters and the DER
        ''' RSAPublicKey, as X509SubjectKeyIdentifierExtension hashes it.
        ''' </summary>
        Public ReadOnly Property PublicKey As PublicKey

        Public Sub New(subjectName As String, key As RSA, hashAlgorithm As HashAlgorithmName, padding As RSASignaturePadding)
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            If padding <> RSASignaturePadding.Pkcs1 Then Throw New PlatformNotSupportedException("Only PKCS#1 v1.5 signatures are supported.")
            _subject = subjectName
            _key = key
            _hashName = hashAlgorithm.Name
            Dim parameters = key.ExportParameters(False)
            Dim rsaPublicKey As New ASN1(&H30)
            rsaPublicKey.Add(ASN1Convert.FromUnsignedBigInteger(parameters.Modulus))
            rsaPublicKey.Add(ASN1Convert.FromUnsignedBigInteger(parameters.Exponent))
            PublicKey = New PublicKey(New Oid("1.2.840.113549.1.1.1"), New AsnEncodedData(New Byte() {5, 0}), New AsnEncodedData(rsaPublicKey.GetBytes()))
        End Sub

        ''' <summary>
        ''' Signs the certificate with the request's own key and returns it with that private key.
        ''' </summary>
        Public Function CreateSelfSigned(notBefore As DateTimeOffset, notAfter As DateTimeOffset) As X509Certificate2
            Dim builder As New MonoX509.X509CertificateBuilder(3)
            ' Random positive serial; Mono writes the array reversed, so both ends stay in 1..127
            ' to keep the DER INTEGER minimal and positive.
            Dim serial(15) As Byte
            Using random = RandomNumberGenerator.Create()
                random.GetBytes(serial)
            End Using
            serial(0) = CByte((serial(0) And &H7F) Or 1)
            serial(15) = CByte((serial(15) And &H7F) Or 1)
            builder.SerialNumber = serial
            builder.IssuerName = _subject
            builder.SubjectName = _subject
            builder.NotBefore = notBefore.UtcDateTime
            builder.NotAfter = notAfter.UtcDateTime
            builder.SubjectPublicKey = _key
            builder.Hash = _hashName
            For Each extension In CertificateExtensions
                Dim encoded As New ASN1(&H30)
                encoded.Add(ASN1Convert.FromOid(extension.Oid.Value))
                If extension.Critical Then encoded.Add(New ASN1(&H1, New Byte() {&HFF}))
                encoded.Add(New ASN1(&H4, extension.RawData))
                builder.Extensions.Add(New MonoX509.X509Extension(encoded))
            Next

            ' Mono's PKCS12 protects bags with 3DES/SHA1, which Mono reads back. The shared
            ' localKeyId ties the key to the certificate.
            Dim pfx As New MonoX509.PKCS12()
            pfx.Password = String.Empty
            Dim attributes As New Hashtable()
            attributes.Add(MonoX509.PKCS9.localKeyId, New ArrayList() From {New Byte() {1, 0, 0, 0}})
            pfx.AddCertificate(New MonoX509.X509Certificate(builder.Sign(_key)), attributes)
            pfx.AddPkcs8ShroudedKeyBag(New MinimalRsa(_key), attributes)
            Return New GeneratedCertificate(pfx.GetBytes())
        End Function

        ''' <summary>
        ''' Exports, for a PFX without a password, the PKCS#12 it was loaded from. Mono's own export
        ''' writes the key numbers padded (see MinimalRsa), so about 1 in 70 exports lose the key on
        ''' reload.
        ''' </summary>
        Private NotInheritable Class GeneratedCertificate
            Inherits X509Certificate2
            Private ReadOnly _pfx As Byte()

            Public Sub New(pfx As Byte())
                MyBase.New(pfx, String.Empty, X509KeyStorageFlags.Exportable)
                _pfx = pfx
            End Sub

            Public Overrides Function Export(contentType As X509ContentType, password As String) As Byte()
                If contentType = X509ContentType.Pfx AndAlso String.IsNullOrEmpty(password) Then Return CType(_pfx.Clone(), Byte())
                Return MyBase.Export(contentType, password)
            End Function
        End Class

        ''' <summary>
        ''' Gives PKCS8 the key's numbers without the leading zero bytes that Mono pads them with:
        ''' a padded INTEGER is not DER, and Mono's PKCS#12 reader then drops the key.
        ''' </summary>
        Private NotInheritable Class MinimalRsa
            Inherits RSA
            Private ReadOnly _key As RSA

            Public Sub New(key As RSA)
                _key = key
            End Sub

            Public Overrides Function ExportParameters(includePrivateParameters As Boolean) As RSAParameters
                Dim parameters = _key.ExportParameters(includePrivateParameters)
                parameters.D = WithoutLeadingZeros(parameters.D)
                parameters.P = WithoutLeadingZeros(parameters.P)
                parameters.Q = WithoutLeadingZeros(parameters.Q)
                parameters.DP = WithoutLeadingZeros(parameters.DP)
                parameters.DQ = WithoutLeadingZeros(parameters.DQ)
                parameters.InverseQ = WithoutLeadingZeros(parameters.InverseQ)
                Return parameters
            End Function

            Public Overrides Sub ImportParameters(parameters As RSAParameters)
                Throw New NotSupportedException()
            End Sub

            Private Shared Function WithoutLeadingZeros(value As Byte()) As Byte()
                If value Is Nothing Then Return Nothing
                Dim start = 0
                While start < value.Length - 1 AndAlso value(start) = 0
                    start += 1
                End While
                Return value.Skip(start).ToArray()
            End Function
        End Class
    End Class

End Namespace
