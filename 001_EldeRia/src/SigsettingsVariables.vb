''' <summary>
''' Holds shared, mutable signature settings that any code can read or change, with defaults of
''' empty text, timestamping and revocation-list inclusion off, and numeric codes 2 and 1.
''' </summary>
Public Module SigsettingsVariables
    Public dSignCertSerial As String = ""
    Public dSignCertDetails As String = ""
    Public dSignatureImagePath As String = ""
    Public dEnableTS As Boolean = False
    Public dIncludeCRL As Boolean = False
    Public dTSA_URL As String = ""
    Public dLocation As String = ""
    Public dReason As String = ""
    Public dContact As String = ""
    Public dHashAlgo As Integer = 2
    Public dSigFormat As Integer = 1
    Public textSettings_Flag As Integer = 0
    Public SignatureText As String = ""
End Module
