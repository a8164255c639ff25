Imports System.Security.Cryptography.X509Certificates
Imports EldeRia.SelravioBurg
Imports EldeRia.SelravioBurg.CAdES
Imports EldeRia.SelravioBurg.Timestamping
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Tsp

' CAdES/CMS signatures, time stamps and the TSA client of EldeRia. A store certificate reaches Crypto,
' which checks the licence when first used, so every test runs behind the check.
Public Class CadesTests
    Implements IDisposable

    ''' <summary>
    ''' The store's signing certificate serves every signing test. The TSA certificate is converted
    ''' to BouncyCastle's type because TimeStampToken.Validate takes that type.
    ''' </summary>
    Private ReadOnly _signer As X509Certificate2 = TestCertificate.Signer.Certificate
    Private ReadOnly _tsaCertificate As Org.BouncyCastle.X509.X509Certificate = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(TestCertificate.TimeStamping.Certificate)
    Private ReadOnly _data() As Byte = Encoding.ASCII.GetBytes("Contract: pay 100 EUR")
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this object lives for one test
    ''' and is disposed by Dispose after it.
    ''' </summary>
    Private ReadOnly _evaluation As New EvaluationOver

    Public Sub Dispose() Implements IDisposable.Dispose
        _evaluation.Dispose()
    End Sub

    ''' <summary>
    ''' Checks that the verifier hands back exactly the signed bytes as the document and holds
    ''' exactly one signature, then returns that signature's info. Assert.Single fails the test on
    ''' zero or several signatures.
    ''' </summary>
    Private Function Verified(signed() As Byte) As CadesSignatureInfo
        Dim verify As New CadesVerify(signed)
        Assert.Equal(_data, verify.UnsignedDocument)
        Return Assert.Single(verify.Signatures)
    End Function

    ''' <summary>
    ''' Reads the RFC 3161 token from the only signer's unsigned signature-time-stamp attribute. The
    ''' attribute's first value is itself a CMS SignedData, which TimeStampToken wraps. It throws
    ''' when the signature carries no such attribute.
    ''' </summary>
    Private Shared Function TokenOf(signed() As Byte) As TimeStampToken
        Dim signer As SignerInformation = Assert.Single(New CmsSignedData(signed).GetSignerInfos().GetSigners().Cast(Of SignerInformation))
        Dim attribute = signer.UnsignedAttributes(Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers.IdAASignatureTimeStampToken)
        Return New TimeStampToken(New CmsSignedData(attribute.AttrValues(0).GetEncoded()))
    End Function

    ''' <summary>
    ''' NoInlining keeps the new object out of the calling test's locals. Once this returns, only
    ''' the WeakReference points to it, so a collection can free it.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function Unreferenced(make As Func(Of Object)) As WeakReference
        Return New WeakReference(make())
    End Function

    <Fact>
    Public Sub CadesAndCmsSignaturesOverBytesAndAFileVerify()
        Dim file As String = Path.GetTempFileName
        Try
            IO.File.WriteAllBytes(file, _data)
            ' Each standard signs twice, once over the bytes and once over the file path. Both
            ' results must verify, name the store signer and use SHA-256.
            For Each standard As SignatureStandard In {SignatureStandard.AdvancedSignature, SignatureStandard.BasicSignature}
                Dim signature As New CadesSignature With {.DigitalSignatureCertificate = _signer, .SignatureStandard = standard}
                Dim failure As String = ""
                ' Both calls run before the loop body, and each writes its error text ByRef into
                ' the same failure variable.
                For Each signed() As Byte In {signature.ApplyDigitalSignature(_data, "contract.txt", "to pay", failure), signature.ApplyDigitalSignature(file, "", "", failure)}
                    Assert.Equal("", failure)
                    Dim info As CadesSignatureInfo = Verified(signed)
                    Assert.True(info.SignatureIsValid)
                    ' No TSA URL is set on these signatures, so none of them may carry a time
                    ' stamp.
                    Assert.False(info.SignatureIsTimestamped)
                    Assert.Equal(_signer.Thumbprint, info.SignatureCertificate.Thumbprint)
                    ' 2.16.840.1.101.3.4.2.1 is the OID of SHA-256, the digest that both standards
                    ' use here.
                    Assert.Equal("2.16.840.1.101.3.4.2.1", info.HashAlgorithm.Value)
                Next
            Next
            ' The CMS signature carries the document's name and description.
            Dim cms As New CadesVerify(New CadesSignature With {.DigitalSignatureCertificate = _signer, .SignatureStandard = SignatureStandard.BasicSignature}.ApplyDigitalSignature(_data, "contract.txt", "to pay"))
            Assert.Equal("contract.txt", cms.DocumentName)
            Assert.Equal("to pay", cms.Signatures(0).SignatureReason)
            ' A detached CAdES signature verifies together with the document.
            Dim detached() As Byte = New CadesSignature With {.DigitalSignatureCertificate = _signer}.ApplyDigitalSignature(_data, Encapsulate:=False)
            ' Encapsulate:=False leaves the document out, so BouncyCastle sees no signed content.
            ' The verifier then needs the document as its second argument.
            Assert.Null(New CmsSignedData(detached).SignedContent)
            Assert.True(Assert.Single(New CadesVerify(detached, _data).Signatures).SignatureIsValid)
            ' Bytes that are no signature, given with the document, are an error, not a verifier without signatures.
            Assert.ThrowsAny(Of Exception)(Function() New CadesVerify(_data, _data))
        Finally
            ' The temp file is deleted even when an assertion fails.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SignatureAndVerifierObjectsAreCollectedOnceUnused()
        ' Their constructors register a handler for the AppDomain's unhandled exceptions; it must not keep them alive.
        Dim signed() As Byte = New CadesSignature With {.DigitalSignatureCertificate = _signer}.ApplyDigitalSignature(_data)
        Dim objects() As WeakReference = {Unreferenced(Function() New CadesSignature), Unreferenced(Function() New CadesVerify(signed)),
                                          Unreferenced(Function() New CadesVerify(signed, _data)), Unreferenced(Function() New CadesSignatureInfo),
                                          Unreferenced(Function() New TimestampAccuracy)}
        ' Collecting, waiting for finalizers and collecting again lets objects that had a
        ' finalizer pending be freed as well.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Assert.All(objects, Sub(reference) Assert.False(reference.IsAlive))
    End Sub

    <Fact>
    Public Sub CadesSignatureIncludesTheCrlFromTheCertificatesDistributionPoint()
        ' The store certificate gives no CRL, so the single CRL asserted at the end can only come
        ' from the distribution point added below.
        Assert.Empty(CadesSignature.CRL_bytes(_signer))
        ' Binding to port 0 lets the system pick a free port. The socket is stopped at once so
        ' that HttpListener can take the same port.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim url As String = "http://127.0.0.1:" & CType(free.LocalEndpoint, Net.IPEndPoint).Port & "/"
        free.Stop()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim listener As New Net.HttpListener
        Try
            ' openssl first makes a self-signed RSA certificate whose crlDistributionPoints
            ' extension points at the local listener. It then packs key and certificate into a PFX
            ' with password x, using OpenSSL's older PFX encryption (-legacy).
            For Each arguments As String In {"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=CrlSigner -addext crlDistributionPoints=URI:" & url & "ca.crl",
                                             "pkcs12 -export -legacy -inkey key.pem -in cert.pem -out cert.pfx -passout pass:x"}
                Using openssl As Process = Process.Start(New ProcessStartInfo("openssl", arguments) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True})
                    ' Reading standard error to its end before WaitForExit keeps openssl from
                    ' blocking on a full pipe.
                    openssl.StandardError.ReadToEnd()
                    openssl.WaitForExit()
                End Using
            Next
            ' Exportable lets GetKeyPair export the private key into BouncyCastle to sign the CRL.
            Dim signer As New X509Certificate2(Path.Combine(folder, "cert.pfx"), "x", X509KeyStorageFlags.Exportable)
            ' The CRL is issued in the certificate's own subject name and signed with its key, as
            ' a self-signed issuer's would be. It revokes nothing.
            Dim crlGenerator As New Org.BouncyCastle.X509.X509V2CrlGenerator
            crlGenerator.SetIssuerDN(Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(signer).SubjectDN)
            crlGenerator.SetThisUpdate(Date.UtcNow)
            crlGenerator.SetNextUpdate(Date.UtcNow.AddDays(1))
            Dim crl() As Byte = crlGenerator.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WithRSA",
                Org.BouncyCastle.Security.DotNetUtilities.GetKeyPair(signer.PrivateKey).Private)).GetEncoded()
            listener.Prefixes.Add(url)
            listener.Start()
            ' The listener serves exactly one request, answering with the CRL bytes. The signing
            ' call with IncludeCRL must fetch them from the distribution point.
            Dim served As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                              Dim context As Net.HttpListenerContext = listener.GetContext()
                                              context.Response.OutputStream.Write(crl, 0, crl.Length)
                                              context.Response.Close()
                                          End Sub)
            Dim failure As String = ""
            Dim signed() As Byte = New CadesSignature With {.DigitalSignatureCertificate = signer}.ApplyDigitalSignature(_data, "", "", failure, IncludeCRL:=True)
            Assert.Equal("", failure)
            ' A finished task within 10 seconds shows that the signing really requested the URL.
            Assert.True(served.Wait(10000))
            Assert.True(Verified(signed).SignatureIsValid)
            ' GetMatches(Nothing) returns every CRL in the signature. There must be one, byte for
            ' byte the one served.
            Assert.Equal(crl, Assert.Single(New CmsSignedData(signed).GetCrls("Collection").GetMatches(Nothing).Cast(Of Org.BouncyCastle.X509.X509Crl)).GetEncoded())
        Finally
            ' The listener is closed and the openssl folder removed whatever the outcome.
            listener.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutCertificateOrSignatureKeyTheResultIsEmptyWithTheReason()
        ' Without a certificate the call returns an empty array, not Nothing, and writes the fixed
        ' reason into failure.
        Dim failure As String = ""
        Assert.Empty(New CadesSignature().ApplyDigitalSignature(_data, "", "", failure))
        Assert.Equal("Certificate not defined", failure)
        ' The TSA certificate as loaded from its .cer file has no private key.
        Dim publicOnly As New X509Certificate2(TestCertificate.TimeStamping.Certificate.RawData)
        ' Both standards must give an empty result and some reason when the certificate has no
        ' private key.
        For Each standard As SignatureStandard In {SignatureStandard.AdvancedSignature, SignatureStandard.BasicSignature}
            failure = ""
            Assert.Empty(New CadesSignature With {.DigitalSignatureCertificate = publicOnly, .SignatureStandard = standard}.ApplyDigitalSignature(_data, "", "", failure))
            Assert.NotEqual("", failure)
        Next
    End Sub

    <Fact>
    Public Sub CadesTSignatureCarriesTheStandInTsaTokenOverItsSignature()
        Using tsa As New TimestampServerProcess
            Dim signature As New CadesSignature With {.DigitalSignatureCertificate = _signer}
            signature.TimeStamping.ServerUrl = tsa.Url
            Dim failure As String = ""
            Dim signed() As Byte = signature.ApplyDigitalSignature(_data, "", "", failure)
            Assert.Equal("", failure)
            Dim info As CadesSignatureInfo = Verified(signed)
            Assert.True(info.SignatureIsValid)
            Assert.True(info.SignatureIsTimestamped)
            ' The window allows for clock differences: five minutes back, one minute forward.
            Assert.InRange(info.TimestampInfo.Time, Date.UtcNow.AddMinutes(-5), Date.UtcNow.AddMinutes(1))
            Assert.Equal("2.999.1", info.TimestampInfo.PolicyOid)
            Dim token As TimeStampToken = TokenOf(signed)
            ' The info's serial number is the token's serial number in decimal text.
            Assert.Equal(token.TimeStampInfo.SerialNumber.ToString(), info.TimestampInfo.SerialNumber)
            Dim signatureValue() As Byte = New CmsSignedData(signed).GetSignerInfos().GetSigners().Cast(Of SignerInformation).Single().GetSignature()
            ' The token's imprint is the SHA-256 of the signer's signature value, not of the
            ' document, so the stamp proves when the signature existed.
            Assert.Equal(Org.BouncyCastle.Security.DigestUtilities.CalculateDigest("SHA-256", signatureValue), token.TimeStampInfo.GetMessageImprintDigest())

            ' A TSA that does not answer leaves no signature and says why.
            signature.TimeStamping.ServerUrl = "http://127.0.0.1:1/"
            ' The same signature object is reused, so failure still holds "" from the first call
            ' until this call writes the reason.
            Assert.Empty(signature.ApplyDigitalSignature(_data, "", "", failure))
            Assert.NotEqual("", failure)
        End Using
    End Sub

    <Fact>
    Public Sub ATokenThatDoesNotVerifyIsNoTimeStamp()
        Dim token() As Byte
        Using tsa As New TimestampServerProcess
            ' The 32-byte array has the length of a SHA-256 hash, which is all the TSA needs to
            ' stamp it.
            token = CreateTimestamp.CreateTimeStamp(New Byte(31) {}, tsa.Url)
        End Using
        ' Before it is damaged, the token parses and carries a time in the current year.
        Assert.Equal(Date.UtcNow.Year, New TimestampInfo(token).Time.Year)
        ' One bit of the token's last byte is flipped. By the assertions below, the result no
        ' longer counts as a time stamp.
        token(token.Length - 1) = token(token.Length - 1) Xor CByte(1)
        Dim signed As New CmsSignedData(New CadesSignature With {.DigitalSignatureCertificate = _signer}.ApplyDigitalSignature(_data))
        ' Builds an unsigned-attribute table that holds only the damaged token and swaps it into
        ' the signer. Unsigned attributes lie outside the signed data, so the signature itself
        ' stays valid.
        Dim attributes As New Org.BouncyCastle.Asn1.Cms.AttributeTable(New Org.BouncyCastle.Asn1.Asn1EncodableVector(New Org.BouncyCastle.Asn1.Cms.Attribute(
            Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers.IdAASignatureTimeStampToken, New Org.BouncyCastle.Asn1.DerSet(Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(token)))))
        Dim signer As SignerInformation = SignerInformation.ReplaceUnsignedAttributes(signed.GetSignerInfos().GetSigners().Cast(Of SignerInformation).Single(), attributes)
        ' ReplaceSigners rebuilds the SignedData around the changed signer, and its encoding goes
        ' through the normal verifier.
        Dim info As CadesSignatureInfo = Verified(CmsSignedData.ReplaceSigners(signed, New SignerInformationStore(New ArrayList From {signer})).GetEncoded())
        Assert.True(info.SignatureIsValid)
        Assert.False(info.SignatureIsTimestamped)
        Assert.Null(info.TimestampInfo)
    End Sub

    <Fact>
    Public Sub ExistingSignatureGetsItsOneSignerTimeStamped()
        ' The method reads (and when missing writes) HKLM\SOFTWARE\Selravio\TSA\NoPolicyID; put back what was there.
        Dim machine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        ' createdKey names the highest key this run will create: Selravio when it is missing, else
        ' TSA when that is missing, else Nothing. Deleting that tree afterwards removes exactly
        ' what was added.
        Dim createdKey As String = If(machine.OpenSubKey("SOFTWARE\Selravio") Is Nothing, "SOFTWARE\Selravio", If(machine.OpenSubKey("SOFTWARE\Selravio\TSA") Is Nothing, "SOFTWARE\Selravio\TSA", Nothing))
        ' This is the earlier NoPolicyID value, or Nothing when the key or the value was missing.
        Dim savedPolicySetting As Object = machine.OpenSubKey("SOFTWARE\Selravio\TSA")?.GetValue("NoPolicyID")
        Try
            Dim signed() As Byte = New CadesSignature With {.DigitalSignatureCertificate = _signer}.ApplyDigitalSignature(_data)
            Dim failure As String = ""
            Dim stamped() As Byte
            Using tsa As New TimestampServerProcess
                ' The signature made without a TSA is stamped afterwards through the URL, and
                ' LastError receives the error text.
                stamped = New CadesSignature().TimeStampExistingPKCS7_CMS(signed, tsa.Url, LastError:=failure)
            End Using
            Assert.Equal("", failure)
            Dim info As CadesSignatureInfo = Verified(stamped)
            Assert.True(info.SignatureIsValid)
            Assert.True(info.SignatureIsTimestamped)
            ' A generation time within the last five minutes shows that a fresh token was added,
            ' not an old one kept.
            Assert.True(TokenOf(stamped).TimeStampInfo.GenTime > Date.UtcNow.AddMinutes(-5))
        Finally
            ' The branches undo the run in order: drop created keys, else remove a value that was
            ' absent before, else put the old value back.
            If createdKey IsNot Nothing Then
                machine.DeleteSubKeyTree(createdKey, False)
            ElseIf savedPolicySetting Is Nothing Then
                machine.OpenSubKey("SOFTWARE\Selravio\TSA", True).DeleteValue("NoPolicyID", False)
            Else
                machine.OpenSubKey("SOFTWARE\Selravio\TSA", True).SetValue("NoPolicyID", savedPolicySetting)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub TimeStampTokensFromTheUrlAndFromAPfxValidateAgainstTheirCertificate()
        Dim hash() As Byte = Org.BouncyCastle.Security.DigestUtilities.CalculateDigest("SHA-256", _data)
        ' The code takes a path with "\" and ":" for a PFX file; MONO_IOMAP maps the "\".
        Dim pfxFolder As String = Path.Combine(Path.GetTempPath(), "tsa:" & Guid.NewGuid.ToString("N"))
        ' The folder name holds ":", so the path given below has both "\" and ":", the form the
        ' code takes for a PFX file.
        Directory.CreateDirectory(pfxFolder)
        Try
            IO.File.Copy(TestCertificate.TimeStamping.PfxPath, Path.Combine(pfxFolder, "tsa.pfx"))
            Dim fromUrl() As Byte
            Using tsa As New TimestampServerProcess
                fromUrl = CreateTimestamp.CreateTimeStamp(hash, tsa.Url)
            End Using
            Dim failure As String = ""
            ' With a PFX path, a policy OID and the PFX password, the token is made locally from
            ' the PFX's key instead of being fetched.
            Dim fromPfx() As Byte = CreateTimestamp.CreateTimeStamp(hash, pfxFolder & "\tsa.pfx", "1.2.3.4", TestCertificate.Password, failure)
            Assert.Equal("", failure)
            ' Validate throws unless the token's signature checks with the TSA certificate. Both
            ' tokens must also carry the hash as their imprint and a fresh time.
            For Each token As TimeStampToken In {New TimeStampToken(New CmsSignedData(fromUrl)), New TimeStampToken(New CmsSignedData(fromPfx))}
                token.Validate(_tsaCertificate)
                Assert.Equal(hash, token.TimeStampInfo.GetMessageImprintDigest())
                Assert.InRange(token.TimeStampInfo.GenTime, Date.UtcNow.AddMinutes(-5), Date.UtcNow.AddMinutes(1))
            Next
            ' The PFX route writes the caller's policy OID into the token.
            Assert.Equal("1.2.3.4", New TimestampInfo(fromPfx).PolicyOid)
            ' An encoded request that asks for no TSA certificate gets its token as well.
            Dim request() As Byte = New TimeStampRequestGenerator().Generate(TspAlgorithms.Sha256, hash).GetEncoded()
            ' The same call with a trailing True is given the encoded request in place of the
            ' hash. The token must still cover the hash inside that request.
            Dim fromRequest As New TimeStampToken(New CmsSignedData(CreateTimestamp.CreateTimeStamp(request, pfxFolder & "\tsa.pfx", "1.2.3.4", TestCertificate.Password, failure, True)))
            Assert.Equal("", failure)
            fromRequest.Validate(_tsaCertificate)
            Assert.Equal(hash, fromRequest.TimeStampInfo.GetMessageImprintDigest())

            ' The store's signing certificate is no TSA certificate (no extended key usage
            ' timeStamping): no token, and an error.
            Assert.Empty(CreateTimestamp.CreateTimeStamp(hash, _signer.Thumbprint, LastError:=failure))
            ' The thumbprint of the store signer selects it, but it has no timeStamping usage, so
            ' the call fails with a reason.
            Assert.NotEqual("", failure)
        Finally
            ' The PFX copy and its folder are removed even when an assertion fails.
            Directory.Delete(pfxFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TsaClientGetsAGrantedResponseForTheHash()
        Dim hash() As Byte = Org.BouncyCastle.Security.DigestUtilities.CalculateDigest("SHA-256", _data)
        Dim client As New EldeRia.TSA
        Using tsa As New TimestampServerProcess
            ' SendTsaWebRequest returns True on a reply and keeps the raw response bytes in
            ' rawTsaResponse.
            Assert.True(client.SendTsaWebRequest(tsa.Url, hash))
            Dim response As New TimeStampResponse(client.rawTsaResponse)
            ' Status 0 is "granted" in RFC 3161's PKIStatus.
            Assert.Equal(0, response.Status)
            response.TimeStampToken.Validate(_tsaCertificate)
            Assert.Equal(hash, response.TimeStampToken.TimeStampInfo.GetMessageImprintDigest())
            ' For a 32-byte hash the client asks for a SHA-256 imprint.
            Assert.Equal("2.16.840.1.101.3.4.2.1", response.TimeStampToken.TimeStampInfo.MessageImprintAlgOid)
            ' A reply without a content length (chunked transfer encoding) is read to its end.
            Dim reply() As Byte = client.rawTsaResponse
            ' Port 0 again yields a free loopback port for a second, hand-written server.
            Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            free.Start()
            Dim chunkedUrl As String = "http://127.0.0.1:" & CType(free.LocalEndpoint, Net.IPEndPoint).Port & "/"
            free.Stop()
            Using listener As New Net.HttpListener
                listener.Prefixes.Add(chunkedUrl)
                listener.Start()
                Dim served As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                  Dim context As Net.HttpListenerContext = listener.GetContext()
                                                  ' SendChunked makes the server send no
                                                  ' Content-Length, so the client must read the body
                                                  ' until the stream ends.
                                                  context.Response.SendChunked = True
                                                  context.Response.OutputStream.Write(reply, 0, reply.Length)
                                                  context.Response.Close()
                                              End Sub)
                Assert.True(client.SendTsaWebRequest(chunkedUrl, hash))
                Assert.True(served.Wait(10000))
                ' The chunked reply must arrive byte for byte as the server sent it.
                Assert.Equal(reply, client.rawTsaResponse)
            End Using
            ' A hash of no known length makes no request.
            Assert.False(client.SendTsaWebRequest(tsa.Url, {1, 2, 3}))
            Assert.Empty(client.rawTsaResponse)
        End Using
    End Sub

    <Fact>
    Public Sub TsaClientGetsATimeStampFromTheLocallyInstalledTimestamper()
        ' The timestamper's stand-in lies beside the program, where CreateObject finds it, and stamps with
        ' the store's timeStamping certificate.
        Dim programFolder As String = Path.GetDirectoryName(GetType(EldeRia.TSA).Assembly.Location)
        Dim installed As String = Path.Combine(programFolder, "SelravioCertInstaller.dll")
        ' It climbs four folders from the output folder and goes down into the stub's build
        ' output. The configuration name in that path is the name of the program folder's parent,
        ' such as Debug.
        IO.File.Copy(Path.Combine(programFolder, "..", "..", "..", "..", "stubs", "SelravioCertInstaller", "bin",
                                  Path.GetFileName(Path.GetDirectoryName(programFolder)), "net48", "SelravioCertInstaller.dll"), installed, True)
        Dim timestamper As TestCertificate = TestCertificate.LocalTimestamper
        Dim hash() As Byte = Org.BouncyCastle.Security.DigestUtilities.CalculateDigest("SHA-256", _data)
        Dim client As New EldeRia.TSA
        Try
            ' The URL has spaces and lower case yet still selects the local timestamper, so the
            ' client trims it and compares it without regard to case.
            Assert.True(client.SendTsaWebRequest(" http://selraviotimestamper ", hash))
            ' The reply's hex text is kept one character a byte.
            Dim response As New TimeStampResponse(Org.BouncyCastle.Utilities.Encoders.Hex.Decode(Encoding.ASCII.GetString(client.rawTsaResponse)))
            Assert.Equal(0, response.Status)
            response.TimeStampToken.Validate(Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(timestamper.Certificate))
            Assert.Equal(hash, response.TimeStampToken.TimeStampInfo.GetMessageImprintDigest())

            ' Without a timeStamping certificate in the store the timestamper can't stamp.
            TestCertificate.RemoveFromStore(timestamper.Thumbprint)
            ' With no timeStamping certificate left, the stub's info is 0, and the client gets no
            ' reply and no bytes.
            Assert.False(client.SendTsaWebRequest("http://SelravioTimestamper", hash))
            Assert.Empty(client.rawTsaResponse)
        Finally
            ' The copied DLL and the timestamper's certificate are removed even when an assertion
            ' fails; removing an already removed certificate is part of that.
            IO.File.Delete(installed)
            TestCertificate.RemoveFromStore(timestamper.Thumbprint)
        End Try
    End Sub

    <Fact>
    Public Sub TsaRequestsAreDerTimeStampRequestsWithAPositiveNonce()
        ' SendTsaWebRequest sends what BuildTsaRequest makes; its random nonce must stay a minimal, positive INTEGER.
        Dim build As Reflection.MethodInfo = GetType(EldeRia.TSA).GetMethod("BuildTsaRequest", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim client As New EldeRia.TSA
        Dim hash() As Byte = Org.BouncyCastle.Security.DigestUtilities.CalculateDigest("SHA-256", _data)
        ' Each call draws a new random nonce. Repeating 3000 times makes a nonce with its top bit
        ' set come up many times, and that case would read as negative.
        For i As Integer = 1 To 3000
            Dim request As New TimeStampRequest(CType(build.Invoke(client, {hash}), Byte()))
            ' SignValue 1 means positive. A zero or negative nonce fails here, and bytes that are
            ' not a well-formed request already fail in the TimeStampRequest constructor.
            Assert.Equal(1, request.Nonce.SignValue)
        Next
    End Sub

    <Fact>
    Public Sub RsaRoundTripWithXmlKeys()
        ' A 2048-bit key makes every RSA cipher exactly 256 bytes, as asserted below.
        Using keys As New System.Security.Cryptography.RSACryptoServiceProvider(2048)
            Dim encrypted As EldeRia.RSAResult = EldeRia.RSA.Encrypt("Hello RSA", keys.ToXmlString(False))
            Assert.Equal(256, encrypted.AsBytes.Length)
            Assert.Equal("Hello RSA", EldeRia.RSA.Decrypt(encrypted.AsBytes, keys.ToXmlString(True)).AsString)
            ' The public-only XML has no private key, so decryption fails and gives Nothing
            ' instead of throwing.
            Assert.Null(EldeRia.RSA.Decrypt(encrypted.AsBytes, keys.ToXmlString(False)))
            ' Failures give Nothing: data too long for the key, a damaged cipher (a byte too many).
            Assert.Null(EldeRia.RSA.Encrypt(New String("x"c, 200), keys.ToXmlString(False)))
            ' One extra byte makes the cipher 257 bytes, longer than the key's 256-byte modulus.
            Assert.Null(EldeRia.RSA.Decrypt(encrypted.AsBytes.Concat({CByte(0)}).ToArray(), keys.ToXmlString(True)))
        End Using
    End Sub

End Class
