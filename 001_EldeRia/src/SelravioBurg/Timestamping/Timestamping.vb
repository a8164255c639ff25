Namespace SelravioBurg.Timestamping
''' <summary>
''' Holds three precision parts as text; constructing an instance also hooks the process-wide
''' unhandled-exception event.
''' </summary>
<Serializable()> Public Class TimestampAccuracy
    Public Microseconds As String
    Public Milliseconds As String
    Public Seconds As String
    Public Sub New()
        ' Removing before adding keeps a single subscription however many instances are built,
        ' since RemoveHandler on a delegate not yet attached does nothing; without it each New
        ' would add another copy of the handler.
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
    End Sub

    ''' <summary>
    ''' Runs for an exception that reaches the AppDomain unhandled; it only resets the VB Err object
    ''' and does not look at sender or args.
    ''' </summary>
    Shared Sub MyHandler(ByVal sender As Object, ByVal args As System.UnhandledExceptionEventArgs)
        Call Err.Clear()
    End Sub

End Class
''' <summary>
''' Produces time-stamp tokens either by posting a request to a remote time-stamp server or by
''' signing locally with a certificate and private key, using the BouncyCastle TSP classes.
''' </summary>
<Serializable()> Public Class CreateTimestamp
    ''' <summary>
    ''' Sends HashBytes to the time-stamp server at URL and returns the DER-encoded token from its
    ''' reply, or a zero-length array when no token comes back. An input of 16, 20, 32, 48 or 64
    ''' bytes is treated as a digest and wrapped in a new request; any other length is treated as an
    ''' already encoded request and sent unchanged.
    ''' </summary>
    Private Shared Function RequestTSA(ByVal HashBytes() As Byte, Optional ByVal URL As String = "", Optional ByRef LastError As String = "") As Byte()

        ' With Resume Next a failing call is skipped and recorded in Err, so the code below tests
        ' for Nothing and Err.Number instead of catching exceptions.
        On Error Resume Next
        Dim logRequest As Boolean = False
        Dim haveResponse As Boolean = False
        Dim timeStampToken() As Byte
        ' An upper bound of -1 gives a zero-length array, so callers get an empty result rather
        ' than Nothing when no token arrives.
        ReDim timeStampToken(-1)
        Dim request() As Byte
        ReDim request(-1)

        'RETRIEVE TIMESTAMP WITH FOLLOWING CALL:
        Dim TSARequest As Net.HttpWebRequest
        Dim TSARequestStream As System.IO.Stream
        ' logRequest is set False just above, so this dump of the raw input to disk is skipped
        ' unless that assignment changes.
        If logRequest Then
            If System.IO.File.Exists("o:\temp\ts.req") Then System.IO.File.Delete("o:\temp\ts.req")
            System.IO.File.WriteAllBytes("o:\temp\ts.req", HashBytes)
        End If
        'ASN1 Encode TimeStamp Request
        If HashBytes.Length = 16 Or HashBytes.Length = 32 Or HashBytes.Length = 20 Or HashBytes.Length = 48 Or HashBytes.Length = 64 Then
            ' Builds a DER time-stamp request from a digest, and the digest length chooses the
            ' algorithm: 16 bytes is MD5, 20 is SHA-1, 32 is SHA-256, 48 is SHA-384 and 64 is
            ' SHA-512. A 32-byte input therefore gives a SHA-256 message imprint.
            Dim BouncyCastleTimeStampRequestGenerator As New Org.BouncyCastle.Tsp.TimeStampRequestGenerator
            Dim BouncyCastleTimeStampRequest As Org.BouncyCastle.Tsp.TimeStampRequest = Nothing
            ' Asks the server to put its signing certificate in the token so a receiver can check
            ' the signature with it.
            BouncyCastleTimeStampRequestGenerator.SetCertReq(True)
            Select Case HashBytes.Length
                Case 16
                    BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.MD5, HashBytes)
                Case 20
                    BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha1, HashBytes)
                Case 32
                    BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha256, HashBytes)
                Case 48
                    BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha384, HashBytes)
                Case 64
                    BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha512, HashBytes)
            End Select
            ' The DER encoding of the request is what goes on the wire as the POST body.
            request = BouncyCastleTimeStampRequest.GetEncoded()
        Else 'If haveraw request THEN JUST USE IT: 
            ' Example: a 90-byte input matches no digest length and is posted as-is, so it must
            ' already be a complete encoded request.
            request = HashBytes
        End If
        'Issue request to the TSA server
        Err.Clear()
        TSARequest = Net.WebRequest.Create(URL)
        TSARequest.Method = "POST"
        TSARequest.ContentType = "application/timestamp-query"
        ' ContentLength has to match the number of bytes written to the request stream below.
        TSARequest.ContentLength = request.Length
        ' If opening the stream throws, for example on a connection or TLS failure, Resume Next
        ' leaves TSARequestStream as Nothing, and that is what triggers the HTTP retry further
        ' down.
        TSARequestStream = TSARequest.GetRequestStream()
        If Not TSARequestStream Is Nothing Then
            TSARequestStream.Write(request, 0, request.Length)
            If Err.Number Then
                Dim sErr As String = Err.Description
                If sErr <> "" Then
                End If
            End If
            ' Closing the request stream ends the body before GetResponse is called.
            TSARequestStream.Close()
        Else
            If Err.Number Then
                Dim sErr As String = Err.Description
                If sErr <> "" Then
                End If
            End If
        End If
        ' The retry happens only when no request stream could be opened; a stream that opened but
        ' failed while writing is not retried.
        If TSARequestStream Is Nothing Then
            If URL.ToLower.StartsWith("https://") Then
                'Try again with HTTP
                URL = Replace(URL, "https://", "http://")
                ' VB Replace is case-sensitive by default, so these two calls rewrite a lowercase
                ' or an all-uppercase scheme, while a mixed-case one such as Https is left as it
                ' is and the retry goes to the same address.
                URL = Replace(URL, "HTTPS://", "http://")
                'Issue request to the TSA server
                Err.Clear()
                TSARequest = Net.WebRequest.Create(URL)
                TSARequest.Method = "POST"
                TSARequest.ContentType = "application/timestamp-query"
                TSARequest.ContentLength = request.Length
                TSARequestStream = TSARequest.GetRequestStream()
                If Not TSARequestStream Is Nothing Then
                    TSARequestStream.Write(request, 0, request.Length)
                    If Err.Number Then
                        Dim sErr As String = Err.Description
                        If sErr <> "" Then
                        End If
                    End If
                    TSARequestStream.Close()
                End If
            End If
        End If

        ' Clearing here discards any error from the send stage, so LastError only reflects
        ' failures while getting, reading or parsing the reply.
        Err.Clear()
        If Not TSARequest Is Nothing Then
            ' A failed GetResponse, such as an HTTP error status or a timeout, leaves TSAResponse
            ' as Nothing under Resume Next, and the block below is skipped.
            Dim TSAResponse As Net.HttpWebResponse = TSARequest.GetResponse()
            If Not TSAResponse Is Nothing Then
                Dim TSAResponseStream As IO.Stream = New IO.BufferedStream(TSAResponse.GetResponseStream())
                If Not TSAResponseStream Is Nothing Then
                    ' Parses the DER time-stamp response, which is a status plus an optional
                    ' token, straight from the buffered stream.
                    Dim bcTspResp As New Org.BouncyCastle.Tsp.TimeStampResponse(TSAResponseStream)
                    If Not bcTspResp Is Nothing Then
                        ' TimeStampToken is Nothing when the response status carries no token, as
                        ' in a rejection; that case only sets haveResponse so the stream still
                        ' gets closed.
                        Dim bcToken As Org.BouncyCastle.Tsp.TimeStampToken = bcTspResp.TimeStampToken
                        If Not bcToken Is Nothing Then
                            TSAResponseStream.Close()
                            ' Only the token is returned, not the surrounding response with its
                            ' status.
                            timeStampToken = bcToken.GetEncoded()
                        Else
                            haveResponse = True
                        End If
                    Else
                        haveResponse = True
                    End If
                End If
                If haveResponse Then
                    TSAResponseStream.Close()
                End If
            End If
        End If
        ' Err now holds the most recent failure since the clear above; its description becomes
        ' LastError, so a caller sees at most one message.
        If Err.Number Then
            Dim sErr As String = Err.Description
            If sErr <> "" Then
                LastError = sErr
            End If
        End If
        ' An empty array on failure, so callers must check Length rather than test for Nothing.
        Return timeStampToken
    End Function

    ''' <summary>
    ''' Dispatches on the shape of the second argument: a value containing both ":" and "//" is
    ''' treated as a server URL and goes to RequestTSA; one containing both "\" and ":" is loaded as
    ''' a PFX file; anything else goes to Crypto.CertObj. Both local paths end in the
    ''' key-and-certificate overload. Returns an empty array when the argument is blank, no
    ''' certificate with a private key is found, or signing fails.
    ''' </summary>
    Public Overloads Shared Function CreateTimeStamp(ByVal HashBytes() As Byte, ByVal FingerPrintOrSerialNumberOrPFXPath As String, Optional ByVal tsaPolicyOID As String = "1.3.6.1.4.1.5309.1.2.3", Optional ByVal PFXPassword As String = "", Optional ByRef LastError As String = "", Optional ByVal isRequest As Boolean = False) As Byte()

        ' Resume Next means a failing load or lookup leaves c unchanged and records the error in
        ' Err instead of throwing.
        On Error Resume Next
        Dim Out() As Byte
        Dim tmpOut() As Byte
        ReDim tmpOut(-1)
        ReDim Out(-1)
        Dim c As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        ' A policy OID with fewer than two dot-separated parts falls back to the default: "2" is
        ' replaced, while "1.2" is kept.
        If tsaPolicyOID Is Nothing Or Split(tsaPolicyOID, ".").Length < 2 Then tsaPolicyOID = "1.3.6.1.4.1.5309.1.2.3"
        If Trim(FingerPrintOrSerialNumberOrPFXPath) <> "" Then
            If (InStr(FingerPrintOrSerialNumberOrPFXPath, ":") > 0 And InStr(FingerPrintOrSerialNumberOrPFXPath, "//") > 0) Then
                ' scheme protocol, so use http
                tmpOut = RequestTSA(HashBytes, FingerPrintOrSerialNumberOrPFXPath, LastError)
                Out = tmpOut
            Else
                ' Example: a UNC path that starts with two backslashes has "\" but no ":", so it
                ' goes to the Crypto.CertObj branch instead of being opened as a file.
                If (InStr(FingerPrintOrSerialNumberOrPFXPath, "\") > 0 And InStr(FingerPrintOrSerialNumberOrPFXPath, ":") > 0) Then
                    Err.Clear()
                    ' Exportable lets the private key parameters be read out later, when the key
                    ' is converted to BouncyCastle form.
                    If Trim(PFXPassword) <> "" Then
                        c = New System.Security.Cryptography.X509Certificates.X509Certificate2(FingerPrintOrSerialNumberOrPFXPath, PFXPassword, System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
                    Else
                        ' Without a password, a first load is tried, and if it raises an error a
                        ' second load follows with an empty password and the Exportable flag.
                        c = New System.Security.Cryptography.X509Certificates.X509Certificate2(FingerPrintOrSerialNumberOrPFXPath, 4)
                        If Err.Number Then
                            Err.Clear()
                            c = New System.Security.Cryptography.X509Certificates.X509Certificate2(FingerPrintOrSerialNumberOrPFXPath, "", System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
                        End If
                    End If
                    ' Load errors are copied to LastError and cleared so they do not show up in
                    ' the later Err checks.
                    If Err.Number Then
                        LastError = Err.Description
                        Call Err.Clear()
                    End If
                    ' A certificate without a private key cannot sign, so it is dropped and the
                    ' method ends with the empty array.
                    If Not c.HasPrivateKey Then
                        c = Nothing
                    End If
                Else
                    Err.Clear()
                    ' The same string is passed for both parameters of Crypto.CertObj; errors and
                    ' a keyless result are handled as in the file branch.
                    c = Crypto.CertObj(FingerPrintOrSerialNumberOrPFXPath, FingerPrintOrSerialNumberOrPFXPath)
                    If Err.Number Then
                        LastError = Err.Description
                        Call Err.Clear()
                    End If
                    If Not c.HasPrivateKey Then
                        c = Nothing
                    End If
                End If

                If Not c Is Nothing Then
                    If c.HasPrivateKey Then
                        ' Converts the .NET certificate to the BouncyCastle form that the token
                        ' generator takes.
                        Dim BouncyCert As Org.BouncyCastle.X509.X509Certificate = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(c)
                        If Not BouncyCert Is Nothing Then
                            Err.Clear()
                            ' GetKeyPair reads the key parameters from c.PrivateKey; a key that
                            ' cannot be exported raises an error, which is recorded in LastError,
                            ' and BouncyCastleKey stays Nothing, so no token is made.
                            Dim BouncyCastleKey As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = Org.BouncyCastle.Security.DotNetUtilities.GetKeyPair(c.PrivateKey).Private
                            If Err.Number Then
                                LastError = Err.Description
                                Call Err.Clear()
                            End If
                            If Not BouncyCastleKey Is Nothing Then
                                ' This resolves to the public key-and-certificate overload, which
                                ' builds or parses a request from HashBytes and signs the token
                                ' locally.
                                tmpOut = CreateTimeStamp(HashBytes, BouncyCastleKey, BouncyCert, tsaPolicyOID, LastError, isRequest)
                            End If
                            Out = tmpOut
                        End If
                    End If
                End If
            End If
        End If
        Return Out
    End Function

    ''' <summary>
    ''' Works like the key-and-certificate overload but uses Try blocks instead of Resume Next. It
    ''' first tries to return a full encoded time-stamp response, status plus token, and falls back
    ''' to a bare token encoding only when that fails, so the output format depends on which step
    ''' succeeded. It also sets a five-minute accuracy on the token.
    ''' </summary>
    Private Overloads Shared Function CreateTimeStamp_exp(ByVal HashBytes() As Byte, ByRef Key As Org.BouncyCastle.Crypto.AsymmetricKeyParameter, ByRef cert As Org.BouncyCastle.X509.X509Certificate, Optional ByVal tsaPolicyOID As String = "1.3.6.1.4.1.5309.1.2.3", Optional ByRef LastError As String = "", Optional ByVal isRequest As Boolean = False) As Byte()

        Dim Out() As Byte
        Dim CertList As System.Collections.IList = Nothing
        Dim HashAlgOID As String
        Dim logRequest As Boolean
        Dim timeStampToken() As Byte
        Dim randomNumber As Org.BouncyCastle.Math.BigInteger
        Dim BouncyStoreOfCertificateChains As Org.BouncyCastle.X509.Store.IX509Store = Nothing

        ' Out starts as the zero-length array and is returned unchanged when no token is produced.
        ReDim timeStampToken(-1)
        logRequest = False
        Out = timeStampToken
        HashAlgOID = ""

        If tsaPolicyOID Is Nothing Or Split(tsaPolicyOID, ".").Length < 2 Then tsaPolicyOID = "1.3.6.1.4.1.5309.1.2.3"
        ' 64 random bits from SecureRandom give a non-negative value below 2^64, used as the token
        ' serial number in both generate calls.
        randomNumber = New Org.BouncyCastle.Math.BigInteger(64, New Org.BouncyCastle.Security.SecureRandom())
        ' Any length other than the five digest sizes forces the input to be parsed as an encoded
        ' request, whatever the caller passed for isRequest.
        If HashBytes.Length = 16 Or HashBytes.Length = 32 Or HashBytes.Length = 20 Or HashBytes.Length = 48 Or HashBytes.Length = 64 Then
            'OK, continue
        Else
            isRequest = True
        End If
        If HashBytes.Length = 16 Or HashBytes.Length = 32 Or HashBytes.Length = 20 Or HashBytes.Length = 48 Or HashBytes.Length = 64 Or isRequest Then
            Dim BouncyCastleTimeStampRequestGenerator As New Org.BouncyCastle.Tsp.TimeStampRequestGenerator
            Dim BouncyCastleTimeStampRequest As Org.BouncyCastle.Tsp.TimeStampRequest = Nothing
            ' On the parsed path the algorithm and the certificate request come from the caller's
            ' request; on the built path they come from the digest length.
            If isRequest Then
                'request that will actually be nounce and hashAlgOiD containing
                Try
                    ' A parse failure leaves the request as Nothing, so the next Try exits quietly
                    ' and HashAlgOID stays empty, which then makes the token generator constructor
                    ' fail.
                    BouncyCastleTimeStampRequest = New Org.BouncyCastle.Tsp.TimeStampRequest(HashBytes)
                Catch ex As Exception
                    LastError = ex.Message
                End Try

                Try
                    ' Certificates are attached to the token only when the incoming request asked
                    ' for them.
                    If BouncyCastleTimeStampRequest.CertReq Then
                        logRequest = True
                    End If
                    Dim msgImprintDigest() As Byte = BouncyCastleTimeStampRequest.GetMessageImprintDigest
                    Dim res2 As String = BouncyCastleTimeStampRequest.MessageImprintAlgOid
                    ' HashAlgOID becomes both the signing digest and the only accepted algorithm
                    ' for the response generator.
                    If Trim(res2) <> "" Then HashAlgOID = res2
                Catch ex As Exception
                End Try
            Else
                'Request, for now just turn on CertReq
                Try
                    BouncyCastleTimeStampRequestGenerator.SetCertReq(True)
                Catch ex As Exception
                End Try
                ' Built requests always ask for the certificate, so the signer certificate is
                ' always included on this path.
                logRequest = True
                ' This is the same length-to-algorithm mapping as in RequestTSA; HashAlgOID is set
                ' alongside it so the signer uses the same digest as the imprint. For example, 48
                ' bytes gives SHA-384 for both.
                Select Case HashBytes.Length
                    Case 16
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.MD5, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.MD5
                    Case 20
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha1, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha1
                    Case 32
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha256, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha256
                    Case 48
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha384, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha384
                    Case 64
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha512, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha512
                End Select
            End If

            Dim BouncyTimeStampTokenGenerator As Org.BouncyCastle.Tsp.TimeStampTokenGenerator = Nothing
            Try
                ' The generator signs with Key, names the signer by cert, uses HashAlgOID as the
                ' signing digest and writes tsaPolicyOID into the token. On failure it stays
                ' Nothing, and each later call on it fails into LastError.
                BouncyTimeStampTokenGenerator = New Org.BouncyCastle.Tsp.TimeStampTokenGenerator(Key, cert, HashAlgOID, tsaPolicyOID)
            Catch ex As Exception
                LastError = ex.Message
            End Try

            If logRequest Then
                'change CertReq to Number of certificates you want to include in response appended to the timeStampToken.
                CertList = New System.Collections.ArrayList

                Try
                    ' The store holds only the signer's own certificate; no issuing chain is
                    ' added.
                    CertList.Add(cert)
                    ' Need to send some certificates back so that the receiver can authenticate the response with our root certificate
                    BouncyStoreOfCertificateChains = Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection", New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters(CertList))
                    BouncyTimeStampTokenGenerator.SetCertificates(BouncyStoreOfCertificateChains)
                Catch ex As Exception
                    LastError = ex.Message
                End Try
            End If

            ' Set the timestamp to now
            Dim timeStamp As Date = DateTime.UtcNow

            ' 5 * 60 = 300, so tokens state an accuracy of plus or minus 300 seconds.
            BouncyTimeStampTokenGenerator.SetAccuracySeconds(5 * 60)
            ' The response generator accepts requests only for the algorithms in this list and the
            ' policies in PolicyOids; each list has one entry.
            Dim hashAlgorithmsIdentifiers As New System.Collections.ArrayList
            hashAlgorithmsIdentifiers.Add(HashAlgOID)
            Dim PolicyOids As New System.Collections.ArrayList
            PolicyOids.Add(tsaPolicyOID) 'TSA method - policy oid
            Dim TsaName As Org.BouncyCastle.Asn1.X509.GeneralName = New Org.BouncyCastle.Asn1.X509.GeneralName(Org.BouncyCastle.Asn1.X509.GeneralName.DnsName, "example.com")

            Dim BouncyTimeStampToken As Org.BouncyCastle.Tsp.TimeStampToken = Nothing
            Try
            Catch ex As Exception
            End Try

            Try
                Dim BouncyTimeStampResponseGenerator As New Org.BouncyCastle.Tsp.TimeStampResponseGenerator(BouncyTimeStampTokenGenerator, hashAlgorithmsIdentifiers, PolicyOids)
                ' The generation time here is read separately from timeStamp above, so the
                ' response path and the fallback path can stamp slightly different instants.
                Dim BouncyTimeStampResponse As Org.BouncyCastle.Tsp.TimeStampResponse = BouncyTimeStampResponseGenerator.Generate(BouncyCastleTimeStampRequest, randomNumber, Now.ToUniversalTime)
                timeStampToken = BouncyTimeStampResponse.GetEncoded()
            Catch ex As Exception
                LastError = ex.Message
            End Try

            ' A zero-length result means the response step threw; the bare token is then generated
            ' with the earlier timeStamp value, so callers may get either a full response or just
            ' the token.
            If timeStampToken.Length = 0 Then
                Try
                    BouncyTimeStampToken = BouncyTimeStampTokenGenerator.Generate(BouncyCastleTimeStampRequest, randomNumber, timeStamp)
                    timeStampToken = BouncyTimeStampToken.GetEncoded()
                Catch ex As Exception
                    LastError = ex.Message
                End Try
            End If
            Out = timeStampToken
        End If
        Return Out
    End Function

    ''' <summary>
    ''' Builds or parses a time-stamp request from HashBytes, signs a token with Key and cert, and
    ''' returns the DER-encoded token, not a full response, or a zero-length array on failure. Under
    ''' Resume Next each failing step is skipped, and only the latest error description ends up in
    ''' LastError.
    ''' </summary>
    Public Overloads Shared Function CreateTimeStamp(ByVal HashBytes() As Byte, ByRef Key As Org.BouncyCastle.Crypto.AsymmetricKeyParameter, ByRef cert As Org.BouncyCastle.X509.X509Certificate, Optional ByVal tsaPolicyOID As String = "1.3.6.1.4.1.5309.1.2.3", Optional ByRef LastError As String = "", Optional ByVal isRequest As Boolean = False) As Byte()

        On Error Resume Next
        Dim Out() As Byte
        Dim CertList As System.Collections.IList = Nothing
        Dim HashAlgOID As String
        Dim logRequest As Boolean
        Dim timeStampToken() As Byte
        Dim randomNumber As Org.BouncyCastle.Math.BigInteger
        Dim BouncyStoreOfCertificateChains As Org.BouncyCastle.X509.Store.IX509Store = Nothing

        ReDim timeStampToken(-1)
        logRequest = False
        Out = timeStampToken
        HashAlgOID = ""

        If tsaPolicyOID Is Nothing Or Split(tsaPolicyOID, ".").Length < 2 Then tsaPolicyOID = "1.3.6.1.4.1.5309.1.2.3"
        ' This uses the same random 64-bit serial number scheme as the Try-based variant.
        randomNumber = New Org.BouncyCastle.Math.BigInteger(64, New Org.BouncyCastle.Security.SecureRandom())

        ' The same length rule applies here: any length other than a digest size switches to
        ' parsing.
        If HashBytes.Length = 16 Or HashBytes.Length = 32 Or HashBytes.Length = 20 Or HashBytes.Length = 48 Or HashBytes.Length = 64 Then
            'OK, continue
        Else
            isRequest = True
        End If

        If HashBytes.Length = 16 Or HashBytes.Length = 32 Or HashBytes.Length = 20 Or HashBytes.Length = 48 Or HashBytes.Length = 64 Or isRequest Then
            Dim BouncyCastleTimeStampRequestGenerator As New Org.BouncyCastle.Tsp.TimeStampRequestGenerator
            Dim BouncyCastleTimeStampRequest As Org.BouncyCastle.Tsp.TimeStampRequest = Nothing
            If isRequest Then
                'request that will actually be nounce and hashAlgOiD containing
                BouncyCastleTimeStampRequest = New Org.BouncyCastle.Tsp.TimeStampRequest(HashBytes)
                ' A request that is not valid DER leaves the object as Nothing; the property reads
                ' then fail, Resume Next skips them and HashAlgOID stays empty.
                If BouncyCastleTimeStampRequest.CertReq Then
                    BouncyCastleTimeStampRequestGenerator.SetCertReq(True)
                    logRequest = True
                End If
                Dim msgImprintDigest() As Byte = BouncyCastleTimeStampRequest.GetMessageImprintDigest
                Dim res2 As String = BouncyCastleTimeStampRequest.MessageImprintAlgOid
                If Trim(res2) <> "" Then HashAlgOID = res2
                ' Clears errors from parsing so they are not reported; a bad request shows up
                ' later as a generator or Generate error instead.
                Err.Clear()
            Else
                'Request, for now just turn on CertReq
                BouncyCastleTimeStampRequestGenerator.SetCertReq(True)
                ' Built requests always ask for the signer certificate, so it is always attached
                ' on this path.
                logRequest = True
                Select Case HashBytes.Length
                    Case 16
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.MD5, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.MD5
                    Case 20
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha1, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha1
                    Case 32
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha256, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha256
                    Case 48
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha384, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha384
                    Case 64
                        BouncyCastleTimeStampRequest = BouncyCastleTimeStampRequestGenerator.Generate(Org.BouncyCastle.Tsp.TspAlgorithms.Sha512, HashBytes)
                        HashAlgOID = Org.BouncyCastle.Tsp.TspAlgorithms.Sha512
                End Select
            End If
            Err.Clear()
            ' If construction fails, for example because a failed parse left HashAlgOID empty, the
            ' variable stays Nothing, and each later call on it is skipped with its error
            ' recorded.
            Dim BouncyTimeStampTokenGenerator As New Org.BouncyCastle.Tsp.TimeStampTokenGenerator(Key, cert, HashAlgOID, tsaPolicyOID)
            If Err.Number Then
                LastError = Err.Description
                Call Err.Clear()
            End If
            If logRequest Then
                'change CertReq to Number of certificates you want to include in response appended to the timeStampToken.
                CertList = New System.Collections.ArrayList
                ' Only the signer's certificate goes into the store that is attached to the token.
                CertList.Add(cert)
                ' Need to send some certificates back so that the receiver can authenticate the response with our root certificate
                BouncyStoreOfCertificateChains = Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection", New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters(CertList))
                BouncyTimeStampTokenGenerator.SetCertificates(BouncyStoreOfCertificateChains)
                If Err.Number Then
                    LastError = Err.Description
                    Call Err.Clear()
                End If
            End If
            ' The current UTC time becomes the token's generation time and randomNumber becomes
            ' its serial number.
            Dim BouncyTimeStampToken As Org.BouncyCastle.Tsp.TimeStampToken = BouncyTimeStampTokenGenerator.Generate(BouncyCastleTimeStampRequest, randomNumber, DateTime.UtcNow)
            If Err.Number Then
                LastError = Err.Description
                Call Err.Clear()
            End If
            ' Nothing here means signing failed, and the zero-length array set at the start is
            ' returned.
            If Not BouncyTimeStampToken Is Nothing Then
                timeStampToken = BouncyTimeStampToken.GetEncoded()
            End If
            Out = timeStampToken
        End If
        Return Out
    End Function

End Class
End Namespace
