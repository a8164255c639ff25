' Stand-in for the maker's locally installed timestamper, the COM component SelravioCertInstaller.TSA,
' which can't be had here. EldeRia's TSA.SendTsaWebRequest creates it by ProgId (CreateObject) for the
' URI "http://SelravioTimestamper" and calls only the members below. It stamps with the certificate of
' the CurrentUser\My store that has its private key and the critical extended key usage timeStamping.
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Tsp

Public Class TSA

    Private Const TimeStampingOid As String = "1.3.6.1.5.5.7.3.8"
    Private Const PolicyOid As String = "2.999.1"

    ''' <summary>
    ''' Set by the caller around POSTURL. The responses of this stand-in carry no label either way.
    ''' </summary>
    Public Property Disable_AddTimeStampTokenLabel As Boolean

    ''' <summary>
    ''' How many certificates it can stamp with: 0 when it can't stamp.
    ''' </summary>
    Public ReadOnly Property info As Integer
        Get
            Return StampingCertificates().Length
        End Get
    End Property

    ''' <summary>
    ''' The RFC 3161 time-stamp response (status granted, a token over the hash) as upper-case hex. The
    ''' hash comes as hex; its length picks the algorithm (16, 20, 32, 48, 64 bytes: MD5, SHA-1, SHA-256,
    ''' SHA-384, SHA-512). Another length gives "". The timestamper answers itself: the URL and the third
    ''' argument are not used.
    ''' </summary>
    Public Function POSTURL(ByVal url As String, ByVal hexHash As String, ByVal unused As String) As String
        Dim hash() As Byte = Org.BouncyCastle.Utilities.Encoders.Hex.Decode(hexHash)
        Dim algorithm As String
        Select Case hash.Length
            Case 16 : algorithm = TspAlgorithms.MD5
            Case 20 : algorithm = TspAlgorithms.Sha1
            Case 32 : algorithm = TspAlgorithms.Sha256
            Case 48 : algorithm = TspAlgorithms.Sha384
            Case 64 : algorithm = TspAlgorithms.Sha512
            Case Else : Return ""
        End Select

        Dim signer As X509Certificate2 = StampingCertificates().First
        Dim certificate As Org.BouncyCastle.X509.X509Certificate = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(signer)
        Dim key As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = Org.BouncyCastle.Security.DotNetUtilities.GetKeyPair(signer.PrivateKey).Private
        Dim tokenGenerator As New TimeStampTokenGenerator(key, certificate, TspAlgorithms.Sha256, PolicyOid)
        tokenGenerator.SetCertificates(Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection",
            New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters({certificate})))
        Dim requestGenerator As New TimeStampRequestGenerator
        requestGenerator.SetCertReq(True)
        Dim request As TimeStampRequest = requestGenerator.Generate(algorithm, hash)
        Dim response As TimeStampResponse = New TimeStampResponseGenerator(tokenGenerator, TspAlgorithms.Allowed).Generate(
            request, Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.UtcNow.Ticks), DateTime.UtcNow)
        Return Org.BouncyCastle.Utilities.Encoders.Hex.ToHexString(response.GetEncoded()).ToUpperInvariant
    End Function

    Private Shared Function StampingCertificates() As X509Certificate2()
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Try
            Return store.Certificates.Cast(Of X509Certificate2).Where(
                Function(c) c.HasPrivateKey AndAlso c.Extensions.OfType(Of X509EnhancedKeyUsageExtension).Any(
                    Function(usage) usage.Critical AndAlso usage.EnhancedKeyUsages.Cast(Of Security.Cryptography.Oid).Any(Function(oid) oid.Value = TimeStampingOid))).ToArray
        Finally
            store.Close()
        End Try
    End Function

End Class
