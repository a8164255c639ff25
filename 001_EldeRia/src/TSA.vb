''' <summary>
''' Obtains a timestamp token for a hash and leaves the raw reply in rawTsaResponse, which
''' SendTsaWebRequest empties first and fills only on success. For one fixed pseudo-URL the hash is
''' hex-encoded and passed to a late-bound COM object. For any other URL, BuildTsaRequest wraps the
''' hash in a DER request that is POSTed over HTTP, and the body is read back. Both methods run
''' under On Error Resume Next, so failures show up as a False result or an empty array rather than
''' as exceptions.
''' </summary>
<Serializable()> Public Class TSA
    Private requestTsaCertificate As Boolean = True
    Public rawTsaResponse() As Byte = {}

    Public Function SendTsaWebRequest(ByVal tsaUri As String, ByVal hashToTimestamp() As Byte) As Boolean
        On Error Resume Next
        Dim bytesRead As Integer
        Dim tsaRequest() As Byte
        Dim requestStream As IO.Stream
        Dim hexPostData As String
        Dim contentType As String
        Dim responseStream As IO.Stream
        Dim intContentLength As Integer
        Dim bReturn As Boolean = False
        Dim nTotal As Long = 0
        Dim nLength As Long = 0
        Dim NewNetworkCredential As System.Net.ICredentials = Nothing
        Dim hexTSRS As String
        Dim dataLen As Long = 0

        Array.Resize(rawTsaResponse, 0)

        If LCase(Trim(tsaUri)) = LCase(Trim("http://SelravioTimestamper")) Then

            Dim oTSA As Object
            oTSA = CreateObject("SelravioCertInstaller.TSA")

            If oTSA.info > 0 Then
                ' Under On Error Resume Next, a failed CreateObject or info read still falls into
                ' the If body, so this check stops the COM path when either step raised an error.
                If Err.Number = 0 Then
                    hexPostData = ""
                    For dataLen = LBound(hashToTimestamp) To UBound(hashToTimestamp)
                        ' Each byte becomes two uppercase hex digits padded with a leading zero,
                        ' e.g. 10 becomes "0A", so a 32-byte hash gives a 64-character string.
                        hexPostData = Trim(hexPostData & Right("00" & Hex(hashToTimestamp(dataLen)), 2))
                    Next
                    oTSA.Disable_AddTimeStampTokenLabel = True
                    hexTSRS = oTSA.POSTURL(tsaUri, hexPostData, "")
                    oTSA.Disable_AddTimeStampTokenLabel = False

                    ' A reply of 100 characters or fewer, or none when POSTURL fails, is treated as failure.
                    If Len(hexTSRS) > 100 Then

                        Dim ff() As Byte = {}
                        Array.Resize(ff, hexTSRS.Length)
                        For dataLen = 0 To (hexTSRS.Length - 1)
                            ' Each character of the reply becomes one byte holding its character
                            ' code; the text is copied as it is, not decoded from hex.
                            ff(dataLen) = Asc(Mid(hexTSRS, dataLen + 1, 1))
                        Next

                        bReturn = True
                        rawTsaResponse = ff
                    End If
                End If
            End If
            oTSA = Nothing

        Else

            ' An unsupported hash length gives an empty request, which is still sent.
            tsaRequest = BuildTsaRequest(hashToTimestamp)

            'Create the web request to the timestamp server.
            Dim tsaWebRequest As System.Net.WebRequest = System.Net.WebRequest.Create(tsaUri)

            If NewNetworkCredential IsNot Nothing Then
                tsaWebRequest.Credentials = NewNetworkCredential
            End If

            tsaWebRequest.Method = "POST"
            tsaWebRequest.ContentType = "application/timestamp-query"
            tsaWebRequest.ContentLength = tsaRequest.Length
            requestStream = tsaWebRequest.GetRequestStream()
            requestStream.Write(tsaRequest, 0, tsaRequest.Length)
            requestStream.Close()

            'Get Response
            Dim tsaWebResponse As System.Net.WebResponse = tsaWebRequest.GetResponse()
            Dim statusDescription As String
            statusDescription = CType(tsaWebResponse, System.Net.HttpWebResponse).StatusDescription
            contentType = tsaWebResponse.ContentType

            responseStream = tsaWebResponse.GetResponseStream()
            intContentLength = tsaWebResponse.ContentLength

            nTotal = 0

            'load the response into a buffer array
            If intContentLength > 0 Then
                nLength = intContentLength
                ReDim rawTsaResponse(intContentLength - 1)

                ' At most 100 read attempts with 10 ms pauses; if the body is still incomplete
                ' after them, bReturn stays False.
                For dataLen = 1 To 100

                    bytesRead = 0
                    ' Each read asks for the remaining count at offset nTotal; e.g. for 3000 bytes
                    ' arriving as 1460, 1460 and 80, nTotal reaches 3000 on the third pass and the
                    ' loop ends with success.
                    bytesRead = responseStream.Read(rawTsaResponse, nTotal, intContentLength)

                    If bytesRead > 0 Then

                        nTotal = nTotal + bytesRead
                        intContentLength = intContentLength - bytesRead

                        If nTotal >= nLength Or intContentLength < 1 Then
                            bReturn = True
                            Exit For
                        End If

                        System.Threading.Thread.Sleep(10)

                    Else
                        Array.Resize(rawTsaResponse, 0)
                        System.Threading.Thread.Sleep(10)
                    End If
                Next

            Else
                ' Without a content length (e.g. chunked transfer encoding) the body is read to its end.
                Dim responseBody As New IO.MemoryStream
                Err.Clear()
                responseStream.CopyTo(responseBody)
                If Err.Number = 0 Then
                    rawTsaResponse = responseBody.ToArray()
                    bReturn = rawTsaResponse.Length > 0
                End If
            End If

            responseStream.Close()
            tsaWebResponse.Close()

        End If

        ' True means rawTsaResponse holds the whole reply for the caller to parse.
        Return bReturn
    End Function

    Private Function BuildTsaRequest(ByVal hashToTimestamp() As Byte) As Byte()
        On Error Resume Next
        Dim bError As Boolean = False
        Dim nonce() As Byte
        Dim messageDigest() As Byte
        Dim hashOid() As Byte
        Dim algorithmIdentifier() As Byte
        Dim version() As Byte
        Dim nonceConstructed() As Byte
        Dim tspRequest() As Byte
        Dim dataLen As Integer
        Dim dataLen2 As Integer

        tspRequest = {}

        messageDigest = hashToTimestamp
        hashOid = {}
        algorithmIdentifier = {&H5, &H0}
        version = {&H2, &H1, &H1}
        nonceConstructed = {&H1, &H1, &HFF}
        nonce = {0, 0, 0, 0, 0, 0, 0, 0, 0}
        dataLen = 0
        dataLen2 = 0

        'Is hashToTimestamp Ok ?
        If hashToTimestamp.Length > 0 Then
            'What is the Hash Type ?
            Dim HashLen As Integer
            HashLen = hashToTimestamp.Length

            ' The digest length selects the algorithm OID: 20 bytes is SHA-1, 32 SHA-256, 48
            ' SHA-384 and 64 SHA-512; any other length, e.g. 16, sets bError and an empty array is
            ' returned.
            Select Case HashLen
                Case 20
                    hashOid = System.Security.Cryptography.CryptoConfig.EncodeOID("1.3.14.3.2.26")
                Case 32
                    hashOid = System.Security.Cryptography.CryptoConfig.EncodeOID("2.16.840.1.101.3.4.2.1")
                Case 48
                    hashOid = System.Security.Cryptography.CryptoConfig.EncodeOID("2.16.840.1.101.3.4.2.2")
                Case 64
                    hashOid = System.Security.Cryptography.CryptoConfig.EncodeOID("2.16.840.1.101.3.4.2.3")
                Case Else
                    bError = True
            End Select

            If bError = False Then

                ' Make A Random Fill
                For dataLen = LBound(nonce) To UBound(nonce)
                    ' Each nonce byte is redrawn up to 255 times until it is nonzero, so a zero
                    ' byte remains only if every draw was zero.
                    For dataLen2 = 1 To 255
                        nonce(dataLen) = PlainHelper.RandomNumberFromTo(&HFF)
                        If nonce(dataLen) <> 0 Then Exit For
                    Next
                Next
                ' The nonce is a DER INTEGER: its first byte stays positive and nonzero, so it is minimal.
                nonce(0) = (nonce(0) And &H7F) Or 1

                ' Following the calls, the OID and NULL are joined and wrapped as the algorithm
                ' SEQUENCE, the hash becomes an OCTET STRING after it in a second SEQUENCE, and
                ' the version INTEGER 1 goes in front.
                asn.PreAddData(algorithmIdentifier, hashOid)
                hashOid = algorithmIdentifier
                asn.Encapsule(hashOid, &H30)
                asn.Encapsule(messageDigest, &H4)
                asn.PreAddData(messageDigest, hashOid)
                asn.Encapsule(messageDigest, &H30)
                asn.PreAddData(messageDigest, version)
                asn.Encapsule(nonce, &H2)
                ' nonceConstructed starts as the BOOLEAN 01 01 FF, so after the nonce and then
                ' version and imprint are put in front, the outer SEQUENCE ends with that BOOLEAN.
                asn.PreAddData(nonceConstructed, nonce)
                asn.PreAddData(nonceConstructed, messageDigest)
                asn.Encapsule(nonceConstructed, &H30)
                tspRequest = nonceConstructed

                If requestTsaCertificate = True Then
                    ' The BOOLEAN's content byte is the last byte of the request, so only it needs
                    ' changing to turn the certificate request on or off.
                    tspRequest(UBound(tspRequest)) = &HFF  'Turn On TRUE Boolean Value
                Else
                    tspRequest(UBound(tspRequest)) = &H0  'Turn Off FALSE Boolean Value
                End If

            End If ' "bError" check

        End If ' "hashLen" from hashToTimestamp OK ?

        Return tspRequest

    End Function

End Class
