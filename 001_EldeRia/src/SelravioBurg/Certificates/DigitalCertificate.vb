Imports System.Security.Cryptography.X509Certificates

Namespace SelravioBurg.Certificates
    ''' <summary>
    ''' Certificate helpers of the CAdES signing: the signer's CRL and the PIN logon to a token's key
    ''' container.
    ''' </summary>
    Public Class DigitalCertificate
        ''' <summary>The PIN of the smart card or token being logged on to; cleared after the logon.</summary>
        Public Shared SmartCardPin As String = ""
        ''' <summary>Set before LogOnEToken; False afterwards when the logon failed.</summary>
        Public Shared useSmartCardPIN As Boolean = False

        ''' <summary>
        ''' The CRL (as served, normally DER) from the first HTTP(S) address of the certificate's CRL
        ''' distribution points; an empty array when it names none or none can be fetched.
        ''' </summary>
        Public Shared Function Crl_BA_fromURL(ByVal cert As X509Certificate2) As Byte()
            Dim result() As Byte = New Byte(-1) {}
            Try
                Dim extension As Org.BouncyCastle.Asn1.Asn1OctetString = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(cert).GetExtensionValue(Org.BouncyCastle.Asn1.X509.X509Extensions.CrlDistributionPoints)
                If extension Is Nothing Then Return result
                Dim points As Org.BouncyCastle.Asn1.X509.CrlDistPoint = Org.BouncyCastle.Asn1.X509.CrlDistPoint.GetInstance(Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(extension.GetOctets()))
                For Each point As Org.BouncyCastle.Asn1.X509.DistributionPoint In points.GetDistributionPoints()
                    If point.DistributionPointName Is Nothing OrElse point.DistributionPointName.PointType <> Org.BouncyCastle.Asn1.X509.DistributionPointName.FullName Then Continue For
                    For Each name As Org.BouncyCastle.Asn1.X509.GeneralName In Org.BouncyCastle.Asn1.X509.GeneralNames.GetInstance(point.DistributionPointName.Name).GetNames()
                        If name.TagNo <> Org.BouncyCastle.Asn1.X509.GeneralName.UniformResourceIdentifier Then Continue For
                        Dim url As String = name.Name.ToString()
                        If Not url.ToLower.StartsWith("http") Then Continue For
                        Try
                            Using client As New WebClientWithTimeout
                                result = client.DownloadData(url)
                            End Using
                            If result.Length > 0 Then Return result
                        Catch ex As Exception
                            result = New Byte(-1) {}
                        End Try
                    Next
                Next
            Catch ex As Exception
                result = New Byte(-1) {}
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Logs on to the key container of the certificate's private key with the PIN (Crypto's
        ''' card logon); useSmartCardPIN is False afterwards when that failed.
        ''' </summary>
        Public Shared Sub LogOnEToken(ByRef cert As X509Certificate2, ByVal PIN As String)
            useSmartCardPIN = Crypto.Logon2Card(cert, PIN)
        End Sub
    End Class
End Namespace
