Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports BC = Org.BouncyCastle

' EldeRia.Crypto is written in full: BouncyCastle has a namespace "crypto" too. Crypto checks the
' licence when first used, so every test runs behind the check.
Public Class CryptoTests
    Implements IDisposable

    ''' <summary>
    ''' The store's signing certificate serves the envelope, lookup and CMS tests.
    ''' </summary>
    Private ReadOnly _signer As X509Certificate2 = TestCertificate.Signer.Certificate
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this lives for one test and is disposed after
    ''' it in Dispose.
    ''' </summary>
    Private ReadOnly _evaluation As New EvaluationOver

    Public Sub Dispose() Implements IDisposable.Dispose
        _evaluation.Dispose()
    End Sub

    <Fact>
    Public Sub TextEncryptedWithAPasswordComesBackOnlyWithIt()
        ' Encrypting with a password is deterministic: the same text and password always give this
        ' fixed Base64 text, so no random IV or salt is mixed in.
        Dim encrypted As String = EldeRia.Crypto.Encrypt("Hello World", "secret")
        Assert.Equal("4Qtin/YFpgQKG2O7AY7+sA==", encrypted)
        Assert.Equal("Hello World", EldeRia.Crypto.Decrypt(encrypted, "secret"))
        ' A wrong password or input that is not Base64 gives "" instead of an exception.
        Assert.Equal("", EldeRia.Crypto.Decrypt(encrypted, "other"))
        Assert.Equal("", EldeRia.Crypto.Decrypt("not base64!", "secret"))
        ' Without a password the built-in key serves; of a password only the first 24 characters count.
        Assert.NotEqual(encrypted, EldeRia.Crypto.Encrypt("Hello World"))
        Assert.Equal("Hello World", EldeRia.Crypto.Decrypt(EldeRia.Crypto.Encrypt("Hello World")))
        ' The two passwords share their first 24 characters and differ only in the 25th, A against
        ' B, so they decrypt each other.
        Assert.Equal("Hello World", EldeRia.Crypto.Decrypt(EldeRia.Crypto.Encrypt("Hello World", "abcdefghijklmnopqrstuvwxA"), "abcdefghijklmnopqrstuvwxB"))
    End Sub

    <Fact>
    Public Sub EnvelopeForTheStoreCertificateOpensWithItsPrivateKey()
        ' The only recipient is the store signer, whose private key is in the store, so
        ' DecryptWithCerts can open the envelope without being given a key.
        Dim recipients As New X509Certificate2Collection(_signer)
        Dim envelope() As Byte = EldeRia.Crypto.EncryptWithCerts("Hello envelope", recipients)
        Assert.Equal("Hello envelope", EldeRia.Crypto.DecryptWithCerts(envelope))
        ' Non-ASCII text survives the envelope round trip.
        Assert.Equal("Grüße", EldeRia.Crypto.DecryptWithCerts(EldeRia.Crypto.EncryptWithCerts("Grüße", recipients)))
        Dim failure As String = "", names() As String = Nothing
        ' DecryptBytesWithCerts also hands back, ByRef, the subjects of the recipients and the
        ' reason for any failure.
        Assert.Equal(Encoding.ASCII.GetBytes("Hello envelope"), EldeRia.Crypto.DecryptBytesWithCerts(envelope, failure, names))
        Assert.Equal({_signer.Subject}, names)

        Dim plainFile As String = Path.GetTempFileName
        Try
            File.WriteAllText(plainFile, "file content")
            Dim fileEnvelope() As Byte = EldeRia.Crypto.EncryptFileWithCerts(plainFile, recipients, names)
            ' Had_Private_key_While_Encrypting is module-wide state set by the last encryption. It
            ' is True here because the recipient's private key was in the store.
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
        ' Encrypting needs only the public certificate, so the envelope is made, though nothing
        ' here can open it.
        Assert.NotEmpty(envelope)
        Dim failure As String = ""
        ' Failure gives "" for text and an empty array for bytes, and in both cases some reason.
        Assert.Equal("", EldeRia.Crypto.DecryptWithCerts(envelope, failure))
        Assert.NotEqual("", failure)
        failure = ""
        Assert.Empty(EldeRia.Crypto.DecryptBytesWithCerts(envelope, failure))
        Assert.NotEqual("", failure)
    End Sub

    <Fact>
    Public Sub StoreCertificateIsFoundByThumbprintSerialAndIssuer()
        Dim thumbprint As String = _signer.Thumbprint
        ' Both lookup arguments list the store signer among the certificates.
        Assert.Contains(thumbprint, EldeRia.Crypto.AllCerts("10").Cast(Of X509Certificate2).Select(Function(c) c.Thumbprint))
        Assert.Contains(thumbprint, EldeRia.Crypto.AllCerts("sign").Cast(Of X509Certificate2).Select(Function(c) c.Thumbprint))
        ' The store and the .cer files of a folder, filtered by the issuer's CN to the one file's.
        Dim folder As String = Path.GetDirectoryName(TestCertificate.TimeStamping.PfxPath)
        Dim chosen As X509Certificate2Collection = EldeRia.Crypto.AllChoosenCerts("10", False, False, folder, Issuer_CN_contains:="Security Test TSA")
        Assert.Equal(TestCertificate.TimeStamping.Thumbprint, chosen.Cast(Of X509Certificate2).Single.Thumbprint)
        Assert.Empty(EldeRia.Crypto.AllChoosenCerts("10", False, False, folder, Issuer_CN_contains:="No Such Issuer"))
        ' CertObj finds a certificate by thumbprint when the serial is "", and by serial when the
        ' thumbprint is "".
        Assert.Equal(thumbprint, EldeRia.Crypto.CertObj("", thumbprint).Thumbprint)
        Assert.Equal(thumbprint, EldeRia.Crypto.CertObj(_signer.SerialNumber, "").Thumbprint)
        ' The certificate found by serial comes with its private key.
        Assert.True(EldeRia.Crypto.CertificateWithPrivateKey(_signer.SerialNumber).HasPrivateKey)
        ' CertBA exports only a valid certificate (trusted chain); the self-signed one is not.
        Assert.Empty(EldeRia.Crypto.CertBA(_signer.SerialNumber, thumbprint))
        ' The module's filters: CertFilter by the issuer's name in any case, IssuerFilter by the authority key identifier.
        Try
            ' CertFilter and IssuerFilter are module-wide, so Finally clears them; otherwise later
            ' tests would list filtered certificates.
            EldeRia.Crypto.CertFilter = "CN=Security Test Signer"
            Assert.Contains(thumbprint, EldeRia.Crypto.AllCerts("10").Cast(Of X509Certificate2).Select(Function(c) c.Thumbprint))
            EldeRia.Crypto.CertFilter = ""
            EldeRia.Crypto.IssuerFilter = CType(_signer.Extensions("2.5.29.14"), X509SubjectKeyIdentifierExtension).SubjectKeyIdentifier
            Assert.Contains(thumbprint, EldeRia.Crypto.AllCerts("10").Cast(Of X509Certificate2).Select(Function(c) c.Thumbprint))
            ' No certificate has this identifier, so the filtered list is empty.
            EldeRia.Crypto.IssuerFilter = "00112233445566778899"
            Assert.Empty(EldeRia.Crypto.AllCerts("10"))
        Finally
            EldeRia.Crypto.CertFilter = ""
            EldeRia.Crypto.IssuerFilter = ""
        End Try
    End Sub

    <Fact>
    Public Sub RevocationIsCheckedForTheAskedPartOfTheChain()
        ' A root revokes the intermediate that issued the end certificate. Both CAs and their CRLs lie in Mono's
        ' CurrentUser CA store while the test runs (Mono keeps a store's CRLs as files in the store's folder).
        Dim generator As New BC.Crypto.Generators.RsaKeyPairGenerator
        ' The chain is root, then intermediate, then end certificate, each signed by the key of
        ' the one above.
        generator.Init(New BC.Crypto.KeyGenerationParameters(New BC.Security.SecureRandom, 2048))
        Dim rootKey = generator.GenerateKeyPair, intermediateKey = generator.GenerateKeyPair
        Dim root = Issued("CN=Security Test Root", rootKey, Nothing, rootKey, True)
        Dim intermediate = Issued("CN=Security Test Intermediate", intermediateKey, root, rootKey, True)
        Dim endCertificate As New X509Certificate2(Issued("CN=Security Test End", generator.GenerateKeyPair, intermediate, intermediateKey, False).GetEncoded)
        Dim cas As New X509Certificate2Collection({New X509Certificate2(root.GetEncoded), New X509Certificate2(intermediate.GetEncoded)})
        Dim store As New X509Store(StoreName.CertificateAuthority, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        store.AddRange(cas)
        ' This is the folder in which Mono keeps the CurrentUser CA store. CRL files written there
        ' count as that store's CRLs.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "certs", "CA")
        Dim crls() As String = {Path.Combine(folder, "security-test-root.crl"), Path.Combine(folder, "security-test-intermediate.crl")}
        Try
            ' The root's CRL revokes the intermediate, while the intermediate's CRL revokes
            ' nothing, so only the chain above the end certificate is revoked.
            File.WriteAllBytes(crls(0), Crl(root, rootKey, intermediate))
            File.WriteAllBytes(crls(1), Crl(intermediate, intermediateKey))
            ' The end certificate alone (the default) is not revoked; with the entire chain its intermediate counts.
            Assert.True(EldeRia.Crypto.isCertificateCRL_valid(endCertificate))
            Assert.False(EldeRia.Crypto.isCertificateCRL_valid(endCertificate, False, True))
            ' cas(1) is the intermediate. Checked as the certificate itself, it is found in the
            ' root's CRL.
            Assert.False(EldeRia.Crypto.isCertificateCRL_valid(cas(1)))
        Finally
            ' The CAs are removed from the store and the CRL files deleted, so other tests see the
            ' store as before.
            store.RemoveRange(cas)
            store.Close()
            Array.ForEach(crls, AddressOf File.Delete)
        End Try
    End Sub

    ''' <summary>
    ''' Makes a v3 certificate with a random 64-bit serial, valid from a day ago for 30 days. It is
    ''' self-signed when issuer is Nothing. The key identifiers let chain and CRL code match issuer
    ''' and issued, and CAs get keyCertSign and cRLSign so that their certificates and CRLs are
    ''' accepted.
    ''' </summary>
    Private Shared Function Issued(subject As String, key As BC.Crypto.AsymmetricCipherKeyPair, issuer As BC.X509.X509Certificate,
                                   issuerKey As BC.Crypto.AsymmetricCipherKeyPair, isCA As Boolean) As BC.X509.X509Certificate
        Dim generator As New BC.X509.X509V3CertificateGenerator
        generator.SetSerialNumber(New BC.Math.BigInteger(64, New BC.Security.SecureRandom))
        generator.SetSubjectDN(New BC.Asn1.X509.X509Name(subject))
        generator.SetIssuerDN(If(issuer Is Nothing, New BC.Asn1.X509.X509Name(subject), issuer.SubjectDN))
        generator.SetNotBefore(Date.UtcNow.AddDays(-1))
        generator.SetNotAfter(Date.UtcNow.AddDays(30))
        generator.SetPublicKey(key.Public)
        generator.AddExtension(BC.Asn1.X509.X509Extensions.SubjectKeyIdentifier, False, New BC.X509.Extension.SubjectKeyIdentifierStructure(key.Public))
        generator.AddExtension(BC.Asn1.X509.X509Extensions.AuthorityKeyIdentifier, False, New BC.X509.Extension.AuthorityKeyIdentifierStructure(issuerKey.Public))
        generator.AddExtension(BC.Asn1.X509.X509Extensions.BasicConstraints, True, New BC.Asn1.X509.BasicConstraints(isCA))
        If isCA Then generator.AddExtension(BC.Asn1.X509.X509Extensions.KeyUsage, True, New BC.Asn1.X509.KeyUsage(BC.Asn1.X509.KeyUsage.KeyCertSign Or BC.Asn1.X509.KeyUsage.CrlSign))
        Return generator.Generate(New BC.Crypto.Operators.Asn1SignatureFactory("SHA256WithRSA", issuerKey.Private))
    End Function

    ''' <summary>
    ''' The CRL's period covers now. Each given certificate is revoked as of yesterday with reason
    ''' keyCompromise, and the authority key identifier ties the CRL to the issuer's key.
    ''' </summary>
    Private Shared Function Crl(issuer As BC.X509.X509Certificate, issuerKey As BC.Crypto.AsymmetricCipherKeyPair,
                                ParamArray revoked() As BC.X509.X509Certificate) As Byte()
        Dim generator As New BC.X509.X509V2CrlGenerator
        generator.SetIssuerDN(issuer.SubjectDN)
        generator.SetThisUpdate(Date.UtcNow.AddDays(-1))
        generator.SetNextUpdate(Date.UtcNow.AddDays(30))
        For Each certificate In revoked
            generator.AddCrlEntry(certificate.SerialNumber, Date.UtcNow.AddDays(-1), BC.Asn1.X509.CrlReason.KeyCompromise)
        Next
        generator.AddExtension(BC.Asn1.X509.X509Extensions.AuthorityKeyIdentifier, False, New BC.X509.Extension.AuthorityKeyIdentifierStructure(issuer))
        Return generator.Generate(New BC.Crypto.Operators.Asn1SignatureFactory("SHA256WithRSA", issuerKey.Private)).GetEncoded
    End Function

    <Fact>
    Public Sub CmsSignatureAttachedDetachedAndPemNameTheSigner()
        ' The signer is looked up again through CertObj so that it carries the store's private
        ' key.
        Dim storeSigner As New X509Certificate2Collection(EldeRia.Crypto.CertObj("", _signer.Thumbprint))
        Dim data() As Byte = Encoding.ASCII.GetBytes("data to sign")
        Dim content() As Byte = Nothing

        ' By the digest OIDs asserted below, the third argument 2 gives SHA-256 and 1 gives SHA-1.
        ' False keeps the content inside the signature, which CMS_Signer hands back ByRef.
        Dim attached As SignerInfo = EldeRia.Crypto.CMS_Signer(EldeRia.Crypto.CMS_Signature(data, storeSigner, 2, False, "C:\docs\doc.txt"), content)
        Assert.Equal(_signer.Thumbprint, attached.Certificate.Thumbprint)
        Assert.Equal(data, content)
        Assert.Equal("2.16.840.1.101.3.4.2.1", attached.DigestAlgorithm.Value)
        ' 1.3.6.1.4.1.311.88.2.1 is the OID of Pkcs9DocumentName. The attribute must equal
        ' "doc.txt" exactly, so only the file name of the given path is stored.
        Assert.Contains("doc.txt", attached.SignedAttributes.Cast(Of CryptographicAttributeObject).
                        Where(Function(a) a.Oid.Value = "1.3.6.1.4.1.311.88.2.1").Select(Function(a) New Pkcs9DocumentName(a.Values(0).RawData).DocumentName))

        Dim detached() As Byte = EldeRia.Crypto.CMS_Signature(data, storeSigner, 1, True)
        ' Detached, so SignedCms needs the content given to it. CheckSignature(True) checks only
        ' the signature and skips chain validation, since the signer is self-signed.
        Dim check As New SignedCms(New ContentInfo(data), True)
        check.Decode(detached)
        check.CheckSignature(True)
        Assert.Equal("1.3.14.3.2.26", check.SignerInfos(0).DigestAlgorithm.Value)
        ' CMS_Signer reads signatures that hold their content only.
        Assert.Null(EldeRia.Crypto.CMS_Signer(detached, content))

        ' The final True asks for PEM text instead of DER, here from the string overload.
        Dim pem As String = Encoding.ASCII.GetString(EldeRia.Crypto.CMS_Signature("short text to sign", storeSigner, 2, False, "", "", True))
        Assert.StartsWith("-----BEGIN PKCS7-----" & vbLf, pem)
        Assert.EndsWith(vbLf & "-----END PKCS7-----", pem)
        ' Lines of 1 to 65 characters mean the Base64 body is wrapped and no line is empty.
        Assert.All(pem.Split(ChrW(10)), Sub(line) Assert.InRange(line.Length, 1, 65))
        ' CMS_Signer reads the PEM form as well and returns the original text as content.
        Assert.Equal(_signer.Thumbprint, EldeRia.Crypto.CMS_Signer(Encoding.ASCII.GetBytes(pem), content).Certificate.Thumbprint)
        Assert.Equal("short text to sign", Encoding.ASCII.GetString(content))
    End Sub

    <Fact>
    Public Sub CmsSignerRefusesAChangedContent()
        Dim storeSigner As New X509Certificate2Collection(EldeRia.Crypto.CertObj("", _signer.Thumbprint))
        Dim signed() As Byte = EldeRia.Crypto.CMS_Signature(Encoding.ASCII.GetBytes("pay 100"), storeSigner, 2)
        ' The content sits in the DER as plain bytes. Offset 4 in "pay 100" is the "1", which
        ' becomes "9", so the content no longer matches its signed digest.
        signed(Encoding.ASCII.GetString(signed).IndexOf("pay 100") + 4) = CByte(AscW("9"c))
        Dim content() As Byte = Nothing
        Assert.Null(EldeRia.Crypto.CMS_Signer(signed, content))
        ' On refusal the content comes back as an empty array, not Nothing.
        Assert.Empty(content)
    End Sub

    <Fact>
    Public Sub PasswordsMixAllFourGroupsAndMd5HashesUtf16()
        Dim password As String = EldeRia.Crypto.Generate(12)
        Assert.Equal(12, password.Length)
        ' Each of the four character groups must appear at least once in the 12 characters.
        For Each group As String In {"[a-z]", "[A-Z]", "[0-9]", "[*$\-+?_&=!%{}/]"}
            Assert.Matches(group, password)
        Next
        Assert.NotEqual(password, EldeRia.Crypto.Generate(12))
        ' A requested length of 3 still gives 8 characters, so 8 is the least length Generate
        ' returns.
        Assert.Equal(8, EldeRia.Crypto.Generate(3).Length)
        ' Both results are the same 16-byte MD5 digest: Base64 by default, upper-case hex when the
        ' second argument is False.
        Assert.Equal("zhRzz4DGs/2o49/ABq3DFQ==", EldeRia.Crypto.GenerateMD5Hash("abc"))
        Assert.Equal("CE1473CF80C6B3FDA8E3DFC006ADC315", EldeRia.Crypto.GenerateMD5Hash("abc", False))
    End Sub

End Class
