Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Test certificates made once per machine with openssl (PFX in the legacy format Mono reads) in a
''' folder under the user's local application data. Signer is also put with its private key into Mono's CurrentUser\My
''' store through certmgr; TimeStamping (extended key usage timeStamping, critical) is for the local
''' time-stamp server; LocalTimestamper, a certificate like it put into the store, is for the locally
''' installed timestamper, and its test takes it out again.
''' </summary>
Public Class TestCertificate
    Public Const Password As String = "test"

    Public ReadOnly PfxPath As String
    Public ReadOnly Certificate As X509Certificate2

    Private Shared _signer As TestCertificate
    Private Shared _timeStamping As TestCertificate
    Private Shared _localTimestamper As TestCertificate

    Public Shared ReadOnly Property Signer As TestCertificate
        Get
            If _signer Is Nothing Then
                _signer = New TestCertificate("Security Test Signer", "keyUsage=digitalSignature,nonRepudiation,keyEncipherment,dataEncipherment", True)
            End If
            Return _signer
        End Get
    End Property

    Public Shared ReadOnly Property TimeStamping As TestCertificate
        Get
            If _timeStamping Is Nothing Then
                _timeStamping = New TestCertificate("Security Test TSA", "extendedKeyUsage=critical,timeStamping", False)
            End If
            Return _timeStamping
        End Get
    End Property

    Public Shared ReadOnly Property LocalTimestamper As TestCertificate
        Get
            If _localTimestamper Is Nothing Then
                _localTimestamper = New TestCertificate("Security Test Local TSA", "extendedKeyUsage=critical,timeStamping", True)
            End If
            Return _localTimestamper
        End Get
    End Property

    Public ReadOnly Property Thumbprint As String
        Get
            Return Certificate.Thumbprint
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            Return Certificate.SerialNumber
        End Get
    End Property

    Private Sub New(commonName As String, extension As String, inStore As Boolean)
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "security-test-certificates", commonName.Replace(" ", ""))
        PfxPath = Path.Combine(folder, "cert.pfx")
        ' Mono's store now and then attaches no private key to an imported certificate, and always fails
        ' for that key: such a certificate leaves the store and a new key is made.
        Dim keysMade As Integer = 0
        Do While Not File.Exists(PfxPath) OrElse (inStore AndAlso Not IsInStore(New X509Certificate2(PfxPath, Password).Thumbprint))
            If File.Exists(PfxPath) Then RemoveFromStore(New X509Certificate2(PfxPath, Password).Thumbprint)
            keysMade += 1
            If keysMade > 5 Then Throw New InvalidOperationException("Mono's CurrentUser\My store kept the private key of none of 5 certificates made for " & commonName)
            Directory.CreateDirectory(folder)
            Run(folder, "openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 3650 -subj ""/CN=" & commonName & """ -addext """ & extension & """")
            Run(folder, "openssl", "pkcs12 -export -legacy -inkey key.pem -in cert.pem -out cert.pfx -passout pass:" & Password)
            Run(folder, "openssl", "x509 -in cert.pem -outform DER -out cert.cer")
            If inStore Then
                Run(folder, "certmgr", "-importKey -c -p " & Password & " My cert.pfx")
                Run(folder, "certmgr", "-add -c My cert.cer")
            End If
        Loop
        Certificate = New X509Certificate2(PfxPath, Password, X509KeyStorageFlags.Exportable)
    End Sub

    Private Shared Function IsInStore(thumbprint As String) As Boolean
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Try
            Return store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False).Cast(Of X509Certificate2).Any(Function(c) c.HasPrivateKey)
        Finally
            store.Close()
        End Try
    End Function

    Public Shared Sub RemoveFromStore(thumbprint As String)
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        Try
            store.RemoveRange(store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False))
        Finally
            store.Close()
        End Try
    End Sub

    Private Shared Sub Run(folder As String, program As String, arguments As String)
        Dim start As New ProcessStartInfo(program, arguments) With {
            .WorkingDirectory = folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using started As Process = Process.Start(start)
            Dim output As String = started.StandardOutput.ReadToEnd() & started.StandardError.ReadToEnd()
            started.WaitForExit()
            If started.ExitCode <> 0 Then Throw New InvalidOperationException(program & " " & arguments & ": " & output)
        End Using
    End Sub
End Class
