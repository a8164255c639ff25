' Stand-in for a public RFC 3161 time-stamp server (TSA), which can't be reached from here.
' Start: mono TimestampServer.exe PORT PFX-PATH PFX-PASSWORD
' It listens on http://127.0.0.1:PORT/ and answers each application/timestamp-query POST with a
' TimeStampResp made by BouncyCastle, signed with the PFX's key (its certificate needs the critical
' extended key usage timeStamping) and stamped with the current time. It runs until it is ended.
Imports Org.BouncyCastle.Tsp

Module TimestampServer

    Private Const PolicyOid As String = "2.999.1"

    Sub Main(ByVal args() As String)
        Dim store As New Org.BouncyCastle.Pkcs.Pkcs12Store(IO.File.OpenRead(args(1)), args(2).ToCharArray())
        Dim keyAlias As String = store.Aliases.Cast(Of String).First(Function(name) store.IsKeyEntry(name))
        Dim certificate As Org.BouncyCastle.X509.X509Certificate = store.GetCertificate(keyAlias).Certificate
        Dim tokenGenerator As New TimeStampTokenGenerator(store.GetKey(keyAlias).Key, certificate, TspAlgorithms.Sha256, PolicyOid)
        tokenGenerator.SetCertificates(Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection",
            New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters({certificate})))
        Dim serial As Long = DateTime.UtcNow.Ticks

        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Try
                If context.Request.HttpMethod = "POST" And context.Request.ContentType = "application/timestamp-query" Then
                    serial += 1
                    Dim request As New TimeStampRequest(context.Request.InputStream)
                    ' A generator per request: each Generate adds a status string to its generator.
                    Dim responseGenerator As New TimeStampResponseGenerator(tokenGenerator, TspAlgorithms.Allowed)
                    Dim answer() As Byte = responseGenerator.Generate(request, Org.BouncyCastle.Math.BigInteger.ValueOf(serial), DateTime.UtcNow).GetEncoded()
                    context.Response.ContentType = "application/timestamp-reply"
                    context.Response.ContentLength64 = answer.Length
                    context.Response.OutputStream.Write(answer, 0, answer.Length)
                Else
                    context.Response.StatusCode = 400
                End If
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                context.Response.StatusCode = 400
            End Try
            context.Response.Close()
        Loop
    End Sub

End Module
