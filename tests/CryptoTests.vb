Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

' EldeRia.Crypto is written in full: BouncyCastle has a namespace "crypto" too. Crypto checks the
' licence when first used, so every test runs behind the check.
Public Class CryptoTests
    Implements IDisposable

    Private ReadOnly _signer As X509Certificate2 = TestCertificate.Signer.Certificate
    Private ReadOnly _evaluation As New EvaluationOver

    Public Sub Dispose() Implements IDisposable.Dispose
        _evaluation.Dispose()
    End Sub

    <Fact>
    Public Sub TextEncryptedWithAPasswordComesBackOnlyWithIt()
        Dim encrypted As String = EldeRia.Crypto.Encrypt("Hello World", "secret")
        Assert.Equal("4Qtin/YFpgQKG2O7AY7+sA==", encrypted)
        Assert.Equal("Hello World", EldeRia.Crypto.Decrypt(encrypted, "secret"))
        Assert.Equal("", EldeRia.Crypto.Decrypt(encrypted, "other"))
        Assert.Equal("", EldeRia.Crypto.Decrypt("not base64!", "secret"))
        ' Without a password the built-in key serves; of a password only the first 24 characters count.
        Assert.NotEqual(encrypted, EldeRia.Crypto.Encrypt("Hello World"))
        Assert.Equal("Hello World", EldeRia.Crypto.Decrypt(EldeRia.Crypto.Encrypt("Hello World")))
        Assert.Equal("Hello World", EldeRia.Crypto.Decrypt(EldeRia.Crypto.Encrypt("Hello World", "abcdefghijklmnopqrstuvwxA"), "abcdefghijklmnopqrstuvwxB"))
    End Sub

    <Fact>
    Public Sub EnvelopeForTheStoreCertificateOpensWithItsPrivateKey()
        Dim recipients As New X509Certificate2Collection(_signer)
        Dim envelope() As Byte = EldeRia.Crypto.EncryptWithCerts("Hello envelope", recipients)
        Assert.Equal("Hello envelope", EldeRia.Crypto.DecryptWithCerts(envelope))
        Dim failure As String = "", names() As String = Nothing
        Assert.Equal(Encoding.ASCII.GetBytes("Hello envelope"), EldeRia.Crypto.DecryptBytesWithCerts(envelope, failure, names))
        Assert.Equal({_signer.Subject}, names)

        Dim plainFile As String = Path.GetTempFileName
        Try
            File.WriteAllText(plainFile, "file content")
            Dim fileEnvelope() As Byte = EldeRia.Crypto.EncryptFileWithCerts(plainFile, recipients, names)
            Assert.True(EldeRia.Crypto.Had_Private_key_While_Encrypting)
            Assert.Equal(File.ReadAllBytes(plainFile), EldeRia.Crypto.DecryptBytesWithCerts(fileEnvelope, failure))
            Assert.Equal("", failure)
        Finally
            File.Delete(plainFile)
        End Try
    End Sub

    <Fact>
    Public Sub EnvelopeThatNoKeyHereOpensGivesNothingAndTheReason()
        ' The time-stamping test certificate is not in the store.
        Dim envelope() As Byte = EldeRia.Crypto.EncryptWithCerts("secret text", New X509Certificate2Collection(TestCertificate.TimeStamping.Certificate))
        Assert.NotEmpty(envelope)
        Dim failure As String = ""
        Assert.Equal("", EldeRia.Crypto.DecryptWithCerts(envelope, failure))
        Assert.NotEqual("", failure)
        failure = ""
        Assert.Empty(EldeRia.Crypto.DecryptBytesWithCerts(envelope, failure))
        Assert.NotEqual("", failure)
    End Sub

    <Fact>
    Public Sub StoreCertificateIsFoundByThumbprintSerialAndIssuer()
        Dim thumbprint As String = _signer.Thumbprint
        Assert.Contains(thumbprint, EldeRia.Crypto.AllCerts("10").Cast(Of X509Certificate2).Select(Function(c) c.Thumbprint))
        Assert.Contains(thumbprint, EldeRia.Crypto.AllCerts("sign").Cast(Of X509Certificate2).Select(Function(c) c.Thumbprint))
        ' The store and the .cer files of a folder, filtered by the issuer's CN to the one file's.
        Dim folder As String = Path.GetDirectoryName(TestCertificate.TimeStamping.PfxPath)
        Dim chosen As X509Certificate2Collection = EldeRia.Crypto.AllChoosenCerts("10", False, False, folder, Issuer_CN_contains:="Security Test TSA")
        Assert.Equal(TestCertificate.TimeStamping.Thumbprint, chosen.Cast(Of X509Certificate2).Single.Thumbprint)
        Assert.Empty(EldeRia.Crypto.AllChoosenCerts("10", False, False, folder, Issuer_CN_contains:="No Such Issuer"))
        Assert.Equal(thumbprint, EldeRia.Crypto.CertObj("", thumbprint).Thumbprint)
        Assert.Equal(thumbprint, EldeRia.Crypto.CertObj(_signer.SerialNumber, "").Thumbprint)
        Assert.True(EldeRia.Crypto.CertificateWithPrivateKey(_signer.SerialNumber).HasPrivateKey)
        ' CertBA exports only a valid certificate (trusted chain); the self-signed one is not.
        Assert.Empty(EldeRia.Crypto.CertBA(_signer.SerialNumber, thumbprint))
    End Sub

    <Fact>
    Public Sub CmsSignatureAttachedDetachedAndPemNameTheSigner()
        Dim storeSigner As New X509Certificate2Collection(EldeRia.Crypto.CertObj("", _signer.Thumbprint))
        Dim data() As Byte = Encoding.ASCII.GetBytes("data to sign")
        Dim content() As Byte = Nothing

        Dim attached As SignerInfo = EldeRia.Crypto.CMS_Signer(EldeRia.Crypto.CMS_Signature(data, storeSigner, 2, False, "C:\docs\doc.txt"), content)
        Assert.Equal(_signer.Thumbprint, attached.Certificate.Thumbprint)
        Assert.Equal(data, content)
        Assert.Equal("2.16.840.1.101.3.4.2.1", attached.DigestAlgorithm.Value)
        Assert.Contains("doc.txt", attached.SignedAttributes.Cast(Of CryptographicAttributeObject).
                        Where(Function(a) a.Oid.Value = "1.3.6.1.4.1.311.88.2.1").Select(Function(a) New Pkcs9DocumentName(a.Values(0).RawData).DocumentName))

        Dim detached() As Byte = EldeRia.Crypto.CMS_Signature(data, storeSigner, 1, True)
        Dim check As New SignedCms(New ContentInfo(data), True)
        check.Decode(detached)
        check.CheckSignature(True)
        Assert.Equal("1.3.14.3.2.26", check.SignerInfos(0).DigestAlgorithm.Value)
        ' CMS_Signer reads signatures that hold their content only.
        Assert.Null(EldeRia.Crypto.CMS_Signer(detached, content))

        Dim pem As String = Encoding.ASCII.GetString(EldeRia.Crypto.CMS_Signature("short text to sign", storeSigner, 2, False, "", "", True))
        Assert.StartsWith("-----BEGIN PKCS7-----" & vbLf, pem)
        Assert.EndsWith(vbLf & "-----END PKCS7-----", pem)
        Assert.All(pem.Split(ChrW(10)), Sub(line) Assert.InRange(line.Length, 1, 65))
        Assert.Equal(_signer.Thumbprint, EldeRia.Crypto.CMS_Signer(Encoding.ASCII.GetBytes(pem), content).Certificate.Thumbprint)
        Assert.Equal("short text to sign", Encoding.ASCII.GetString(content))
    End Sub

    <Fact>
    Public Sub CmsSignerRefusesAChangedContent()
        Dim storeSigner As New X509Certificate2Collection(EldeRia.Crypto.CertObj("", _signer.Thumbprint))
        Dim signed() As Byte = EldeRia.Crypto.CMS_Signature(Encoding.ASCII.GetBytes("pay 100"), storeSigner, 2)
        signed(Encoding.ASCII.GetString(signed).IndexOf("pay 100") + 4) = CByte(AscW("9"c))
        Dim content() As Byte = Nothing
        Assert.Null(EldeRia.Crypto.CMS_Signer(signed, content))
        Assert.Empty(content)
    End Sub

    <Fact>
    Public Sub PasswordsMixAllFourGroupsAndMd5HashesUtf16()
        Dim password As String = EldeRia.Crypto.Generate(12)
        Assert.Equal(12, password.Length)
        For Each group As String In {"[a-z]", "[A-Z]", "[0-9]", "[*$\-+?_&=!%{}/]"}
            Assert.Matches(group, password)
        Next
        Assert.NotEqual(password, EldeRia.Crypto.Generate(12))
        Assert.Equal(8, EldeRia.Crypto.Generate(3).Length)
        Assert.Equal("zhRzz4DGs/2o49/ABq3DFQ==", EldeRia.Crypto.GenerateMD5Hash("abc"))
        Assert.Equal("CE1473CF80C6B3FDA8E3DFC006ADC315", EldeRia.Crypto.GenerateMD5Hash("abc", False))
    End Sub

End Class
