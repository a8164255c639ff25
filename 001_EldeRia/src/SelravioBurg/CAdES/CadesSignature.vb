' Produces CMS/PKCS#7 signed data over a byte array or a file's bytes, with the content either
' embedded or detached, and can add an RFC 3161 timestamp token to the signer.
' ApplyDigitalSignature sends the work to SignMsg, or to SignMsgTSA when TimeStamping.ServerUrl is
' set. SignMsgTSA signs through SignMsg, hashes the signer's signature value, gets a token over
' HTTP through GetTimestampToken and GetTSAResponse, and stores that token in the signer's
' unsigned attributes. SignMsg either goes straight to a BouncyCastle generator or tries .NET
' SignedCms first and falls back to BouncyCastle. TimeStampExistingPKCS7_CMS adds a token built
' from a PFX to already signed data. Failures come back as an empty array with the reason in the
' ByRef LastError, not as exceptions, and the PIN passes through shared fields of
' DigitalCertificate.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Crypto.Digests
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Utilities
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Store
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Asn1.Ess
Imports Org.BouncyCastle.Asn1.Cmp
Imports Org.BouncyCastle.Asn1.Esf
Imports Org.BouncyCastle.Asn1.Oiw
Imports Org.BouncyCastle.Asn1.Cms
Imports Org.BouncyCastle.Asn1
Imports EldeRia.SelravioBurg.Certificates

Namespace SelravioBurg.CAdES

#Region "CadesSignature"
    ''' <summary>
    ''' CadesSignature --> For digitally signing PDF documents
    ''' </summary>
    ''' <remarks></remarks>

    <Serializable()> _
    Public Class CadesSignature
        ' constants
        Private Const _SHA1_ As String = "sha1"
        ''' <summary>
        ''' Friendly names passed to New Oid(String), which resolves them to the dotted identifier
        ''' that both signing paths use as the digest algorithm.
        ''' </summary>
        Private Const _SHA256_ As String = "sha256"
        Private Const _SHA384_ As String = "sha384"
        Private Const _SHA512_ As String = "sha512"
        Private Const _MD5_ As String = "md5"
        ''' <summary>
        ''' Attribute type under which the parsed timestamp token is placed in the signer's unsigned
        ''' attributes.
        ''' </summary>
        Private Const _ID_TIME_STAMP_TOKEN_ As String = "1.2.840.113549.1.9.16.2.14" ' RFC 3161
        ''' <summary>
        ''' Used by GetESSCertIDv2Signature to name the certificate-hash digest, and by
        ''' TimeStampExistingPKCS7_CMS as the request OID when SHA-1 is chosen.
        ''' </summary>
        Private Const _ID_SHA1_OID_ As String = "1.3.14.3.2.26"
        ''' <summary>
        ''' Content type handed to CmsSignedDataGenerator.Generate, which marks the signed content
        ''' as plain data.
        ''' </summary>
        Private Const _PKCS7_DATA_ As String = "1.2.840.113549.1.7.1"

        Private signingDate As DateTime 'Signing date as in Signer Information (false == Local Machine Date; True == Timestamped, Secure, Date+Time)

#Region "Properties"

        ''' <summary>
        ''' Must be set before ApplyDigitalSignature, which otherwise stops with "Certificate not
        ''' defined". Its private key signs the data. SignMsg also writes the certificate it
        ''' receives back into this property.
        ''' </summary>
        Private _DigitalSignatureCertificate As X509Certificate2
        ''' <summary>
        ''' Digital Signature Certificate used to digitally signing document.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property DigitalSignatureCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
            Get
                Return _DigitalSignatureCertificate
            End Get
            Set(ByVal value As System.Security.Cryptography.X509Certificates.X509Certificate2)
                _DigitalSignatureCertificate = value
            End Set
        End Property

        ''' <summary>
        ''' Selects the signing digest in both CMS paths. In the BouncyCastle path any value other
        ''' than SHA1, SHA256, SHA384 or SHA512 falls back to SHA-1. In the SignedCms path such a
        ''' value leaves the signer's own default untouched.
        ''' </summary>
        Private _HashAlgorithm As HashAlgorithm
        ''' <summary>
        ''' Hash Algorithm to be used in digital signature
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HashAlgorithm() As HashAlgorithm
            Get
                Return _HashAlgorithm
            End Get
            Set(ByVal value As HashAlgorithm)
                _HashAlgorithm = value
            End Set
        End Property

        ''' <summary>
        ''' AdvancedSignature sends SignMsg straight to BouncyCastle. Any other value tries .NET
        ''' SignedCms first and uses BouncyCastle only if that fails.
        ''' </summary>
        Private _SignatureStandard As SignatureStandard
        ''' <summary>
        ''' Signature standard. PKCS #7 or CMS (Advanced signature)
        ''' </summary>
        ''' <remarks></remarks>
        Public Property SignatureStandard() As SignatureStandard
            Get
                Return _SignatureStandard
            End Get
            Set(ByVal value As SignatureStandard)
                _SignatureStandard = value
            End Set
        End Property


        ''' <summary>
        ''' Created with the instance, so it is only Nothing if a caller assigns Nothing. A
        ''' ServerUrl that is not Nothing, even an empty string, turns on the timestamp path. Its
        ''' hash, policy, nonce, timeout and credential settings are read when each request is made.
        ''' </summary>
        Private _TimeStamping As New Global.EldeRia.SelravioBurg.Timestamping.TimestampSettings
        ''' <summary>
        ''' TimeStamping settings. When ServerUrl is setted, class will add the signature timestamp to digital signature.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property TimeStamping() As Global.EldeRia.SelravioBurg.Timestamping.TimestampSettings
            Get
                Return _TimeStamping
            End Get
            Set(ByVal value As Global.EldeRia.SelravioBurg.Timestamping.TimestampSettings)
                _TimeStamping = value
            End Set
        End Property

#End Region
        ''' <summary>
        ''' Constructor. Default hash algorithm is Secure Hash Algorithm version 256 (SHA-256)
        ''' </summary>
        ''' <remarks></remarks>
        Sub New()
            signingDate = Nothing
            ' SHA-256 is the default digest. The SelravioBurg qualifier picks the library's
            ' enumeration rather than the .NET cryptography class of the same name.
            Me.HashAlgorithm = SelravioBurg.HashAlgorithm.SHA256
            Me.SignatureStandard = SignatureStandard.AdvancedSignature

            ' The handler is shared: removed first, it is registered once and holds no instance.
            RemoveHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
            AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
        End Sub
        ''' <summary>
        ''' Its body is empty: it receives the event and takes no action.
        ''' </summary>
        Public Shared Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
            On Error Resume Next

        End Sub

