''' <summary>
''' Wraps SelravioCrypto for PFX serial lookup, CMS signing and countersigning, hash signing and
''' Authenticode time-stamping, and passes log messages to PlainHelper.WriteEventLog. Each read-only
''' property builds a fresh SelravioCrypto, forwards its arguments unchanged and drops the
''' reference, so no state is shared and calls can come in any order. Every member runs under On
''' Error Resume Next and clears Err, so no error reaches the caller.
''' </summary>
Public Class DotNetFunctions
    Public Shared ReadOnly Property PFXSerial(PFXPath As String, pass As String) As String
        Get
            On Error Resume Next
            Dim ac As New SelravioCrypto
            ' If construction or this call fails, execution resumes and the result stays Nothing,
            ' so callers must test for Nothing instead of catching an exception.
            PFXSerial = ac.PFXSerial(PFXPath, pass)
            ac = Nothing
            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property CMS_Signature(CertificateSerialNumber As String, Data As Object, Optional HashType As Integer = 1, Optional Detached As Boolean = True) As Byte()
        Get
            On Error Resume Next
            Dim ac As New SelravioCrypto
            CMS_Signature = ac.CMS_Signature(CertificateSerialNumber, Data, HashType, Detached)
            ac = Nothing
            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property CounterSign_CMSSignature(CertificateSerialNumber As String, PKCS7Data() As Byte, Optional HashType As Integer = 1) As Byte()
        Get
            On Error Resume Next
            Dim ac As New SelravioCrypto
            CounterSign_CMSSignature = ac.CounterSign_CMSSignature(CertificateSerialNumber, PKCS7Data, HashType)
            ac = Nothing
            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property SignHashBA(SerialNumber As String, FingerPrint As String, Hash() As Byte) As Byte()
        Get
            On Error Resume Next
            Dim ac As New SelravioCrypto
            SignHashBA = ac.SignHashBA(SerialNumber, FingerPrint, Hash)
            ac = Nothing
            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property AuthenticodeTimeStamp(CertificateSerialNumber As String, AuthenticodeRequest() As Byte, Optional HashType As Integer = 1) As Byte()
        Get
            On Error Resume Next
            Dim ac As New SelravioCrypto
            AuthenticodeTimeStamp = ac.AuthenticodeTimeStamp(CertificateSerialNumber, AuthenticodeRequest, HashType)
            ac = Nothing
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Unlike the properties this is an instance method, so callers need a DotNetFunctions object.
    ''' </summary>
    Public Sub WriteEventLog(Value As String, Optional AModule As String = "Selravio", Optional EType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As Integer = 0)
        On Error Resume Next
        PlainHelper.WriteEventLog(Value, AModule, EType, EventID)
        Err.Clear()
    End Sub
End Class
