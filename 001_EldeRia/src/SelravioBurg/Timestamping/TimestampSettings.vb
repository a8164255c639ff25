Namespace SelravioBurg.Timestamping
    ''' <summary>
    ''' Where and how CadesSignature asks an RFC 3161 time-stamp server (TSA) for a signature time
    ''' stamp. ServerUrl Nothing means no time stamp.
    ''' </summary>
    <Serializable()> Public Class TimestampSettings
        Public Property ServerUrl As String = Nothing
        ''' <summary>Basic authentication is sent when UserName is set.</summary>
        Public Property UserName As String = ""
        Public Property Password As String = ""
        ''' <summary>The policy asked of the TSA; Nothing asks for none.</summary>
        Public Property PolicyOid As System.Security.Cryptography.Oid = Nothing
        Public Property HashAlgorithm As SelravioBurg.HashAlgorithm = SelravioBurg.HashAlgorithm.SHA256
        ''' <summary>Client certificate for TSAs that require one.</summary>
        Public Property AuthenticationCertificate As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        Public Property UseNonce As Boolean = True
        ''' <summary>Request timeout in milliseconds.</summary>
        Public Property ServerTimeout As Integer = 30000
    End Class
End Namespace
