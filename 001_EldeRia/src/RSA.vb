Imports System, System.IO, System.Text, System.Security, System.Security.Cryptography
''' <summary>
''' RSA Support Functions
''' </summary>
Public Class RSA

    ''' <summary>
    ''' Encrypt the given string using the given key.
    ''' </summary>
    ''' <param name="Data">The string containing the data which must be encrypted.</param>
    ''' <param name="Publickey">XML containing the public RSA key.</param>
    ''' <returns>Returns the encrypted data.</returns>
    Public Shared Function Encrypt(ByVal Data As String, ByVal Publickey As String) As RSAResult
        Try
            Dim unicode As UnicodeEncoding = New UnicodeEncoding
            Return Encrypt(unicode.GetBytes(Data), Publickey)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encrypt the given bytes using the given key.
    ''' </summary>
    ''' <param name="Data">The bytes which must be encrypted.</param>
    ''' <param name="Publickey">The public key.</param>
    ''' <returns>Returns the encrypted data.</returns>
    Public Shared Function Encrypt(ByVal Data As Byte(), ByVal Publickey As String) As RSAResult
        Try

            ' Create a new Cryptographic Provider
            Using rs As RSACryptoServiceProvider = New RSACryptoServiceProvider()
                rs.FromXmlString(Publickey)

                ' Encrypt the bytes
                Dim Encrypted As Byte() = RSAEncrypt(Data, rs.ExportParameters(False), False)
                If Encrypted Is Nothing Then Return Nothing
                Return New RSAResult(Encrypted)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decrypt the given bytes using the privatekey.
    ''' </summary>
    ''' <param name="Data">The bytes which must be decrypted.</param>
    ''' <param name="Privatekey">A string containing the privatekey.</param>
    ''' <returns>Returns the decrypted data.</returns>
    Public Shared Function Decrypt(ByVal Data As Byte(), ByVal Privatekey As String) As RSAResult
        Try
            Using rs As RSACryptoServiceProvider = New RSACryptoServiceProvider()
                rs.FromXmlString(Privatekey)
                Dim Decrypted As Byte() = RSADecrypt(Data, rs.ExportParameters(True), False)
                If Decrypted Is Nothing Then Return Nothing
                Return New RSAResult(Decrypted)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function RSAEncrypt(ByVal DataToEncrypt() As Byte, ByVal RSAKeyInfo As RSAParameters, ByVal DoOAEPPadding As Boolean) As Byte()
        Try
            ' Create a new instance of RSACryptoServiceProvider.
            Using RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider()
                'Import the RSA Key information. This only needs
                'to include the public key information.
                RSA.ImportParameters(RSAKeyInfo)

                'Encrypt the passed byte array with the requested padding.
                Return RSA.Encrypt(DataToEncrypt, DoOAEPPadding)
            End Using
        Catch e As CryptographicException
            Return Nothing
        End Try
    End Function

    Private Shared Function RSADecrypt(ByVal DataToDecrypt() As Byte, ByVal RSAKeyInfo As RSAParameters, ByVal DoOAEPPadding As Boolean) As Byte()
        Try
            'Create a new instance of RSACryptoServiceProvider.
            Using RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider()

                'Import the RSA Key information. This needs
                'to include the private key information.
                RSA.ImportParameters(RSAKeyInfo)

                'Decrypt the passed byte array with the requested padding.
                Return RSA.Decrypt(DataToDecrypt, DoOAEPPadding)
            End Using
        Catch e As CryptographicException
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Cipher Result, used with the RSA Encryption Module.
''' </summary>
Public Class RSAResult
    Private _Data As Byte()
    Sub New(ByVal Data As Byte())
        _Data = Data
    End Sub
    Public ReadOnly Property AsBytes() As Byte()
        Get
            Return _Data
        End Get
    End Property
    Public ReadOnly Property AsString() As String
        Get
            Dim unicode As UnicodeEncoding = New UnicodeEncoding
            Return unicode.GetString(_Data)
        End Get
    End Property
    Public ReadOnly Property AsBase64String() As String
        Get
            Return System.Convert.ToBase64String(_Data)
        End Get
    End Property
End Class
