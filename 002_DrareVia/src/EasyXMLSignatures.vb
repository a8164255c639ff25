Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

''' <summary>
''' Enveloped XAdES signatures of XML files over System.Security.Cryptography.Xml: XAdES-BES
''' (SignedProperties with signing time, signing certificate, production place and commitment) and
''' XAdES-T (an RFC 3161 time stamp over the SignatureValue in the UnsignedSignatureProperties).
''' </summary>
Public Class EasyXMLSignatures

    ''' <summary>
    ''' Every xades: element is created in this namespace, and Namespaces maps the "xades" prefix to
    ''' it, so the XPath in RequestTimeStamp finds what QualifyingProperties wrote.
    ''' </summary>
    Private Const XadesNamespaceUrl As String = "http://uri.etsi.org/01903/v1.3.2#"

    ''' <summary>
    ''' Used to build the Ids "Signature-" and "SignedProperties-". The properties reference, the
    ''' QualifyingProperties Target and the SignedProperties Id all depend on it, so it has to be
    ''' set before ComputeXMLSignature.
    ''' </summary>
    Public Property signatureID As String = ""
    ''' <summary>
    ''' Set on SignatureValue only after signing. SignatureValue lies outside SignedInfo, so adding
    ''' this attribute leaves the signature valid.
    ''' </summary>
    Public Property signatureValueID As String = ""
    ''' <summary>Written as SigningTime when set; left out when the time stamp gives the time.</summary>
    Public Property signingTime As Date = Nothing
    ''' <summary>PIN of the key container (smart card or token) of the certificate.</summary>
    Public Property TokenPassword As Security.SecureString = Nothing

    ''' <summary>
    ''' Set by FindCertificate, which has to run first. When it is Nothing, ComputeXMLSignature
    ''' fails and returns Nothing.
    ''' </summary>
    Private _certificate As X509Certificate2 = Nothing
    ''' <summary>
    ''' Set by ComputeXMLSignature and read afterwards by RequestTimeStamp, SaveSignedDocument and
    ''' GetSignedXMLData.
    ''' </summary>
    Private _document As XmlDocument = Nothing
    Private _signature As XmlElement = Nothing
    ''' <summary>
    ''' Holds City, StateOrProvince, PostalCode and CountryName in that order, which is the same
    ''' order as the element names used in QualifyingProperties.
    ''' </summary>
    Private _productionPlace() As String = Nothing
    ''' <summary>
    ''' Index 0 is the identifier URI, 1 the qualifier and 2 the reference Id.
    ''' </summary>
    Private _commitment() As String = Nothing

    ''' <summary>
    ''' SignedXml that also finds elements by Id inside its own ds:Object, where the SignedProperties
    ''' are while the signature is computed and not yet in the document.
    ''' </summary>
    Private Class XadesSignedXml
        Inherits SignedXml

        ''' <summary>
        ''' Passing the document lets the base lookup resolve Ids that are already in it, such as
        ''' the whole-document reference.
        ''' </summary>
        Public Sub New(ByVal document As XmlDocument)
            MyBase.New(document)
        End Sub

        ''' <summary>
        ''' The base lookup runs first. When it finds nothing, each ds:Object's nodes are searched.
        ''' For example, "#SignedProperties-7" is not in the loaded file during ComputeSignature,
        ''' but it is found under the QualifyingProperties element of the DataObject.
        ''' </summary>
        Public Overrides Function GetIdElement(ByVal document As XmlDocument, ByVal idValue As String) As XmlElement
            Dim found As XmlElement = MyBase.GetIdElement(document, idValue)
            If found Is Nothing Then
                For Each dataObject As DataObject In Me.Signature.ObjectList
                    For Each node As XmlNode In dataObject.Data
                        ' descendant-or-self lets the node itself match as well as any element
                        ' below it.
                        found = node.SelectSingleNode("descendant-or-self::*[@Id='" & idValue & "']")
                        If Not found Is Nothing Then Return found
                    Next
                Next
            End If
            Return found
        End Function
    End Class

    Public Sub AddSignatureProductionPlace(ByVal City As String, ByVal StateOrProvince As String, ByVal PostalCode As String, ByVal CountryName As String)
        ' Only stored here; the values are written when ComputeXMLSignature builds the properties,
        ' so this must be called before it. Empty parts are left out.
        _productionPlace = {City, StateOrProvince, PostalCode, CountryName}
    End Sub

    ''' <summary>
    ''' The commitment applies to the reference with Id indicationID, or to all signed data objects
    ''' when it is empty.
    ''' </summary>
    Public Sub AddCommitmentTypeIndication(ByVal identifierURI As String, ByVal qualifier As String, ByVal indicationID As String)
        ' The indicationID becomes both the whole-document reference's Id and the ObjectReference
        ' target "#indicationID", which keeps the two linked.
        _commitment = {identifierURI, qualifier, indicationID}
    End Sub

    ''' <summary>
    ''' Takes the certificate with this SHA-1 thumbprint and its private key from the given
    ''' certificates, else from the My store of the current user, then of the local machine.
    ''' </summary>
    Public Function FindCertificate(ByVal sha1Thumbprint As String, ByVal certificates As X509Certificate2Collection) As Boolean
        ' Cleared first, so a failed search leaves no certificate from an earlier call.
        _certificate = Nothing
        ' Removing spaces lets a thumbprint copied as "AB CD EF …" still match.
        sha1Thumbprint = Replace(Trim(sha1Thumbprint), " ", "")
        If Not certificates Is Nothing Then
            ' When a collection is given, the stores are never searched, even if it has no match.
            ' With validOnly False, expired or untrusted certificates match too.
            _certificate = FirstWithKey(certificates.Find(X509FindType.FindByThumbprint, sha1Thumbprint, False))
        Else
            For Each location As StoreLocation In {StoreLocation.CurrentUser, StoreLocation.LocalMachine}
                Dim store As New X509Store(StoreName.My, location)
                Try
                    ' With OpenExistingOnly, a missing store throws. The empty Catch then moves on
                    ' to the next location.
                    store.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
                    _certificate = FirstWithKey(store.Certificates.Find(X509FindType.FindByThumbprint, sha1Thumbprint, False))
                Catch ex As Exception
                Finally
                    store.Close()
                End Try
                ' A match in CurrentUser wins, and LocalMachine is searched only when CurrentUser
                ' had none.
                If Not _certificate Is Nothing Then Exit For
            Next
        End If
        Return Not _certificate Is Nothing
    End Function

    ''' <summary>
    ''' Certificates without a private key are skipped because signing needs the key. An empty
    ''' collection gives Nothing.
    ''' </summary>
    Private Shared Function FirstWithKey(ByVal found As X509Certificate2Collection) As X509Certificate2
        For Each cert As X509Certificate2 In found
            If cert.HasPrivateKey Then Return cert
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' As Crypto.Logon2Card of EldeRia does: opening the key's provider with the PIN logs on to the
    ''' card or token, so that signing asks for none. A failed logon is left to the signing.
    ''' </summary>
    Private Sub LogOnToken()
        Try
            ' Only CAPI RSA keys can take the PIN this way. With another key type, or with no
            ' TokenPassword, nothing happens.
            Dim csp As RSACryptoServiceProvider = TryCast(_certificate.PrivateKey, RSACryptoServiceProvider)
            If Not TokenPassword Is Nothing And Not csp Is Nothing Then
                ' The provider is reopened with the same provider type and name, but with
                ' KeyNumber 1 (exchange key) in that provider's default container.
                Dim container As New CspParameters(csp.CspKeyContainerInfo.ProviderType, csp.CspKeyContainerInfo.ProviderName)
                container.KeyNumber = 1
                container.Flags = CspProviderFlags.UseDefaultKeyContainer
                container.KeyPassword = TokenPassword
                ' Constructing the provider with KeyPassword is what presents the PIN to the card.
                Dim logon As New RSACryptoServiceProvider(container)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>hashAlg: 0 SHA-1, 1 SHA-256, 2 SHA-512, 3 SHA-384.</summary>
    Private Shared Function DigestUrl(ByVal hashAlg As Integer) As String
        ' The same hashAlg numbering is used by HashOf, the SignatureMethod choice and the TSA
        ' algorithm, so all of them must stay in step. Any other value, negatives included, falls
        ' back to SHA-1.
        Select Case hashAlg
            Case 1
                Return SignedXml.XmlDsigSHA256Url
            Case 2
                Return SignedXml.XmlDsigSHA512Url
            Case 3
                Return SignedXml.XmlDsigSHA384Url
            Case Else
                Return SignedXml.XmlDsigSHA1Url
        End Select
    End Function

    ''' <summary>
    ''' This must map each hashAlg to the algorithm that DigestUrl names, so that every DigestValue
    ''' matches its DigestMethod.
    ''' </summary>
    Private Shared Function HashOf(ByVal data() As Byte, ByVal hashAlg As Integer) As Byte()
        Select Case hashAlg
            Case 1
                Return SHA256.Create().ComputeHash(data)
            Case 2
                Return SHA512.Create().ComputeHash(data)
            Case 3
                Return SHA384.Create().ComputeHash(data)
            Case Else
                Return SHA1.Create().ComputeHash(data)
        End Select
    End Function

    ''' <summary>
    ''' Signs the XML file with an enveloped XAdES-BES signature appended to its root element and
    ''' returns the ds:Signature element, or Nothing on failure.
    ''' </summary>
    Public Function ComputeXMLSignature(ByVal XMLPath As String, ByVal hashAlg As Integer, ByVal canonicalize As Boolean) As XmlElement
        ' Any exception, such as an unreadable file, a missing certificate or an unusable key,
        ' clears _signature and returns Nothing. A later RequestTimeStamp then also returns
        ' Nothing.
        Try
            _document = New XmlDocument
            ' Keeping whitespace makes the saved file contain exactly the text that the
            ' whole-document reference digested.
            _document.PreserveWhitespace = True
            _document.Load(XMLPath)

            Dim signer As New XadesSignedXml(_document)
            ' The PIN logon has to happen before the private key is taken and used.
            LogOnToken()
            signer.SigningKey = _certificate.PrivateKey
            ' Must equal the Target "#Signature-" written by QualifyingProperties.
            signer.Signature.Id = "Signature-" & signatureID
            ' Only RSA signature methods are chosen, so the certificate's key must be RSA.
            Select Case hashAlg
                Case 1
                    signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url
                Case 2
                    signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA512Url
                Case 3
                    signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA384Url
                Case Else
                    signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
            End Select

            ' An empty URI references the whole document. The enveloped transform drops the
            ' Signature element from the digest, so appending it to the root later does not change
            ' the digest.
            Dim documentReference As New Reference("")
            documentReference.DigestMethod = DigestUrl(hashAlg)
            documentReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            If canonicalize Then documentReference.AddTransform(New XmlDsigC14NTransform())
            ' Giving the reference this Id is what the ObjectReference "#Id" in the commitment
            ' points at.
            If Not _commitment Is Nothing AndAlso _commitment(2) <> "" Then documentReference.Id = _commitment(2)
            signer.AddReference(documentReference)

            ' Exclusive canonicalization keeps the digest of the SignedProperties the same inside
            ' the signature as outside, where they are while it is computed.
            Dim propertiesReference As New Reference("#SignedProperties-" & signatureID)
            ' The XAdES type tells verifiers that this reference covers the SignedProperties.
            propertiesReference.Type = "http://uri.etsi.org/01903#SignedProperties"
            propertiesReference.DigestMethod = DigestUrl(hashAlg)
            propertiesReference.AddTransform(New XmlDsigExcC14NTransform())
            signer.AddReference(propertiesReference)

            Dim qualifying As New DataObject
            ' The xades document's only child is its QualifyingProperties element, so the
            ' ds:Object holds exactly that element.
            qualifying.Data = QualifyingProperties(hashAlg).ChildNodes
            signer.AddObject(qualifying)

            Dim keyInfo As New KeyInfo
            ' KeyInfoX509Data built from the certificate embeds it, so verifiers can check the
            ' signature without the store.
            keyInfo.AddClause(New KeyInfoX509Data(_certificate))
            signer.KeyInfo = keyInfo

            ' Both references are digested here, with #SignedProperties resolved through the
            ' overridden GetIdElement, and then SignedInfo is signed.
            signer.ComputeSignature()
            ' A deep import is needed before the element can be appended to _document.
            _signature = CType(_document.ImportNode(signer.GetXml(), True), XmlElement)
            _signature.Item("SignatureValue", SignedXml.XmlDsigNamespaceUrl).SetAttribute("Id", "SignatureValue-" & signatureValueID)
            ' Appended as the last child of the root. The enveloped transform excludes it from the
            ' document digest.
            _document.DocumentElement.AppendChild(_signature)
            Return _signature
        Catch ex As Exception
            _signature = Nothing
            Return Nothing
        End Try
    End Function

    Private Function QualifyingProperties(ByVal hashAlg As Integer) As XmlDocument
        Dim xades As New XmlDocument
        xades.PreserveWhitespace = True
        ' The markup has no whitespace between elements, so FirstChild below lands on
        ' SignedProperties and then SignedSignatureProperties, not on text nodes.
        xades.LoadXml("<xades:QualifyingProperties xmlns:xades=""" & XadesNamespaceUrl & """ xmlns:ds=""" & SignedXml.XmlDsigNamespaceUrl & """ Target=""#Signature-" & signatureID & """>" &
                      "<xades:SignedProperties Id=""SignedProperties-" & signatureID & """><xades:SignedSignatureProperties/></xades:SignedProperties></xades:QualifyingProperties>")
        Dim signedProperties As XmlElement = xades.DocumentElement.FirstChild
        Dim signatureProperties As XmlElement = signedProperties.FirstChild

        ' An unset Date equals Nothing, so SigningTime is written only when set. It is written in
        ' UTC with a trailing Z and whole seconds.
        If signingTime <> Nothing Then
            AddXades(signatureProperties, "SigningTime", signingTime.ToUniversalTime.ToString("yyyy-MM-dd\THH:mm:ss\Z"))
        End If
        ' Children are appended in the order SigningTime, SigningCertificate and
        ' SignatureProductionPlace, which is the order they appear in.
        Dim cert As XmlElement = AddXades(AddXades(signatureProperties, "SigningCertificate"), "Cert")
        Dim certDigest As XmlElement = AddXades(cert, "CertDigest")
        AddDs(certDigest, "DigestMethod").SetAttribute("Algorithm", DigestUrl(hashAlg))
        ' The digest covers the DER certificate, using the algorithm named in DigestMethod just
        ' above.
        AddDs(certDigest, "DigestValue", Convert.ToBase64String(HashOf(_certificate.RawData, hashAlg)))
        Dim issuerSerial As XmlElement = AddXades(cert, "IssuerSerial")
        AddDs(issuerSerial, "X509IssuerName", _certificate.IssuerName.Name)
        ' SerialNumber is a hex string, but X509SerialNumber is written in decimal. For example,
        ' "0A1F" gives 2591.
        AddDs(issuerSerial, "X509SerialNumber", New Org.BouncyCastle.Math.BigInteger(_certificate.SerialNumber, 16).ToString())

        If Not _productionPlace Is Nothing Then
            Dim place As XmlElement = AddXades(signatureProperties, "SignatureProductionPlace")
            Dim names() As String = {"City", "StateOrProvince", "PostalCode", "CountryName"}
            For index As Integer = 0 To 3
                If _productionPlace(index) <> "" Then AddXades(place, names(index), _productionPlace(index))
            Next
        End If

        If Not _commitment Is Nothing Then
            ' Appended after SignedSignatureProperties, inside SignedProperties, so it is covered
            ' by the properties reference.
            Dim indication As XmlElement = AddXades(AddXades(signedProperties, "SignedDataObjectProperties"), "CommitmentTypeIndication")
            AddXades(AddXades(indication, "CommitmentTypeId"), "Identifier", _commitment(0))
            ' A named reference gives ObjectReference; an empty one gives AllSignedDataObjects.
            If _commitment(2) <> "" Then
                AddXades(indication, "ObjectReference", "#" & _commitment(2))
            Else
                AddXades(indication, "AllSignedDataObjects")
            End If
            ' The qualifier is written only when one was given.
            If _commitment(1) <> "" Then
                AddXades(AddXades(indication, "CommitmentTypeQualifiers"), "CommitmentTypeQualifier", _commitment(1))
            End If
        End If
        Return xades
    End Function

    Private Shared Function AddXades(ByVal parent As XmlElement, ByVal name As String, Optional ByVal text As String = Nothing) As XmlElement
        Return AddElement(parent, "xades", name, XadesNamespaceUrl, text)
    End Function

    Private Shared Function AddDs(ByVal parent As XmlElement, ByVal name As String, Optional ByVal text As String = Nothing) As XmlElement
        Return AddElement(parent, "ds", name, SignedXml.XmlDsigNamespaceUrl, text)
    End Function

    Private Shared Function AddElement(ByVal parent As XmlElement, ByVal prefix As String, ByVal name As String, ByVal namespaceUrl As String, ByVal text As String) As XmlElement
        ' The element is created in the parent's own document, so the helpers work both for the
        ' detached xades document and for _document.
        Dim element As XmlElement = parent.OwnerDocument.CreateElement(prefix, name, namespaceUrl)
        ' Nothing leaves the element empty, as needed for AllSignedDataObjects and for
        ' DigestMethod, which carries only an attribute.
        If Not text Is Nothing Then element.InnerText = text
        parent.AppendChild(element)
        Return element
    End Function

    ''' <summary>
    ''' Has the TSA at url time-stamp the exclusively canonicalized SignatureValue (RFC 3161) and adds
    ''' the token as UnsignedSignatureProperties/SignatureTimeStamp (XAdES-T). Returns the
    ''' ds:Signature element, or Nothing on failure.
    ''' </summary>
    Public Function RequestTimeStamp(ByVal url As String, ByVal timeStampId As String, ByVal hashAlg As Integer) As XmlElement
        ' Needs _signature from a successful ComputeXMLSignature. Any failure (missing signature,
        ' network, rejected or mismatching response) returns Nothing with the document unchanged.
        Try
            Dim signatureValue As New XmlDocument
            signatureValue.PreserveWhitespace = True
            ' Copying SignatureValue into its own document lets exclusive C14N serialize it apart
            ' from its context.
            signatureValue.LoadXml(_signature.Item("SignatureValue", SignedXml.XmlDsigNamespaceUrl).OuterXml)
            Dim c14n As New XmlDsigExcC14NTransform
            c14n.LoadInput(signatureValue)
            Dim canonical As New IO.MemoryStream
            CType(c14n.GetOutput(GetType(IO.Stream)), IO.Stream).CopyTo(canonical)

            Dim requestGenerator As New Org.BouncyCastle.Tsp.TimeStampRequestGenerator
            ' Asks the TSA to include its certificate in the token.
            requestGenerator.SetCertReq(True)
            ' The algorithm named in the request must match the HashOf algorithm used for the
            ' imprint below.
            Dim tsAlgorithm As String = Org.BouncyCastle.Tsp.TspAlgorithms.Sha1
            If hashAlg = 1 Then tsAlgorithm = Org.BouncyCastle.Tsp.TspAlgorithms.Sha256
            If hashAlg = 2 Then tsAlgorithm = Org.BouncyCastle.Tsp.TspAlgorithms.Sha512
            If hashAlg = 3 Then tsAlgorithm = Org.BouncyCastle.Tsp.TspAlgorithms.Sha384
            ' A random 64-bit nonce that Validate checks is echoed in the response.
            Dim nonce As New Org.BouncyCastle.Math.BigInteger(64, New Org.BouncyCastle.Security.SecureRandom)
            Dim tsRequest As Org.BouncyCastle.Tsp.TimeStampRequest = requestGenerator.Generate(tsAlgorithm, HashOf(canonical.ToArray, hashAlg), nonce)
            Dim request() As Byte = tsRequest.GetEncoded()

            ' The result is cast to HttpWebRequest, so a URL that is not HTTP(S) fails here and
            ' returns Nothing.
            Dim TSARequest As Net.HttpWebRequest = Net.WebRequest.Create(url)
            TSARequest.Method = "POST"
            TSARequest.ContentType = "application/timestamp-query"
            TSARequest.ContentLength = request.Length
            Using TSARequestStream As IO.Stream = TSARequest.GetRequestStream()
                TSARequestStream.Write(request, 0, request.Length)
            End Using
            Dim tsResponse As Org.BouncyCastle.Tsp.TimeStampResponse
            Using TSAResponse As Net.WebResponse = TSARequest.GetResponse()
                ' The response is parsed completely while its stream is still open.
                tsResponse = New Org.BouncyCastle.Tsp.TimeStampResponse(New IO.BufferedStream(TSAResponse.GetResponseStream()))
            End Using
            ' Throws when the token does not match the request's imprint or nonce. A rejected
            ' request carries no token and is handled on the next line.
            tsResponse.Validate(tsRequest)
            If tsResponse.TimeStampToken Is Nothing Then Return Nothing

            ' The signature is already in _document, so the prefixed path resolves through the
            ' ds/xades mapping.
            Dim qualifying As XmlElement = _signature.SelectSingleNode("ds:Object/xades:QualifyingProperties", Namespaces(_document))
            ' Unsigned properties lie outside SignedProperties, so adding them after signing does
            ' not change any digest.
            Dim timeStamp As XmlElement = AddXades(AddXades(AddXades(qualifying, "UnsignedProperties"), "UnsignedSignatureProperties"), "SignatureTimeStamp")
            timeStamp.SetAttribute("Id", "SignatureTimeStamp-" & timeStampId)
            ' Names the same exclusive C14N used above, so a verifier can rebuild the imprint.
            AddDs(timeStamp, "CanonicalizationMethod").SetAttribute("Algorithm", SignedXml.XmlDsigExcC14NTransformUrl)
            AddXades(timeStamp, "EncapsulatedTimeStamp", Convert.ToBase64String(tsResponse.TimeStampToken.GetEncoded()))
            Return _signature
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The XPath prefixes are bound to the same namespace URLs used to create the elements; the
    ''' prefixes in the document itself don't matter.
    ''' </summary>
    Private Shared Function Namespaces(ByVal document As XmlDocument) As XmlNamespaceManager
        Dim manager As New XmlNamespaceManager(document.NameTable)
        manager.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
        manager.AddNamespace("xades", XadesNamespaceUrl)
        Return manager
    End Function

    Public Sub SaveSignedDocument(ByVal XMLPath As String)
        ' Writes the document with the appended signature. Whitespace is kept as loaded, so the
        ' file remains verifiable.
        _document.Save(XMLPath)
    End Sub

    ''' <summary>
    ''' Returns the same bytes SaveSignedDocument would write, but in memory instead of to a file.
    ''' </summary>
    Public Function GetSignedXMLData() As Byte()
        Using data As New IO.MemoryStream
            _document.Save(data)
            Return data.ToArray
        End Using
    End Function

End Class
