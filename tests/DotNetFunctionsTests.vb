Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports EldeRia
Imports Org.BouncyCastle.Asn1

' DotNetFunctions signs through Crypto, which checks the licence when first used: behind the check.
Public Class DotNetFunctionsTests

    <Fact>
    Public Sub StoreCertificateSignsCountersignsAndStampsVerifiably()
        Dim signer As TestCertificate = TestCertificate.Signer
        Dim data() As Byte = Encoding.ASCII.GetBytes("data to sign")
        Dim folder As String = Path.Combine(Path.GetTempPath, "DotNetFunctionsLog_" & Guid.NewGuid.ToString("N"))
        Dim savedEventLog As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        Using evaluation As New EvaluationOver
            Try
                Assert.Equal(signer.SerialNumber, DotNetFunctions.PFXSerial(signer.PfxPath, TestCertificate.Password))

                ' The SignedCms is detached (second argument True) over the same data, so Decode
                ' can check a signature that does not carry its content. CheckSignature(True)
                ' verifies only the signature, not the certificate chain.
                Dim cms As New SignedCms(New ContentInfo(data), True)
                ' PFXSerial must first read the same serial number from the PFX file, because that
                ' serial alone selects the certificate for the CMS, countersignature and
                ' time-stamp calls that follow.
                cms.Decode(DotNetFunctions.CMS_Signature(signer.SerialNumber, data, 2))
                cms.CheckSignature(True)
                Assert.Equal(signer.Thumbprint, cms.SignerInfos(0).Certificate.Thumbprint)
                Assert.Equal("2.16.840.1.101.3.4.2.1", cms.SignerInfos(0).DigestAlgorithm.Value)

                ' The encoded detached signature goes in and comes back with one countersigner
                ' under the first signer, which Decode loads into the same SignedCms. The integer
                ' argument is checked only through the digest OID asserted below.
                cms.Decode(DotNetFunctions.CounterSign_CMSSignature(signer.SerialNumber, cms.Encode(), 5))
                cms.CheckSignature(True)
                Dim counter As SignerInfo = cms.SignerInfos(0).CounterSignerInfos.Cast(Of SignerInfo).Single
                counter.CheckSignature(True)
                Assert.Equal(signer.Thumbprint, counter.Certificate.Thumbprint)
                Assert.Equal("2.16.840.1.101.3.4.2.3", counter.DigestAlgorithm.Value)

                Dim hash() As Byte = SHA256.Create.ComputeHash(data)
                ' SignHashBA gets an already computed SHA-256 digest and finds the certificate by
                ' thumbprint. Its result is a bare PKCS#1 v1.5 signature, verified directly with
                ' the certificate's public key rather than as CMS.
                Dim signature() As Byte = DotNetFunctions.SignHashBA("", signer.Thumbprint, hash)
                Assert.True(signer.Certificate.GetRSAPublicKey.VerifyHash(hash, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))

                Dim stamp As New SignedCms
                ' The request carries the signature from above, and the returned CMS must hold
                ' exactly those bytes as its content, signed by the same certificate.
                stamp.Decode(DotNetFunctions.AuthenticodeTimeStamp(signer.SerialNumber, AuthenticodeRequest(signature)))
                stamp.CheckSignature(True)
                Assert.Equal(signature, stamp.ContentInfo.Content)
                Assert.Equal(signer.Thumbprint, stamp.SignerInfos(0).Certificate.Thumbprint)
                Assert.Contains(stamp.SignerInfos(0).SignedAttributes.Cast(Of CryptographicAttributeObject), Function(a) a.Oid.Value = "1.2.840.113549.1.9.5")

                ' Mono keeps the event log in files when told so.
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
                ' The event is written under source SelravioTest18 with instance id 18. It is read
                ' back from the file-based log that the variable points to. Finally restores the
                ' variable and removes the folder even when an assertion fails.
                Call New DotNetFunctions().WriteEventLog("signed", "SelravioTest18", EventLogEntryType.Warning, 18)
                Dim entry As EventLogEntry = New EventLog("SelravioTest18").Entries.Cast(Of EventLogEntry).Single
                Assert.Equal("signed", entry.Message)
                Assert.Equal(18L, entry.InstanceId)
            Finally
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", savedEventLog)
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnknownSerialOrWrongPasswordGivesNothing()
        Dim signer As TestCertificate = TestCertificate.Signer
        Dim data() As Byte = Encoding.ASCII.GetBytes("data to sign")
        Using evaluation As New EvaluationOver
            ' A valid signature is made first, so the countersign call below can fail only on the
            ' unknown serial and not on bad input.
            Dim signed() As Byte = DotNetFunctions.CMS_Signature(signer.SerialNumber, data)
            Assert.Null(DotNetFunctions.PFXSerial(signer.PfxPath, "wrong"))
            Assert.Null(DotNetFunctions.CMS_Signature("0123456789", data))
            Assert.Null(DotNetFunctions.CounterSign_CMSSignature("0123456789", signed))
            ' Every call with an unknown serial, a wrong password or an empty thumbprint returns
            ' Nothing instead of throwing. Here the hash is a 20-byte zero buffer.
            Assert.Null(DotNetFunctions.SignHashBA("0123456789", "", New Byte(19) {}))
            Assert.Null(DotNetFunctions.AuthenticodeTimeStamp("0123456789", AuthenticodeRequest(data)))
        End Using
    End Sub

    ' An Authenticode time-stamp request as signtool sends it: Base64 of the DER.
    Private Shared Function AuthenticodeRequest(signature() As Byte) As Byte()
        ' A DER SEQUENCE of the request OID and a ContentInfo of type data that wraps the
        ' signature as an octet string. Its Base64 text is handed over as ASCII bytes.
        Dim request As New DerSequence(New DerObjectIdentifier("1.3.6.1.4.1.311.3.2.1"),
            New Cms.ContentInfo(Cms.CmsObjectIdentifiers.Data, New DerOctetString(signature)))
        Return Encoding.ASCII.GetBytes(Convert.ToBase64String(request.GetEncoded))
    End Function

End Class