#Region "              CADES DIGITAL SIGNATURE   (ETSI EN 319 122-1 V1.1.1  /  TS 101 733 V2.2.1)"

        ''' <summary>
        ''' Apply the digital signature to the unsigned array
        ''' </summary>
        ''' <param name="unsignedArray">Byte([]) unsigned array</param>
        ''' <param name="DocumentName">Document name</param>
        ''' <param name="DocumentDescription">Document description</param>
        ''' <returns>Byte() Signed data</returns>
        ''' <remarks>Byte() Signed data</remarks>
        Public Function ApplyDigitalSignature(ByVal unsignedArray() As Byte, Optional ByVal DocumentName As String = "", Optional ByVal DocumentDescription As String = "", Optional ByRef LastError As String = "", Optional ByVal IncludeCRL As Boolean = False, Optional ByVal Encapsulate As Boolean = True, Optional ByVal PIN As String = "") As Byte()
            ' Starts as an empty array, never Nothing, so callers can test Length = 0 for failure
            ' in every outcome.
            Dim resultArray() As Byte = New [Byte](-1) {}

            Try
                If DigitalSignatureCertificate Is Nothing Then
                    LastError = "Certificate not defined"
                Else

                    ' Only Nothing counts as "no server". Both branches pass LastError ByRef, so
                    ' the helper's message reaches the caller.
                    If TimeStamping.ServerUrl Is Nothing Then
                        resultArray = SignMsg(unsignedArray, DigitalSignatureCertificate, DocumentName, DocumentDescription, LastError, IncludeCRL, Encapsulate, PIN)
                    Else
                        resultArray = SignMsgTSA(unsignedArray, DigitalSignatureCertificate, DocumentName, DocumentDescription, LastError, IncludeCRL, Encapsulate, PIN)
                    End If

                End If
            Catch ex As System.Exception
                LastError = ex.Message
            End Try

            Return resultArray

        End Function

        ''' <summary>
        ''' Apply the digital signature to the file (inputFile)
        ''' </summary>
        ''' <param name="inputFile">Full path file to sign</param>
        ''' <param name="DocumentName">Document name</param>
        ''' <param name="DocumentDescription">Document description</param>
        ''' <returns>Byte() Signed data</returns>
        ''' <remarks>Byte() Signed data</remarks>
        Public Function ApplyDigitalSignature(ByVal inputFile As String, Optional ByVal DocumentName As String = "", Optional ByVal DocumentDescription As String = "", Optional ByRef LastError As String = "", Optional ByVal IncludeCRL As Boolean = False, Optional ByVal Encapsulate As Boolean = True, Optional ByVal PIN As String = "") As Byte()
            ' The file overload returns the same empty array on every failure path.
            Dim resultArray() As Byte = New Byte(-1) {}

            Try

                ' A missing file goes on to ReadAllBytes, whose exception message replaces this one in
                ' the Catch. A missing certificate returns here with its reason.
                If System.IO.File.Exists(inputFile) = False Then
                    LastError = "File not found: " & inputFile
                End If

                If DigitalSignatureCertificate Is Nothing Then
                    LastError = "Certificate not defined"
                    Return resultArray
                End If

                ' Derives a name only from backslash paths. For example, "C:\docs\a.pdf" splits
                ' into three parts, the last, "a.pdf", becomes DocumentName, and
                ' DocumentDescription gets it too if empty. A path without "\" leaves both as
                ' given.
                If DocumentName Is Nothing Or DocumentName = "" Then
                    If inputFile <> "" Then
                        If InStr(inputFile, "\") > 0 Then
                            DocumentName = Split(inputFile, "\")(Split(inputFile, "\").Length - 1)
                            If DocumentDescription Is Nothing Or DocumentDescription = "" Then
                                DocumentDescription = DocumentName
                            End If
                        End If
                    End If
                End If

                If TimeStamping.ServerUrl Is Nothing Then
                    ' The whole file is read into memory before signing, and a read error lands in
                    ' the Catch below.
                    resultArray = SignMsg(System.IO.File.ReadAllBytes(inputFile), DigitalSignatureCertificate, DocumentName, DocumentDescription, LastError, IncludeCRL, Encapsulate, PIN)
                Else
                    resultArray = SignMsgTSA(System.IO.File.ReadAllBytes(inputFile), DigitalSignatureCertificate, DocumentName, DocumentDescription, LastError, IncludeCRL, Encapsulate, PIN)
                End If
            Catch ex As System.Exception
                LastError = ex.Message
            End Try

            Return resultArray
        End Function

        ''' <summary>
        ''' If the download throws, On Error Resume Next skips the Return, so the function ends
        ''' returning Nothing instead of an array.
        ''' </summary>
        Public Shared Function CRL_bytes(ByVal signerCert As X509Certificate2) As Byte()
            On Error Resume Next
            Return DigitalCertificate.Crl_BA_fromURL(signerCert)
            Err.Clear()

        End Function

        ''' <summary>
        ''' Builds the signed data with BouncyCastle. It adds every chain certificate, an optional
        ''' CRL, and one signer keyed from the certificate's private key. It returns the DER
        ''' encoding, or an empty array with LastError set on any exception.
        ''' </summary>
        Private Function CadesBouncyCastleSignature(ByVal msg() As Byte, ByVal signerCert As X509Certificate2, Optional ByRef LastError As String = "", Optional ByVal IncludeCRL As Boolean = False, Optional ByVal Encapsulate As Boolean = True) As Byte()
            Dim _result As Byte() = New Byte(-1) {}
            Try

                Dim listCRLs As System.Collections.Generic.List(Of Byte()) = Nothing

                Dim certParser As New Org.BouncyCastle.X509.X509CertificateParser
                certParser.ReadCertificate(signerCert.RawData)

                ' GetChain skips revocation checks and returns Nothing only if building throws.
                ' Otherwise every element it built, signer included, is converted and added to the
                ' message.
                Dim chain As X509Chain = GetChain(signerCert)
                Dim lastElement As Integer = chain.ChainElements.Count
                Dim certList As IList = New ArrayList()

                If (chain Is Nothing) Then
                    certList.Add(certParser.ReadCertificate(signerCert.RawData))
                Else
                    Dim element As X509ChainElement
                    For Each element In chain.ChainElements

                        certList.Add(certParser.ReadCertificate(element.Certificate.RawData))
                    Next element
                End If

                Dim x509Certs As IX509Store = Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection", New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters(certList))
                Dim gen As New CmsSignedDataGenerator()
                gen.AddCertificates(x509Certs)

                ' A CRL is attached only when IncludeCRL is True and the download yields a
                ' non-empty array. In every other case listCRLs stays Nothing and no CRL store is
                ' added to the generator.
                If IncludeCRL = True Then
                    Dim crl As Byte() = DigitalCertificate.Crl_BA_fromURL(signerCert)
                    Err.Clear()
                    If crl.Length > 0 Then
                        If Err.Number = 0 Then
                            listCRLs = New System.Collections.Generic.List(Of Byte())
                            listCRLs.Add(crl)
                        Else
                            listCRLs = Nothing
                        End If
                    Else
                        listCRLs = Nothing
                    End If
                Else
                    listCRLs = Nothing
                End If

                ' Starts at SHA-1 and is overridden per enum value. For example, SHA384 gives New
                ' Oid("sha384"), whose Value is the dotted OID that AddSigner then receives as the
                ' digest.
                Dim hashalgo As New Oid(_SHA1_)
                If Me.HashAlgorithm = HashAlgorithm.SHA1 Then
                    hashalgo = New Oid(_SHA1_)
                End If
                If Me.HashAlgorithm = HashAlgorithm.SHA256 Then
                    hashalgo = New Oid(_SHA256_)
                End If
                If Me.HashAlgorithm = HashAlgorithm.SHA384 Then
                    hashalgo = New Oid(_SHA384_)
                End If
                If Me.HashAlgorithm = HashAlgorithm.SHA512 Then
                    hashalgo = New Oid(_SHA512_)
                End If
                ' Add signer to generator
                gen.AddSigner(DotNetUtilities.GetKeyPair(signerCert.PrivateKey).Private, certParser.ReadCertificate(signerCert.RawData), hashalgo.Value)

                ' Each downloaded CRL byte array is parsed by X509CrlParser into a collection
                ' store before being added.
                If listCRLs IsNot Nothing Then gen.AddCrls(X509StoreFactory.Create("CRL/Collection", New X509CollectionStoreParameters(listCRLs.ConvertAll(Function(crl) New X509CrlParser().ReadCrl(crl)))))
                ' Encapsulate True embeds msg in the output. False produces a detached signature
                ' that carries only the digest of msg.
                Dim cmsSignedData As CmsSignedData = gen.Generate(_PKCS7_DATA_, New CmsProcessableByteArray(msg), Encapsulate)

                ' Encode the .p7m
                _result = cmsSignedData.GetEncoded()
                gen = Nothing
                GC.Collect()

            Catch ex As Exception
                LastError = ex.Message
            End Try

            Return _result

        End Function

        ''' <summary>
        ''' Computes a digest either with .NET hash classes or, when UseAlternative is True, with
        ''' BouncyCastle digests. Both give the same bytes for the same algorithm, for example 32
        ''' bytes for SHA256. An unmatched enum value or any exception yields an empty array with no
        ''' error reported.
        ''' </summary>
        Private Function ComputeHash(ByVal msg() As Byte, ByVal algorithm As HashAlgorithm, Optional ByVal UseAlternative As Boolean = False) As Byte()
            Dim resultArray() As Byte = New Byte(-1) {}

            If UseAlternative = False Then
                Try
                    Dim hashAlg As System.Security.Cryptography.HashAlgorithm = Nothing
                    If algorithm = SelravioBurg.HashAlgorithm.SHA1 Then hashAlg = New SHA1CryptoServiceProvider()
                    If algorithm = SelravioBurg.HashAlgorithm.SHA256 Then hashAlg = New SHA256Managed()
                    If algorithm = SelravioBurg.HashAlgorithm.SHA384 Then hashAlg = New SHA384Managed()
                    If algorithm = SelravioBurg.HashAlgorithm.SHA512 Then hashAlg = New SHA512Managed()

                    ' For an unmatched algorithm hashAlg is still Nothing here, and the exception
                    ' is swallowed, leaving the empty result.
                    resultArray = hashAlg.ComputeHash(msg)
                Catch ex As System.Exception

                End Try
            Else
                Try
                    If algorithm = SelravioBurg.HashAlgorithm.SHA1 Then
                        Dim tmp As New Sha1Digest()
                        Dim digest As Byte() = New Byte(-1) {}
                        ' The output buffer is sized to the digest length, 20 bytes for SHA-1 or
                        ' 64 for SHA-512, before DoFinal writes into it from offset 0.
                        Array.Resize(digest, tmp.GetDigestSize())
                        tmp.BlockUpdate(msg, 0, msg.Length)
                        tmp.DoFinal(digest, 0)

                        resultArray = digest
                    End If
                    If algorithm = SelravioBurg.HashAlgorithm.SHA256 Then
                        Dim tmp As New Sha256Digest()
                        Dim digest As Byte() = New Byte(-1) {}
                        Array.Resize(digest, tmp.GetDigestSize())
                        tmp.BlockUpdate(msg, 0, msg.Length)
                        tmp.DoFinal(digest, 0)

                        resultArray = digest
                    End If
                    If algorithm = SelravioBurg.HashAlgorithm.SHA384 Then

                        Dim tmp As New Sha384Digest()
                        Dim digest As Byte() = New Byte(-1) {}
                        Array.Resize(digest, tmp.GetDigestSize())
                        tmp.BlockUpdate(msg, 0, msg.Length)
                        tmp.DoFinal(digest, 0)

                        resultArray = digest
                    End If
                    If algorithm = SelravioBurg.HashAlgorithm.SHA512 Then

                        Dim tmp As New Sha512Digest()
                        Dim digest As Byte() = New Byte(-1) {}
                        Array.Resize(digest, tmp.GetDigestSize())
                        tmp.BlockUpdate(msg, 0, msg.Length)
                        tmp.DoFinal(digest, 0)

                        resultArray = digest
                    End If
                Catch ex As System.Exception

                End Try
            End If

            Return resultArray
        End Function

        ''' <summary>
        ''' Revocation is not checked, so building does no CRL or OCSP lookups. The Boolean from
        ''' Build is not examined, so an untrusted or partial chain is still returned with whatever
        ''' elements were found.
        ''' </summary>
        Private Function GetChain(ByVal signingCertificate As X509Certificate2) As X509Chain
            Try
                Dim chain As New X509Chain
                chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                chain.Build(signingCertificate)
                Return chain

            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Builds a signing-certificate signed attribute as AsnEncodedData whose value is a DER
        ''' SET. The certificate hash is computed with the digest named by _ID_SHA1_OID_ in both
        ''' branches. Non-SHA-1 settings wrap it as an EssCertIDv2 tagged with the selected
        ''' algorithm's OID, while SHA-1 uses the version-1 SigningCertificate. Any exception
        ''' returns Nothing.
        ''' </summary>
        Private Function GetESSCertIDv2Signature(ByVal cert As X509Certificate2, ByVal hashAlg As HashAlgorithm) As AsnEncodedData
            Try
                ' Add the AsnEncodedData. It is needed for CAdES AdES-BES signatures according
                ' to ETSI TS 101 733 V1.7.4 (2008-07)
                Dim certHash As Byte() = DigestUtilities.CalculateDigest(DigestUtilities.GetAlgorithmName(New DerObjectIdentifier(_ID_SHA1_OID_)), cert.RawData)

                If (hashAlg <> HashAlgorithm.SHA1) Then
                    ' SHA-256's OID is the starting value, so an enum value not matched below
                    ' keeps it.
                    Dim hashAlgOID As String = "2.16.840.1.101.3.4.2.1"
                    If hashAlg = HashAlgorithm.SHA256 Then hashAlgOID = "2.16.840.1.101.3.4.2.1"
                    If hashAlg = HashAlgorithm.SHA384 Then hashAlgOID = "2.16.840.1.101.3.4.2.2"
                    If hashAlg = HashAlgorithm.SHA512 Then hashAlgOID = "2.16.840.1.101.3.4.2.3"

                    Dim essCertIDv2 As New EssCertIDv2(New Org.BouncyCastle.Asn1.X509.AlgorithmIdentifier(hashAlgOID), certHash)
                    Dim certs(0) As EssCertIDv2
                    certs(0) = essCertIDv2
                    Dim signingCertificatev2 As New SigningCertificateV2(certs)
                    Return New System.Security.Cryptography.AsnEncodedData(New Oid(PkcsObjectIdentifiers.IdAASigningCertificateV2.Id), New DerSet(signingCertificatev2).GetEncoded)
                Else

                    Dim signingCertificate As New Org.BouncyCastle.Asn1.Ess.SigningCertificate(New EssCertID(certHash))
                    Return New System.Security.Cryptography.AsnEncodedData(New Oid(PkcsObjectIdentifiers.IdAASigningCertificate.Id), New DerSet(signingCertificate).GetEncoded)
                End If

            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Builds an RFC 3161 request over the given imprint and sends it through GetTSAResponse.
        ''' It checks the reply against the request and returns the encoded token. Any failure,
        ''' including an empty HTTP reply, returns an empty array.
        ''' </summary>
        Private Function GetTimestampToken(ByVal imprint() As Byte) As Byte()
            Dim resultArray() As Byte = New Byte(-1) {}

            Try
                ' Relies on the enum member's name, for example "SHA256", being a friendly name
                ' the Oid lookup can resolve to a dotted OID.
                Dim hashOID As String = New Oid(TimeStamping.HashAlgorithm.ToString()).Value

                Dim requestGenerator As New TimeStampRequestGenerator()
                ' Asks the TSA to include its certificate in the token so the token can be checked
                ' on its own.
                requestGenerator.SetCertReq(True)
                If TimeStamping.PolicyOid IsNot Nothing Then requestGenerator.SetReqPolicy(TimeStamping.PolicyOid.Value.ToString())

                Dim request As TimeStampRequest = Nothing
                If TimeStamping.UseNonce = False Then
                    request = requestGenerator.Generate(hashOID, imprint)
                Else
                    ' A fresh 64-bit random nonce for each request lets Validate confirm that the
                    ' reply answers this request.
                    Dim nonce As BigInteger = New BigInteger(64, New Org.BouncyCastle.Security.SecureRandom()) ' random number: It is update all time
                    request = requestGenerator.Generate(hashOID, imprint, nonce)
                End If

                Dim Response As New TimeStampResponse(GetTSAResponse(request.GetEncoded))

                ' Throws if the response status, imprint, nonce or policy does not match the
                ' request. The Catch below then turns this into an empty result.
                Response.Validate(request)

                Dim timestamptoken As TimeStampToken = Response.TimeStampToken

                resultArray = timestamptoken.GetEncoded()

            Catch ex As System.Exception

            End Try

            Return resultArray
        End Function

        ''' <summary>
        ''' POSTs the DER request to TimeStamping.ServerUrl and returns the raw response body.
        ''' resultArray_TMP is assigned only after the whole body is read and the response closed,
        ''' so any exception, including the WebException that HttpWebRequest raises for an error
        ''' status, yields an empty array.
        ''' </summary>
        Private Function GetTSAResponse(ByVal requestBytes() As Byte) As Byte()
            Dim resultArray() As Byte = New Byte(-1) {}
            Dim resultArray_TMP() As Byte = New Byte(-1) {}
            Try
                Dim receivestream As System.IO.Stream
                Dim lResponseStream As WebResponse
                ' Request response from URI
                Dim lWebRequest As HttpWebRequest = DirectCast(WebRequest.Create(TimeStamping.ServerUrl), HttpWebRequest)
                ' HttpWebRequest.Timeout is in milliseconds.
                lWebRequest.Timeout = TimeStamping.ServerTimeout
                lWebRequest.ContentType = "application/timestamp-query"
                lWebRequest.Method = "POST"

                If Not String.IsNullOrEmpty(TimeStamping.UserName) Then
                    ' Standard HTTP Basic credentials: the ASCII bytes of "user:password",
                    ' Base64-encoded. They are sent only when UserName is non-empty.
                    lWebRequest.Headers.Add("Authorization",
                    "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(TimeStamping.UserName + ":" + TimeStamping.Password)))
                End If

                If TimeStamping.AuthenticationCertificate IsNot Nothing Then
                    lWebRequest.ClientCertificates.Add(TimeStamping.AuthenticationCertificate)
                End If

                ' ContentLength is set before the request stream is opened so it matches the bytes
                ' written next.
                lWebRequest.ContentLength = requestBytes.Length
                Dim outstream As System.IO.Stream = lWebRequest.GetRequestStream()
                outstream.Write(requestBytes, 0, requestBytes.Length)
                outstream.Close()

                lResponseStream = lWebRequest.GetResponse()
                ' Get response stream
                receivestream = lResponseStream.GetResponseStream()
                Dim chBuffer(4095) As Byte
                Dim bytesRead As Integer = 0

                Dim resultStream As New MemoryStream()
                While True

                    ' Reads in 4 KB chunks until Read returns 0. The final zero-length Write adds
                    ' nothing.
                    bytesRead = receivestream.Read(chBuffer, 0, chBuffer.Length)
                    resultStream.Write(chBuffer, 0, bytesRead)

                    If bytesRead = 0 Then Exit While
                End While

                resultArray = resultStream.ToArray()

                ' close response stream
                lResponseStream.Close()

                resultArray_TMP = resultArray

            Catch ex As Exception
            End Try

            Return resultArray_TMP
        End Function

        ''' <summary>
        ''' Signs with .NET SignedCms, adding the chain certificates, a signing time, and optional
        ''' name and description attributes. On success LastError is cleared. On failure the result
        ''' is empty and LastError carries the exception message.
        ''' </summary>
        Private Function Pkcs7NetSignature(ByVal msg() As Byte, ByRef signerCert As X509Certificate2, Optional ByVal DocumentName As String = "", Optional ByVal DocumentDescription As String = "", Optional ByRef LastError As String = "", Optional ByVal Encapsulate As Boolean = True) As Byte()
            Dim _result As Byte() = New Byte(-1) {}
            Try
                Dim signedCms As SignedCms = Nothing
                ' The SignedCms flag means "detached", so it is the inverse of Encapsulate.
                If Encapsulate = True Then
                    signedCms = New SignedCms(New System.Security.Cryptography.Pkcs.ContentInfo(msg), False)
                Else
                    signedCms = New SignedCms(New System.Security.Cryptography.Pkcs.ContentInfo(msg), True)
                End If

                Dim cmsSigner As New System.Security.Cryptography.Pkcs.CmsSigner(signerCert)

                Dim signerBCert As Org.BouncyCastle.X509.X509Certificate = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(signerCert)
                Dim chain As X509Chain = GetChain(signerCert)

                ' EndCertOnly adds the signer certificate, and the loop adds every chain element
                ' to the signer's certificate collection, which also goes into the message.
                If (chain Is Nothing = False) Then
                    cmsSigner.IncludeOption = X509IncludeOption.EndCertOnly

                    Dim element As X509ChainElement

                    For Each element In chain.ChainElements
                        cmsSigner.Certificates.Add(element.Certificate)
                    Next element
                End If

                Try
                    Try
                        ' If msg is already a CMS message, Decode loads it and ComputeSignature
                        ' later adds this signer beside the existing ones. If Decode throws, a
                        ' second Decode on the Base64 round trip of the same bytes is tried. If
                        ' that also throws, LastError keeps its message and the content set in the
                        ' constructor is signed as is.
                        signedCms.Decode(msg)
                    Catch ex As Exception
                        LastError = ex.Message
                        signedCms.Decode(Convert.FromBase64String(Convert.ToBase64String(msg)))
                    End Try

                Catch ex As Exception
                    LastError = ex.Message
                End Try

                ' Signing time comes from the local machine clock, not from a timestamp authority.
                cmsSigner.SignedAttributes.Add(New Pkcs9SigningTime(DateTime.Now))
                ' The description defaults to the name. For example, name "a.pdf" with description
                ' "" adds both attributes as "a.pdf", while name "" with description "x" adds only
                ' the description.
                If (Not DocumentName Is Nothing) Or (Not DocumentDescription Is Nothing) Then
                    If DocumentDescription = "" And DocumentName <> "" Then
                        DocumentDescription = DocumentName
                    End If
                    If DocumentName <> "" Then cmsSigner.SignedAttributes.Add(New Pkcs9DocumentName(DocumentName))
                    If DocumentDescription <> "" Then cmsSigner.SignedAttributes.Add(New Pkcs9DocumentDescription(DocumentDescription))
                End If

                If Me.HashAlgorithm = HashAlgorithm.SHA1 Then cmsSigner.DigestAlgorithm = New Oid(_SHA1_)
                If Me.HashAlgorithm = HashAlgorithm.SHA256 Then cmsSigner.DigestAlgorithm = New Oid(_SHA256_)
                If Me.HashAlgorithm = HashAlgorithm.SHA384 Then cmsSigner.DigestAlgorithm = New Oid(_SHA384_)
                If Me.HashAlgorithm = HashAlgorithm.SHA512 Then cmsSigner.DigestAlgorithm = New Oid(_SHA512_)

                ' True suppresses any certificate-selection prompt. Failures surface as exceptions
                ' caught below.
                signedCms.ComputeSignature(cmsSigner, True)

                _result = signedCms.Encode()


                LastError = ""
            Catch ex As Exception
                LastError = ex.Message
            End Try

            Return _result
        End Function

        ''' <summary>
        ''' Stores the PIN in the shared DigitalCertificate fields only for the LogOnEToken call,
        ''' then empties it. The result is useSmartCardPIN as it stands after that call, having been
        ''' set True just before. On Error Resume Next skips any error, so the flag's current value
        ''' is returned either way.
        ''' </summary>
        Public Shared Function LogOnToSmartCard(ByRef signerCert As X509Certificate2, ByVal PIN As String) As Boolean
            On Error Resume Next

            'LOG ON TO SMART CARD WITH PIN
            DigitalCertificate.SmartCardPin = PIN
            DigitalCertificate.useSmartCardPIN = True

            DigitalCertificate.LogOnEToken(signerCert, PIN)
            DigitalCertificate.SmartCardPin = ""
            'CHECK THAT NO ERROR OCCURERD TRYING TO LOG ON DURING SIGNING
            LogOnToSmartCard = DigitalCertificate.useSmartCardPIN
            Err.Clear()


        End Function

        Private Function SignMsg(ByVal msg() As Byte, ByRef signerCert As X509Certificate2, Optional ByVal DocumentName As String = "", Optional ByVal DocumentDescription As String = "", Optional ByRef LastError As String = "", Optional ByVal IncludeCRL As Boolean = False, Optional ByVal Encapsulate As Boolean = True, Optional ByVal PIN As String = "") As Byte()
            Dim resultArray() As Byte = New Byte(-1) {}
            Try

                ' The certificate passed in becomes the instance's DigitalSignatureCertificate for
                ' later calls.
                If (Not signerCert Is Nothing) Then
                    DigitalSignatureCertificate = signerCert
                End If

                ' A Nothing PIN is treated as empty, which skips the smart-card logon.
                If PIN Is Nothing Then PIN = ""
                If PIN <> "" Then
                    'LOG ON TO SMART CARD WITH PIN
                    DigitalCertificate.SmartCardPin = PIN
                    DigitalCertificate.useSmartCardPIN = True

                    DigitalCertificate.LogOnEToken(signerCert, PIN)
                    DigitalCertificate.SmartCardPin = ""
                End If

                'First try with .NET standard approach
                If (Not Me.SignatureStandard = SignatureStandard.AdvancedSignature) Then
                    Try
                        ' The SignedCms attempt comes first for non-advanced signatures.
                        resultArray = Pkcs7NetSignature(msg, signerCert, DocumentName, DocumentDescription, LastError, Encapsulate)
                        ' The helper reports a failure in LastError and an empty result, not by throwing.
                        If resultArray.Length = 0 Then Throw New CryptographicException(LastError)
                        LastError = ""
                        Return resultArray
                    Catch ex As Exception
                        Dim netEx As Exception = ex

                        Try
                            ' BouncyCastle fallback. On success it clears LastError and returns
                            ' its result.
                            resultArray = CadesBouncyCastleSignature(msg, signerCert, LastError, IncludeCRL, Encapsulate)
                            If resultArray.Length = 0 Then Throw New CryptographicException(LastError)
                            LastError = ""
                            Return resultArray
                        Catch ex2 As Exception
                            ' If both paths fail, LastError reports the first (.NET) failure
                            ' rather than the BouncyCastle one, and the empty array is returned.
                            LastError = netEx.Message
                        End Try


                        Return resultArray

                    End Try

                Else
                    'Try with Bouncy Castle
                    Try
                        resultArray = CadesBouncyCastleSignature(msg, signerCert, LastError, IncludeCRL, Encapsulate)
                        ' An empty result keeps the message CadesBouncyCastleSignature wrote into
                        ' LastError.
                        If resultArray.Length > 0 Then LastError = ""
                    Catch ex As Exception
                        LastError = ex.Message
                    End Try

                    Return resultArray
                End If


            Catch ex As Exception
                LastError = ex.Message
            End Try

            Return resultArray
        End Function

        ''' <summary>
        ''' Timestamp an existing PKCS7_CMS (message data, both detached and attached).<br />
        ''' For advanced users only.
        ''' </summary>
        ''' <param name="PKCS7_CMS">PKCS7_CMS content</param>
        ''' <param name="TSA_PFXPath">TSA (Timestamping Authority) Digital certificate path</param>
        ''' <param name="TSA_HashAlgorithm">TSA (Timestamping Authority) Hash Algorithm</param>
        ''' <param name="tsaPolicyOID">TSA (Timestamping Authority) Policy OID (Default: 1.3.6.1.4.1.5309.1.2.3 - private arc). </param>
        ''' <param name="TSA_PFX_Password">[optional] TSA (Timestamping Authority) PFX Approvation Cert. Password</param>
        ''' <param name="LastError">Last Error message</param>
        ''' <returns></returns>
        ''' <remarks>[Optional] TSA_PFXPassword, LastError</remarks>
        Public Function TimeStampExistingPKCS7_CMS(ByVal PKCS7_CMS() As Byte, ByVal TSA_PFXPath As String, Optional ByVal TSA_HashAlgorithm As SelravioBurg.HashAlgorithm = SelravioBurg.HashAlgorithm.SHA256, Optional ByVal tsaPolicyOID As String = "1.3.6.1.4.1.5309.1.2.3",
                                                Optional ByVal TSA_PFX_Password As String = "", Optional ByRef LastError As String = "") As Byte()
            ' Adds a timestamp token from the PFX-based CreateTimeStamp to the first signer of
            ' existing signed data, attached or detached. Every failure is swallowed and gives an
            ' empty array. LastError is only written by CreateTimeStamp.
            Dim resultArray As Byte() = New Byte(-1) {}
            Dim NoPolicyID_OK As Boolean = False
            Try
                ' The registry value under HKLM decides the policy. A missing or blank value is
                ' written as "1" and clears tsaPolicyOID. "1" also clears it. Any other value
                ' keeps the parameter. A registry failure leaves the parameter and NoPolicyID_OK
                ' unchanged.
                Dim NoPolicyID_Registry As String = PlainHelper.RegistryRW_STR("HKLM" & "\SOFTWARE\Selravio\TSA\NoPolicyID", True, False)
                If NoPolicyID_Registry Is Nothing Then NoPolicyID_Registry = ""
                If NoPolicyID_Registry.Trim = "" Then
                    NoPolicyID_Registry = "1"
                    PlainHelper.RegistryRW_STR("HKLM" & "\SOFTWARE\Selravio\TSA\NoPolicyID", True, True) = "1"
                    tsaPolicyOID = ""
                    NoPolicyID_OK = True
                End If
                If NoPolicyID_Registry.Trim = "1" Then
                    tsaPolicyOID = ""
                    NoPolicyID_OK = True
                End If
            Catch ex As Exception

            End Try

            Try
                ' Input of 100 bytes or less is not processed and returns the empty array.
                If PKCS7_CMS.Length > 100 Then
                    Dim signed As CmsSignedData = Nothing
                    ' Tries parsing with 0 to 7 trailing zero bytes added, since Array.Resize
                    ' fills the new bytes with zeros. For example, a 1000-byte input is tried at
                    ' 1000, then 1001, and so on. Exit For is reached only when CmsSignedData did
                    ' not throw, and the padded bytes then replace PKCS7_CMS.
                    For Lcntr = 0 To 7
                        Try
                            Dim pkcs7Data() As Byte = New Byte(-1) {}
                            If signed Is Nothing Then
                                Array.Resize(pkcs7Data, PKCS7_CMS.Length + Lcntr)
                                Array.Copy(PKCS7_CMS, pkcs7Data, PKCS7_CMS.Length)
                                signed = New CmsSignedData(pkcs7Data)
                            End If
                            If Not signed Is Nothing Then
                                PKCS7_CMS = pkcs7Data
                            End If
                            Exit For
                        Catch ex As Exception

                        End Try
                    Next
                    ' If all eight attempts threw, signed is still Nothing and the empty array is
                    ' returned.
                    If Not signed Is Nothing Then    'PASSED MAXIMUM NUMBER OF PADDINGS TESTS TO DECODE

                        Dim signers As SignerInformationStore = signed.GetSignerInfos()

                        Dim list As IList = New ArrayList()
                        Dim sign() As Byte = Nothing
                        Dim siNext As SignerInformation = Nothing

                        ' All signers go into list so they survive ReplaceSigners, but only the
                        ' first signer's signature value is kept for timestamping.
                        For Each signer As SignerInformation In signers.GetSigners()
                            Try
                                list.Add(signer)
                            Catch ex As Exception

                            End Try
                            Try
                                If (siNext Is Nothing) Then
                                    siNext = signer
                                    sign = siNext.GetSignature()
                                End If
                            Catch ex As Exception

                            End Try

                        Next
                        If Not siNext Is Nothing Then

                            Dim timeToken() As Byte = New Byte(-1) {}
                            Dim timeTokenContent() As Byte = New Byte(-1) {}


                            Try
                                If NoPolicyID_OK Then
                                    tsaPolicyOID = ""
                                Else
                                    ' Used only when the registry did not clear the policy. A
                                    ' Nothing value or one without a dot, for example "abc",
                                    ' splits into fewer than two parts and is replaced by the
                                    ' default OID.
                                    If tsaPolicyOID Is Nothing Or Split(tsaPolicyOID, ".").Length < 2 Then tsaPolicyOID = "1.3.6.1.4.1.5309.1.2.3"
                                End If

                                ' The imprint is the BouncyCastle digest of the signature value,
                                ' so the token covers the signature, not the content.
                                timeToken = ComputeHash(sign, TSA_HashAlgorithm, True)

                                Dim requestGenerator As New TimeStampRequestGenerator()
                                requestGenerator.SetCertReq(True)
                                If Not tsaPolicyOID Is Nothing Then
                                    If tsaPolicyOID <> "" Then requestGenerator.SetReqPolicy(tsaPolicyOID)
                                End If

                                Dim ID_OID_HASH As String = ""
                                ' Maps the enum to the OID the request declares for the imprint.
                                ' An unmatched value leaves the string empty.
                                Select Case TSA_HashAlgorithm
                                    Case SelravioBurg.HashAlgorithm.SHA1

                                        ID_OID_HASH = _ID_SHA1_OID_
                                    Case SelravioBurg.HashAlgorithm.SHA256

                                        ID_OID_HASH = "2.16.840.1.101.3.4.2.1"
                                    Case SelravioBurg.HashAlgorithm.SHA384

                                        ID_OID_HASH = "2.16.840.1.101.3.4.2.2"
                                    Case SelravioBurg.HashAlgorithm.SHA512

                                        ID_OID_HASH = "2.16.840.1.101.3.4.2.3"
                                End Select

                                Dim secureRandom As New Org.BouncyCastle.Security.SecureRandom()
                                ' This request carries a 32-bit random nonce, while
                                ' GetTimestampToken uses 64 bits.
                                Dim nonce = New Org.BouncyCastle.Math.BigInteger(32, secureRandom)
                                Dim request As TimeStampRequest = requestGenerator.Generate(ID_OID_HASH, timeToken, nonce)

                                ' The encoded request is handed to CreateTimeStamp with the PFX
                                ' path and password. Its output is used only if it is longer than
                                ' 10 bytes.
                                timeTokenContent = Global.EldeRia.SelravioBurg.Timestamping.CreateTimestamp.CreateTimeStamp(request.GetEncoded, TSA_PFXPath, "", TSA_PFX_Password, LastError, True)


                            Catch ex As Exception

                            End Try
                            If Not timeTokenContent Is Nothing Then
                                If timeTokenContent.Length > 10 Then
                                    Try
                                        ' The token is read twice from the same bytes. One copy
                                        ' goes under the timestamp-token OID and the other under
                                        ' the second OID, so both unsigned attributes carry the
                                        ' same sequence.
                                        Dim aIn As Asn1InputStream = New Asn1InputStream(New MemoryStream(timeTokenContent))
                                        Dim vTSA As Asn1EncodableVector = New Asn1EncodableVector()

                                        Dim vPKIData As Asn1EncodableVector = New Asn1EncodableVector()
                                        vPKIData.Add(New DerObjectIdentifier(_ID_TIME_STAMP_TOKEN_))
                                        Dim wha As Asn1Sequence = DirectCast(aIn.ReadObject(), Asn1Sequence)

                                        vPKIData.Add(New DerSet(wha))
                                        vTSA.Add(New DerSequence(vPKIData))

                                        Dim aInStatus As Asn1InputStream = New Asn1InputStream(New MemoryStream(timeTokenContent))
                                        Dim vStatus As Asn1EncodableVector = New Asn1EncodableVector()
                                        vStatus.Add(New DerObjectIdentifier("1.2.840.113549.1.9.16.2.25"))

                                        Dim wha_STATUS As Asn1Sequence = DirectCast(aInStatus.ReadObject(), Asn1Sequence)
                                        vStatus.Add(New DerSet(wha_STATUS))
                                        vTSA.Add(New DerSequence(vStatus))

                                        '************ ADD TIMESTAMPING TO SIGNER INFORMATION **************************************************

                                        list.Remove(siNext)
                                        ' ReplaceUnsignedAttributes swaps in a whole new table, so
                                        ' any unsigned attributes the signer already had are
                                        ' dropped. The updated signer is appended at the end of
                                        ' list, which can change signer order.
                                        siNext = SignerInformation.ReplaceUnsignedAttributes(siNext, New Org.BouncyCastle.Asn1.Cms.AttributeTable(vTSA))
                                        list.Add(siNext)

                                        ' ReplaceSigners keeps the content and certificates of
                                        ' signed and swaps only its signer set.
                                        signed = CmsSignedData.ReplaceSigners(signed, New SignerInformationStore(list))


                                        Dim tmpSigned As Byte() = signed.GetEncoded()
                                        If Not tmpSigned Is Nothing Then
                                            If tmpSigned.Length > 0 Then
                                                ' The result is taken only when encoding produced
                                                ' bytes, so every earlier failure still returns the
                                                ' empty array.
                                                resultArray = tmpSigned
                                            End If

                                        End If
                                    Catch ex As Exception

                                    End Try

                                End If

                            End If

                        End If

                    End If
                End If
            Catch ex As Exception

            End Try


            Return resultArray

        End Function

        ''' <summary>
        ''' Signs msg through SignMsg and then timestamps that signature. An empty result from
        ''' SignMsg makes the CmsSignedData constructor throw, and LastError is overwritten with
        ''' that parse error. The reply is re-encoded with the signer's unsigned attributes
        ''' replaced.
        ''' </summary>
        Private Function SignMsgTSA(ByVal msg() As Byte, ByRef signerCert As X509Certificate2, Optional ByVal DocumentName As String = "", Optional ByVal DocumentDescription As String = "", Optional ByRef LastError As String = "", Optional ByVal IncludeCRL As Boolean = False, Optional ByVal Encapsulate As Boolean = True, Optional ByVal PIN As String = "") As Byte()
            Dim resultArray() As Byte = New Byte(-1) {}
            Try
                Dim signed As CmsSignedData = New CmsSignedData(SignMsg(msg, signerCert, DocumentName, DocumentDescription, LastError, IncludeCRL, Encapsulate, PIN))
                Dim signers As SignerInformationStore = signed.GetSignerInfos()

                Dim sign() As Byte = Nothing
                Dim signer As SignerInformation = Nothing

                Dim certToken As Org.BouncyCastle.X509.X509Certificate = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(signerCert)
                Dim list As IList = New ArrayList()

                ' Iterate all of them
                For Each signerNext As SignerInformation In signers.GetSigners()
                    ' Signers are matched only by serial number. For example, with two signers
                    ' where one matches, list keeps the other, and signer becomes the match. If
                    ' none match, signer stays Nothing and GetSignature throws into the Catch.
                    If (signerNext.SignerID.SerialNumber.ToString() <> certToken.SerialNumber.ToString()) Then
                        list.Add(signerNext)
                    Else
                        signer = signerNext
                    End If
                Next

                sign = signer.GetSignature()
                ' The signature must exist before this step because the token's imprint is the
                ' .NET digest of the signature value, using TimeStamping.HashAlgorithm. An empty
                ' token makes the ASN.1 read below fail.
                Dim timestamptoken() As Byte = GetTimestampToken(ComputeHash(sign, TimeStamping.HashAlgorithm, False))

                ' The token bytes are parsed once here for the timestamp-token attribute and again
                ' below for the second attribute, which carries the same sequence.
                Dim aIn As Asn1InputStream = New Asn1InputStream(New MemoryStream(timestamptoken))

                Dim vTSA As Asn1EncodableVector = New Asn1EncodableVector()

                Dim vPKIData As Asn1EncodableVector = New Asn1EncodableVector()
                vPKIData.Add(New DerObjectIdentifier(_ID_TIME_STAMP_TOKEN_))
                Dim wha As Asn1Sequence = DirectCast(aIn.ReadObject(), Asn1Sequence)

                vPKIData.Add(New DerSet(wha))
                vTSA.Add(New DerSequence(vPKIData))

                Dim aInStatus As Asn1InputStream = New Asn1InputStream(New MemoryStream(timestamptoken))

                Dim vStatus As Asn1EncodableVector = New Asn1EncodableVector()
                vStatus.Add(New DerObjectIdentifier("1.2.840.113549.1.9.16.2.25"))

                Dim wha_STATUS As Asn1Sequence = DirectCast(aInStatus.ReadObject(), Asn1Sequence)
                vStatus.Add(New DerSet(wha_STATUS))
                vTSA.Add(New DerSequence(vStatus))

                '************ ADD TIMESTAMPING TO SIGNER INFORMATION **************************************************

                signer = SignerInformation.ReplaceUnsignedAttributes(signer, New Org.BouncyCastle.Asn1.Cms.AttributeTable(vTSA))

                ' The timestamped signer is appended after the unmatched ones, so its position in
                ' the signer set can change.
                list.Add(signer)

                signed = CmsSignedData.ReplaceSigners(signed, New SignerInformationStore(list))

                ' ReplaceSigners keeps content and certificates. The unsigned attribute table
                ' built above replaces any unsigned attributes the signer already had.
                resultArray = signed.GetEncoded()

            Catch ex As Exception
                LastError = ex.Message
            End Try

            Return resultArray
        End Function

#End Region

    End Class

#End Region

End Namespace
