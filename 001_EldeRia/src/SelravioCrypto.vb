Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Signing with a certificate of the My store, chosen by serial number (members of iSelravioCrytpto
''' that DotNetFunctions forwards to). A serial number that no certificate (with its private key)
''' of the store carries gives Nothing; other failures raise, and DotNetFunctions turns them into Nothing.
''' </summary>
Friend Class SelravioCrypto

    Public ReadOnly Property PFXSerial(ByVal PFXPath As String, ByVal pass As String) As String
        Get
            Return New X509Certificate2(PFXPath, pass).SerialNumber
        End Get
    End Property

    ''' <summary>
    ''' CMS (PKCS #7) signature of the data, HashType as Crypto.HashTypes.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
        Get
            Dim cert As X509Certificate2 = CertificateWithPrivateKey(CertificateSerialNumber)
            If cert Is Nothing Then Return Nothing
            Return Crypto.CMS_Signature(UniCodeData, New X509Certificate2Collection(cert), HashType, Detached)
        End Get
    End Property

    ''' <summary>
    ''' The CMS signature with a counter-signature of its first signer by the certificate added.
    ''' </summary>
    Public ReadOnly Property CounterSign_CMSSignature(ByVal CertificateSerialNumber As String, ByVal PKCS7Data() As Byte, Optional ByVal HashType As Integer = 1) As Byte()
        Get
            Dim cert As X509Certificate2 = CertificateWithPrivateKey(CertificateSerialNumber)
            If cert Is Nothing Then Return Nothing
            Dim signedCms As New SignedCms
            signedCms.Decode(PKCS7Data)
            Dim signer As New CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, cert)
            signer.DigestAlgorithm = New Oid(CryptoConfig.MapNameToOID(CType(HashType, HashTypes).ToString))
            signer.SignedAttributes.Add(New Pkcs9SigningTime(Date.Now))
            signedCms.SignerInfos(0).ComputeCounterSignature(signer)
            Return signedCms.Encode()
        End Get
    End Property

    ''' <summary>
    ''' PKCS #1 RSA signature of a hash; its length tells the hash algorithm (MD5, SHA-1, SHA-256,
    ''' SHA-384, SHA-512). The certificate is found by serial number or fingerprint (thumbprint).
    ''' </summary>
    Public ReadOnly Property SignHashBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash As Byte()) As Byte()
        Get
            Dim cert As X509Certificate2 = CertObj(SerialNumber, FingerPrint)
            If cert Is Nothing Then Return Nothing
            Dim hashName As String = "SHA1"
            Select Case Hash.Length
                Case 16
                    hashName = "MD5"
                Case 32
                    hashName = "SHA256"
                Case 48
                    hashName = "SHA384"
                Case 64
                    hashName = "SHA512"
            End Select
            Return CType(cert.PrivateKey, RSACryptoServiceProvider).SignHash(Hash, CryptoConfig.MapNameToOID(hashName))
        End Get
    End Property

    ''' <summary>
    ''' Answer to an Authenticode time-stamp request (SEQUENCE of the type 1.3.6.1.4.1.311.3.2.1,
    ''' attributes and a ContentInfo with the signature to stamp; DER or, as sent over HTTP, Base64):
    ''' that signature signed with the certificate as PKCS #7, the signing time among its attributes.
    ''' </summary>
    Public ReadOnly Property AuthenticodeTimeStamp(ByVal CertificateSerialNumber As String, ByVal AuthenticodeRequest() As Byte, Optional ByVal HashType As Integer = 1) As Byte()
        Get
            If AuthenticodeRequest(0) <> &H30 Then
                AuthenticodeRequest = Convert.FromBase64String(Text.Encoding.ASCII.GetString(AuthenticodeRequest))
            End If
            Dim request As Org.BouncyCastle.Asn1.Asn1Sequence = Org.BouncyCastle.Asn1.Asn1Sequence.GetInstance(AuthenticodeRequest)
            Dim content As Org.BouncyCastle.Asn1.Cms.ContentInfo = Org.BouncyCastle.Asn1.Cms.ContentInfo.GetInstance(request(request.Count - 1))
            Return CMS_Signature(CertificateSerialNumber, Org.BouncyCastle.Asn1.Asn1OctetString.GetInstance(content.Content).GetOctets(), HashType, False)
        End Get
    End Property

End Class
