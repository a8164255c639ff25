Namespace SelravioBurg.Timestamping
    ''' <summary>
    ''' What a signature's RFC 3161 time-stamp token says: its time, accuracy, serial number and
    ''' policy. New throws when the bytes are no token, or when the token does not verify against
    ''' the TSA certificate it carries.
    ''' </summary>
    <Serializable()> Public Class TimestampInfo
        ''' <summary>The time stamped (genTime), in UTC.</summary>
        Public Time As Date
        ''' <summary>Nothing when the token states no accuracy.</summary>
        Public Accuracy As TimestampAccuracy = Nothing
        Public SerialNumber As String = ""
        Public PolicyOid As String = ""

        Public Sub New(ByVal timeStampToken() As Byte)
            Dim token As New Org.BouncyCastle.Tsp.TimeStampToken(New Org.BouncyCastle.Cms.CmsSignedData(timeStampToken))
            For Each tsaCert As Org.BouncyCastle.X509.X509Certificate In token.GetCertificates("Collection").GetMatches(token.SignerID)
                token.Validate(tsaCert)
            Next
            Time = token.TimeStampInfo.GenTime
            SerialNumber = token.TimeStampInfo.SerialNumber.ToString()
            PolicyOid = token.TimeStampInfo.Policy
            If token.TimeStampInfo.GenTimeAccuracy IsNot Nothing Then
                Accuracy = New TimestampAccuracy
                Accuracy.Seconds = CStr(token.TimeStampInfo.GenTimeAccuracy.Seconds)
                Accuracy.Milliseconds = CStr(token.TimeStampInfo.GenTimeAccuracy.Millis)
                Accuracy.Microseconds = CStr(token.TimeStampInfo.GenTimeAccuracy.Micros)
            End If
        End Sub
    End Class
End Namespace
