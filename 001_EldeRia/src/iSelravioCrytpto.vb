' Defines a contract for certificate-based cryptography: RSA encryption and decryption, hashing,
' signing and verifying hashes, CMS signatures, timestamp requests, countersigning, Authenticode
' timestamps, key and certificate lookup, and event-log writing. Certificates are chosen by serial
' number, and the key and certificate members also take a fingerprint. Most operations are
' parameterized read-only properties rather than functions, and some members carry DispId
' attributes for COM dispatch.
Imports System
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices

Public Interface iSelravioCrytpto

    ''' <summary>
    ''' DispId fixes the dispatch ID that late-bound COM clients use for this member; members
    ''' without it get IDs assigned automatically.
    ''' </summary>
    <DispId(1)> Function [info]() As Integer

    '' @{ Cryptography 
    ReadOnly Property [DecryptPrivateKeyBA](ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal InputData() As Byte, Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte()
    ''' <summary>
    ''' DoNotUsePKCS1 defaults to False here as in DecryptPrivateKeyBA. RSA decryption only succeeds
    ''' with the padding used to encrypt, so both calls need the same value.
    ''' </summary>
    ReadOnly Property [EncryptPublicKeyBA](ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal InputData() As Byte, Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte()
    ''' <summary>
    ''' Hastype is a plain Integer defaulting to 1, not the HashAlgorithm enum.
    ''' </summary>
    ReadOnly Property [Hash](ByVal String2Hash As String, Optional ByVal Hastype As Integer = 1) As Byte()
    ReadOnly Property [SignHashBA](ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash As Byte()) As Byte()

    ReadOnly Property PFXSerial(ByVal PFXPath As String, ByVal pass As String) As String

    ''' <summary>
    ''' The three CMS members differ only in their input (a file path, a byte array or a string),
    ''' and Detached defaults to True in each.
    ''' </summary>
    ReadOnly Property CMS_SignatureFile(ByVal CertificateSerialNumber As String, ByVal FilePath As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()

    ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()

    ReadOnly Property [CMS_SignaturePlain](ByVal CertificateSerialNumber As String, ByVal Data As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    ReadOnly Property [VB6Signature](ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    '' @{ Timestamp

    <DispId(19)> Function [makeTSA](ByVal Hash() As Byte, Optional ByVal URL As String = "http://SelravioTimestamper") As Byte()

    ReadOnly Property [CounterSign_CMSSignature](ByVal CertificateSerialNumber As String, ByVal PKCS7Data() As Byte, Optional ByVal HashType As Integer = 1) As Byte()

    '' @{ Protected network functions

    <DispId(21)> Function [GetPrivateKey](ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean

    ''' <summary>
    ''' Both private-key getters return success as a Boolean and hand back the certificate and key
    ''' through ByRef arguments.
    ''' </summary>
    <DispId(22)> Function [GetPrivateKeyNET](ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean

    '' @{ AuthentiCode

    ReadOnly Property [AuthenticodeTimeStamp](ByVal CertificateSerialNumber As String, ByVal AuthenticodeRequest() As Byte, Optional ByVal HashType As Integer = 1) As Byte()

    '' Certificate
    ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte()
    ReadOnly Property [CertObj](ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2

    <DispId(26)> Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As Integer = 4, Optional ByVal EventID As Integer = 0)

    ' ------ check signature
    ReadOnly Property [SignedHashBA_Valid](ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash() As Byte, ByVal Signature() As Byte) As Boolean

    ' ------ get public key
    <DispId(28)> Function [GetPublicKey](ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PublicKey As RSACryptoServiceProvider) As Boolean

    <DispId(29)> Function [GetPublicKeyNET](ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PublicKey As RSACryptoServiceProvider) As Boolean
End Interface
