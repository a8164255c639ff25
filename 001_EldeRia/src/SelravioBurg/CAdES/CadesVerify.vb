Imports Org.BouncyCastle
Imports System.Collections.Generic
Imports Org.BouncyCastle.Asn1.Cms
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Store
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Asn1.Sec
Imports EldeRia.SelravioBurg.Timestamping

Namespace SelravioBurg.CAdES
<Serializable>
Friend Class CadesVerify

    Const _ID_TIME_STAMP_TOKEN_ As String = "1.2.840.113549.1.9.16.2.14"

#Region " Fields "

    ' Stores the signature data loaded from the file
    Private cmsSignedData As CmsSignedData
    Private signatureInfos As List(Of CadesSignatureInfo)

#End Region



#Region " Properties "
    Public ReadOnly Property Signatures As List(Of CadesSignatureInfo)
        Get
            Return signatureInfos
        End Get
    End Property
    Public DocumentName As String
    Public UnsignedDocument As Byte()

#End Region

    ''' <summary>
    ''' Constructor; accepts the CAdES file path
    ''' Add an event handler for any unhandled exceptions.
    ''' See MyHandler
    ''' </summary>
    Sub New(ByVal signedFile As String)

        RemoveHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
        AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)

        If Not IO.File.Exists(signedFile) Then

        End If
        If Not (IO.Path.GetFileNameWithoutExtension(signedFile).Contains("."c)) Then DocumentName = IO.Path.GetFileNameWithoutExtension(signedFile)
        Dim signed64 As String
        Try
            signed64 = IO.File.ReadAllText(signedFile).Replace("-----BEGIN PKCS7-----", "").Replace("-----END PKCS7-----", "")
            processSignedFile(Convert.FromBase64String(signed64), Nothing)
        Catch ex As Exception
            processSignedFile(IO.File.ReadAllBytes(signedFile), Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Constructor; loads CadesSignature from byteArray
    ''' Add an event handler for any unhandled exceptions.
    ''' See MyHandler
    ''' </summary>
    ''' <param name="signedArray"></param>
    ''' <remarks></remarks>
    Sub New(ByVal signedArray As Byte())
        processSignedFile(signedArray, Nothing)
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
        AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)

    End Sub

    ''' <summary>
    ''' Constructor; loads CadesSignature from byteArray
    ''' handles possibility of external document
    ''' Add an event handler for any unhandled exceptions.
    ''' See MyHandler
    ''' </summary>
    ''' <param name="signedArray"></param>
    ''' <param name="orgdata"></param>
    ''' <remarks></remarks>
    Sub New(ByVal signedArray As Byte(), ByVal orgdata As Byte())
        If orgdata IsNot Nothing AndAlso orgdata.Length > 0 Then
            processSignedFile(signedArray, orgdata)
        Else
            processSignedFile(signedArray, Nothing)
        End If
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
        AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
    End Sub

    Public Shared Sub MyHandler(ByVal sender As System.Object, ByVal args As UnhandledExceptionEventArgs)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Verifies the signed file, and decodes it
    ''' extracting the signatures</summary>
    Private Sub processSignedFile(ByVal signedArray As Byte(), Optional ByVal orgdata As Byte() = Nothing)

        'Convert the file to CmsSignedData.  If it is detached, 
        ' use a CmsProcessableByteArray object
        Try
            ' Throws when the bytes are no CMS signed data; a detached signature parses without content
            cmsSignedData = New CmsSignedData(signedArray)
        Catch ex As Exception
            Throw
        End Try

        ' A detached signature is bound to the separately supplied document
        If cmsSignedData IsNot Nothing AndAlso cmsSignedData.SignedContent Is Nothing AndAlso orgdata IsNot Nothing AndAlso orgdata.Length > 0 Then
            cmsSignedData = New CmsSignedData(New CmsProcessableByteArray(orgdata), signedArray)
        End If

        'Store the document with its embeded document name and document description
        Try
            ' Try to get the original file if it is embeded in the PKCS7 signature
            UnsignedDocument = cmsSignedData.SignedContent.GetContent()

        Catch ex As Exception
            If orgdata IsNot Nothing Then
                If orgdata.Length > 0 Then
                    UnsignedDocument = orgdata
                Else
                    ' Can't set the document name if you don't have the original document
                End If
            Else
                ' Can't set the document name if you don't have the original document
            End If
        End Try


        ' Initialize signer/signature storage
        signatureInfos = New List(Of CadesSignatureInfo)


        ' Loop through each signer in CadesSignedData
        For Each signerInformation As SignerInformation In cmsSignedData.GetSignerInfos().GetSigners()

            ' Create signature info entry
            Dim signatureInfo As New CadesSignatureInfo()

            ' Extract the signature's Authenticated Attributes
            Dim attribute As Asn1.Cms.Attribute

            ' Document's name
            Try
                attribute = signerInformation.SignedAttributes(New DerObjectIdentifier("1.3.6.1.4.1.311.88.2.1"))
                Dim fileNamebyte As Byte() = attribute.AttrValues(0).GetEncoded()
                Dim docName = New Pkcs9DocumentName(fileNamebyte)
                If Not String.IsNullOrEmpty(docName.DocumentName) Then
                    Me.DocumentName = docName.DocumentName
                End If
            Catch ex As Exception

            End Try

            ' Document's doc desc
            Try
                attribute = signerInformation.SignedAttributes(New DerObjectIdentifier("1.3.6.1.4.1.311.88.2.2"))
                Dim docDescbyte As Byte() = attribute.AttrValues(0).GetEncoded()
                Dim documentDescription = New Pkcs9DocumentDescription(docDescbyte)
                If Not String.IsNullOrEmpty(documentDescription.DocumentDescription) Then
                    signatureInfo.SignatureReason = documentDescription.DocumentDescription
                End If
            Catch ex As Exception

            End Try

            ' Cades signing time
            Try
                attribute = signerInformation.SignedAttributes(CmsAttributes.SigningTime)
                Dim signingTimeByte As Byte() = attribute.AttrValues(0).GetEncoded()
                Dim signingTime = New Pkcs9SigningTime(signingTimeByte)
                signatureInfo.SignatureTime = signingTime.SigningTime
            Catch ex As Exception
                signatureInfo.SignatureTime = Nothing
            End Try

            ' Signature Timestamping
            Try
                attribute = signerInformation.UnsignedAttributes(New DerObjectIdentifier(_ID_TIME_STAMP_TOKEN_))
                Dim timeStampTokenByte As Byte() = attribute.AttrValues(0).GetEncoded()
                Dim ti = New TimestampInfo(timeStampTokenByte)
                signatureInfo.TimestampInfo = ti
                signatureInfo.SignatureIsTimestamped = True
            Catch ex As Exception
                signatureInfo.SignatureIsTimestamped = False
            End Try

            ' Retrieve X509 certificates from CmsSignedData
            Dim certificates As IX509Store
            Try
                certificates = cmsSignedData.GetCertificates("Collection")

                ' Fetch the signer's certificate, and then erxtract and 
                ' store the certificate fields in our SignatureInfo class
                Dim enumerator = certificates.GetMatches(signerInformation.SignerID).GetEnumerator()
                enumerator.MoveNext()
                Dim certificate As Org.BouncyCastle.X509.X509Certificate = enumerator.Current
                signatureInfo.SignatureCertificate = New X509Certificate2(certificate.GetEncoded())

                ' Check if the signature is valid
                Try
                    signatureInfo.SignatureIsValid = signerInformation.Verify(certificate.GetPublicKey())
                Catch ex As Exception
                    signatureInfo.SignatureIsValid = False
                End Try


            Catch ex As Exception

            End Try

            ' Extract the HashAlgorithm used for the document hash
            ' that was signed.  This is not part of the attributes
            ' of X509Certificate2 type, but is stored directly in its property
            Try
                signatureInfo.HashAlgorithm = New Oid(signerInformation.DigestAlgOid)
            Catch ex As Exception

            End Try

            ' Add this signer and her info to our list
            signatureInfos.Add(signatureInfo)

        Next signerInformation

    End Sub

End Class
End Namespace
