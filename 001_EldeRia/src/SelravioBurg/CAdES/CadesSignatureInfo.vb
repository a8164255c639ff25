Imports System
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports EldeRia.SelravioBurg.Timestamping

Namespace SelravioBurg.CAdES
''' <summary>
''' Holds the outcome of checking a CAdES signature: hash algorithm, signer certificate, validity,
''' timestamp status and details, reason and signing time. Each new instance also hooks MyHandler to
''' the AppDomain's unhandled-exception event.
''' </summary>
<Serializable>
Public Class CadesSignatureInfo
    Public Property HashAlgorithm As Oid
    Public Property SignatureCertificate As X509Certificate2 = Nothing
    Public Property SignatureIsTimestamped As Boolean = False
    Public Property SignatureIsValid As Boolean = False
    Public Property SignatureReason As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Date yields Date.MinValue, not a null value.
    ''' </summary>
    Public Property SignatureTime As Date = Nothing
    Public TimestampInfo As TimestampInfo

    Public Sub New()
        ' Removing first keeps one subscription per AppDomain however many instances are built,
        ' because delegates to the same shared method compare equal.
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
        AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
    End Sub

    Public Shared Sub MyHandler(ByVal sender As System.Object, ByVal args As UnhandledExceptionEventArgs)
        Err.Clear()
    End Sub

End Class
End Namespace
