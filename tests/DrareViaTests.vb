Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Microsoft.Win32

Public Class DrareViaTests
    Implements IDisposable

    ''' <summary>
    ''' WriteSettings stores string values under this HKCU key before each call that should see
    ''' them. Values stay set until Dispose removes the key.
    ''' </summary>
    Private Const SettingsKey As String = "Software\Selravio\XMLSig"
    ' The key the tests (and the code under test) create, deleted afterwards.
    Private ReadOnly _createdKey As String = If(Registry.CurrentUser.OpenSubKey("Software\Selravio") Is Nothing, "Software\Selravio", SettingsKey)
    ''' <summary>
    ''' Each test instance gets its own folder, created in New and removed with its contents in
    ''' Dispose, since xUnit builds a new instance per test.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "drarevia-" & Guid.NewGuid().ToString("N"))
    Private Shared ReadOnly Thumbprint As String = TestCertificate.Signer.Thumbprint

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False means no exception when the key is absent. If Software\Selravio did not
        ' exist at construction, the whole parent is removed; otherwise only the XMLSig key goes.
        Registry.CurrentUser.DeleteSubKeyTree(_createdKey, False)
        Directory.Delete(_folder, True)
    End Sub

    ' Writes XMLSig settings as name, value pairs.
    Private Shared Sub WriteSettings(ParamArray pairs() As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey)
            ' Pairs are read two at a time, so the array must have an even length. A later write
            ' of the same name overwrites the value, and names not written again keep their
            ' earlier values.
            For index As Integer = 0 To pairs.Length - 1 Step 2
                key.SetValue(pairs(index), pairs(index + 1))
            Next
        End Using
    End Sub

    Private Function NewXml(Optional name As String = "invoice.xml", Optional folder As String = Nothing) As String
        Dim file As String = Path.Combine(If(folder, _folder), name)
        ' Every file gets the same one-element invoice. Verified later checks that Total still
        ' reads 12.50 after signing.
        IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<Invoice xmlns=""urn:test""><Total>12.50</Total></Invoice>")
        Return file
    End Function

    ' Loads the signed document and checks its one signature with System.Security.Cryptography.Xml.
    Private Shared Function Verified(signed() As Byte) As XmlDocument
        ' PreserveWhitespace keeps the document exactly as signed. Reformatted whitespace would
        ' change the digest of the whole-document reference and fail the check.
        Dim document As New XmlDocument With {.PreserveWhitespace = True}
        document.Load(New MemoryStream(signed))
        Dim signatures As XmlNodeList = document.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        Assert.Equal(1, signatures.Count)
        Dim check As New SignedXml(document)
        check.LoadXml(CType(signatures(0), XmlElement))
        ' Exactly two references must be present. CheckSignature with True verifies the signature
        ' value against the test certificate only, without building a chain.
        Assert.Equal(2, check.SignedInfo.References.Count)
        Assert.True(check.CheckSignature(TestCertificate.Signer.Certificate, True))
        ' FirstChild is Total only because the test XML has no whitespace between elements.
        Assert.Equal("12.50", document.DocumentElement.FirstChild.InnerText)
        Return document
    End Function

    Private Shared Function Find(document As XmlDocument, xpath As String) As XmlElement
        ' XPath has no default namespace, so the ds and xades prefixes must be registered before
        ' these elements can be found.
        Dim names As New XmlNamespaceManager(document.NameTable)
        names.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
        names.AddNamespace("xades", "http://uri.etsi.org/01903/v1.3.2#")
        Return document.SelectSingleNode(xpath, names)
    End Function

    <Fact>
    Public Sub SignXMLGivesAVerifiableXadesSignatureWithTheSettings()
        WriteSettings("HashName", "SHA-256", "signatureID", "S1", "City", "Berlin", "CountryName", "DE",
                      "commitmentTypeIdentifierURI", "http://uri.etsi.org/01903/v1.2.2#ProofOfOrigin")
        Dim signature As XmlElement = Nothing
        Dim document As XmlDocument = Verified(DrareVia.easyDrareVia.SignXML(NewXml(), Thumbprint, signature))

        ' The Id is "Signature-" plus the signatureID setting, so S1 gives Signature-S1. The
        ' SignedProperties Id follows the same pattern.
        Assert.Equal("Signature-S1", signature.GetAttribute("Id"))
        Assert.Equal(SignedXml.XmlDsigRSASHA256Url, Find(document, "//ds:SignatureMethod").GetAttribute("Algorithm"))
        Dim properties As XmlElement = Find(document, "//xades:SignedProperties[@Id='SignedProperties-S1']")
        Assert.Equal(Convert.ToBase64String(SHA256.Create().ComputeHash(TestCertificate.Signer.Certificate.RawData)),
                     properties.SelectSingleNode(".//*[local-name()='CertDigest']/*[local-name()='DigestValue']").InnerText)
        ' The code fills a missing state or province with the country.
        Assert.Equal({"Berlin", "DE", "DE"}, properties.SelectNodes(".//*[local-name()='SignatureProductionPlace']/*").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Equal("http://uri.etsi.org/01903/v1.2.2#ProofOfOrigin", properties.SelectSingleNode(".//*[local-name()='Identifier']").InnerText)
        ' SigningTime is parsed as local time and must fall within the two minutes before now.
        Dim signingTime As Date = XmlConvert.ToDateTime(properties.SelectSingleNode(".//*[local-name()='SigningTime']").InnerText, XmlDateTimeSerializationMode.Local)
        Assert.InRange(signingTime, Now.AddMinutes(-2), Now)

        ' Only HashName is rewritten; the other values stay in the key. The signature method moves
        ' to RSA-SHA384.
        WriteSettings("HashName", "SHA-384")
        document = Verified(DrareVia.easyDrareVia.SignXML(NewXml(), Thumbprint))
        Assert.Equal(SignedXml.XmlDsigRSASHA384Url, Find(document, "//ds:SignatureMethod").GetAttribute("Algorithm"))
    End Sub

    <Fact>
    Public Sub WithoutHashTheCertificateHashSettingSignsInSha1WithoutCanonicalization()
        ' With an empty thumbprint passed to SignXML, the certificate comes from the
        ' CertificateHash setting, and CertHash reports it in lower case.
        WriteSettings("CertificateHash", Thumbprint, "NOCanonicalization", "true")
        Assert.Equal(LCase(Thumbprint), New DrareVia.DrareVia().CertHash)
        Dim document As XmlDocument = Verified(DrareVia.easyDrareVia.SignXML(NewXml(), ""))

        ' No HashName is set, so the method is RSA-SHA1. Because NOCanonicalization is true, the
        ' whole-document reference carries only the enveloped-signature transform.
        Assert.Equal(SignedXml.XmlDsigRSASHA1Url, Find(document, "//ds:SignatureMethod").GetAttribute("Algorithm"))
        Assert.Equal({SignedXml.XmlDsigEnvelopedSignatureTransformUrl},
                     document.SelectNodes("//*[local-name()='Reference'][@URI='']//*[local-name()='Transform']").Cast(Of XmlElement).Select(Function(t) t.GetAttribute("Algorithm")))
    End Sub

    <Fact>
    Public Sub ReturnXMLSignatureNamesWhyItSignedNothing()
        Dim existing As String = NewXml()
        ' Each failure returns an empty result and sets SignError to a message ending in CRLF. The
        ' .txt path does not exist either, yet it reports the missing extension, so the name is
        ' checked before existence.
        Dim cases As New Dictionary(Of String, String) From {
            {Path.ChangeExtension(existing, ".txt"), "missing .xml in filename" & vbCrLf},
            {Path.Combine(_folder, "missing.xml"), "xml: " & Path.Combine(_folder, "missing.xml") & " does not exist" & vbCrLf}}
        For Each item In cases
            Dim signer As New DrareVia.DrareVia With {.CertHash = Thumbprint}
            Assert.Empty(signer.ReturnXMLSignature(item.Key))
            Assert.Equal(item.Value, signer.SignError)
        Next
        ' Forty zeros look like a thumbprint but match no certificate, so the file is found and
        ' the certificate lookup fails.
        Dim unknown As New DrareVia.DrareVia With {.CertHash = New String("0"c, 40)}
        Assert.Empty(unknown.ReturnXMLSignature(existing))
        Assert.Equal("could not find certificate: " & New String("0"c, 40) & vbCrLf, unknown.SignError)
    End Sub

    <Fact>
    Public Sub WithTSAURLTheSignatureValueCarriesAValidTimeStamp()
        Dim document As XmlDocument
        ' The time-stamp server exists only inside this Using, so signing must finish here.
        ' Validating the token afterwards needs only the returned document.
        Using tsa As New TimestampServerProcess
            WriteSettings("HashName", "sha256", "TSAURL", tsa.Url)
            document = Verified(DrareVia.easyDrareVia.SignXML(NewXml(), Thumbprint))
        End Using

        Dim encapsulated As XmlElement = Find(document, "//xades:UnsignedProperties/xades:UnsignedSignatureProperties/xades:SignatureTimeStamp/xades:EncapsulatedTimeStamp")
        Dim token As New Org.BouncyCastle.Tsp.TimeStampToken(New Org.BouncyCastle.Cms.CmsSignedData(Convert.FromBase64String(encapsulated.InnerText)))
        ' Validate checks the token's signature against the time-stamping certificate. GenTime is
        ' UTC, so it is compared with UtcNow.
        token.Validate(Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(TestCertificate.TimeStamping.Certificate))
        Assert.InRange(token.TimeStampInfo.GenTime, Date.UtcNow.AddMinutes(-2), Date.UtcNow)
        ' The token's imprint is the SHA-256 of the exclusively canonicalized SignatureValue.
        Dim value As New XmlDocument With {.PreserveWhitespace = True}
        ' The SignatureValue element is reloaded as its own document, so the canonicalization
        ' covers that element alone.
        value.LoadXml(Find(document, "//ds:SignatureValue").OuterXml)
        Dim c14n As New XmlDsigExcC14NTransform
        c14n.LoadInput(value)
        Assert.Equal(SHA256.Create().ComputeHash(CType(c14n.GetOutput(GetType(Stream)), Stream)), token.TimeStampInfo.GetMessageImprintDigest())
    End Sub

    <Fact>
    Public Sub AnUnreachableTSAGivesNothingAndSaysSo()
        ' Nothing listens on port 1 of the loopback address. Signing then yields no result at all
        ' rather than a signature without a time stamp.
        WriteSettings("TSAURL", "http://127.0.0.1:1/")
        Dim signer As New DrareVia.DrareVia With {.CertHash = Thumbprint}
        Assert.Empty(signer.ReturnXMLSignature(NewXml()))
        Assert.Equal("Timestamping via http://127.0.0.1:1/ failed" & vbCrLf, signer.SignError)
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' The condition is polled every 200 ms for up to 90 seconds. The assertion fails inside
        ' the loop once the deadline passes.
        Dim deadline As Date = Now.AddSeconds(90)
        Do Until condition()
            Assert.True(Now < deadline, "the service did not get there in time")
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    <Fact>
    Public Sub ServiceSignsTheFolderAndItsHashSubfolder()
        Dim unknownHash As String = New String("0"c, 40)
        ' Files in a subfolder named like a hash are signed with that hash. Forty zeros match no
        ' certificate, so d.xml must end up in that subfolder's error folder.
        Dim subfolder As String = Directory.CreateDirectory(Path.Combine(_folder, unknownHash)).FullName
        NewXml("a.xml") : NewXml("b.xml") : NewXml("c.xml") : NewXml("d.xml", subfolder)
        ' The .lock file holds c.xml back: it must still be in place after the others are handled,
        ' and it is signed only once the lock is deleted.
        File.WriteAllText(Path.Combine(_folder, "c.xml.lock"), "")
        File.WriteAllText(Path.Combine(_folder, "bad.xml"), "not xml")
        ' empty.xml must leave the folder. The test waits for that but does not check where it
        ' goes.
        File.WriteAllText(Path.Combine(_folder, "empty.xml"), "")
        Dim original As Byte() = File.ReadAllBytes(Path.Combine(_folder, "a.xml"))

        Dim testFolder As String = Path.GetDirectoryName(GetType(DrareViaTests).Assembly.Location)
        ' The executable is found from the test output folder. From tests/bin/Debug/net48, the
        ' four ".." steps lead to the solution folder, then 002_DrareVia/host/bin/Debug/net48,
        ' with the configuration name taken from the parent folder.
        Dim program As String = Path.Combine(testFolder, "..", "..", "..", "..", "002_DrareVia", "host", "bin",
                                             Path.GetFileName(Path.GetDirectoryName(testFolder)), "net48", "DrareViaService.exe")
        Dim start As New ProcessStartInfo("mono", """" & program & """ """ & _folder & """ " & Thumbprint) With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono map Windows-style separators and letter case in the service's
        ' paths. It is set for the child process only.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using service As Process = Process.Start(start)
            Try
                WaitFor(Function() File.Exists(Path.Combine(_folder, "original", "b.xml")) And File.Exists(Path.Combine(_folder, "error", "bad.xml.txt")) And
                                   File.Exists(Path.Combine(subfolder, "error", "d.xml.txt")) And Not File.Exists(Path.Combine(_folder, "empty.xml")))
                Assert.True(File.Exists(Path.Combine(_folder, "c.xml")))
                File.Delete(Path.Combine(_folder, "c.xml.lock"))
                WaitFor(Function() File.Exists(Path.Combine(_folder, "original", "c.xml")))
            Finally
                ' The service is killed even after a timeout, and WaitForExit ensures it no longer
                ' moves files while the results are read.
                service.Kill()
                service.WaitForExit()
            End Try
        End Using

        For Each name As String In {"a.xml", "b.xml", "c.xml"}
            Verified(File.ReadAllBytes(Path.Combine(_folder, "done", name)))
        Next
        ' The original folder keeps a byte-for-byte copy of the input, while done holds the signed
        ' version.
        Assert.Equal(original, File.ReadAllBytes(Path.Combine(_folder, "original", "a.xml")))
        Assert.Equal("not xml", File.ReadAllText(Path.Combine(_folder, "error", "bad.xml")))
        Dim failure As String = File.ReadAllText(Path.Combine(_folder, "error", "bad.xml.txt"))
        Assert.True(failure.StartsWith("Signing of " & _folder) And failure.EndsWith("bad.xml failed" & vbCrLf), failure)
        Assert.Equal("could not find certificate: " & unknownHash & vbCrLf, File.ReadAllText(Path.Combine(subfolder, "error", "d.xml.txt")))
        Assert.Equal({"a.xml", "b.xml", "c.xml"}, Directory.GetFiles(Path.Combine(_folder, "done")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' Every input has moved out of the top-level folder; only subfolders remain.
        Assert.Empty(Directory.GetFiles(_folder))
    End Sub
End Class
