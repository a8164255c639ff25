Imports System.Security.Cryptography

''' <summary>
''' Symmetric encryption of byte data for LicKey, which keeps its serials Rijndael-encrypted with its
''' secret key and writes them as Base32.
''' </summary>
Namespace LicenceEncryption

    ''' <summary>
    ''' Encrypts and decrypts Data with a key given per call (Rijndael: 128 bit blocks, CBC, PKCS7
    ''' padding; the key must have a size the algorithm takes, e.g. 32 bytes).
    ''' </summary>
    Friend Class Symmetric

        Public Enum Provider
            Rijndael
        End Enum

        Private ReadOnly Algorithm As SymmetricAlgorithm
        Private ReadOnly UseDefaultIV As Boolean

        ''' <param name="UseDefaultInitializationVector">True: the all-zero initialization vector, so
        ''' the same data and key always give the same result. False: a random one for each Encrypt,
        ''' written in front of the result, where Decrypt reads it.</param>
        Public Sub New(ByVal AlgorithmProvider As Provider, Optional ByVal UseDefaultInitializationVector As Boolean = True)
            Select Case AlgorithmProvider
                Case Provider.Rijndael
                    Algorithm = New RijndaelManaged
            End Select
            Algorithm.Mode = CipherMode.CBC
            Algorithm.Padding = PaddingMode.PKCS7
            UseDefaultIV = UseDefaultInitializationVector
        End Sub

        Public Function Encrypt(ByVal Plain As Data, ByVal Key As Data) As Data
            Dim IV(Algorithm.BlockSize \ 8 - 1) As Byte
            If Not UseDefaultIV Then RandomNumberGenerator.Create.GetBytes(IV)
            Using Encryptor As ICryptoTransform = Algorithm.CreateEncryptor(Key.Bytes, IV)
                Dim Result() As Byte = Encryptor.TransformFinalBlock(Plain.Bytes, 0, Plain.Bytes.Length)
                If Not UseDefaultIV Then Result = IV.Concat(Result).ToArray
                Return New Data(Result)
            End Using
        End Function

        ''' <summary>
        ''' The plain data; throws for a key of a size the algorithm does not take, a wrong key or
        ''' damaged data.
        ''' </summary>
        Public Function Decrypt(ByVal Encrypted As Data, ByVal Key As Data) As Data
            Dim IV(Algorithm.BlockSize \ 8 - 1) As Byte
            Dim Bytes() As Byte = Encrypted.Bytes
            If Not UseDefaultIV Then
                Array.Copy(Bytes, IV, IV.Length)
                Bytes = Bytes.Skip(IV.Length).ToArray
            End If
            Using Decryptor As ICryptoTransform = Algorithm.CreateDecryptor(Key.Bytes, IV)
                Return New Data(Decryptor.TransformFinalBlock(Bytes, 0, Bytes.Length))
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Bytes to encrypt, decrypt or use as a key; made from bytes, from a string (its UTF-8 bytes)
    ''' or from Base32.
    ''' </summary>
    <Serializable()> Friend Class Data

        Private _Bytes() As Byte = {}

        Public Sub New()
        End Sub

        Public Sub New(ByVal Text As String)
            If Text Is Nothing Then Text = ""
            _Bytes = System.Text.Encoding.UTF8.GetBytes(Text)
        End Sub

        Public Sub New(ByVal Bytes() As Byte)
            If Bytes IsNot Nothing Then _Bytes = Bytes
        End Sub

        Public ReadOnly Property Bytes() As Byte()
            Get
                Return _Bytes
            End Get
        End Property

        ''' <summary>
        ''' The bytes as Base32 without padding; setting it takes Base32 with or without padding.
        ''' </summary>
        Public Property Base32() As String
            Get
                Return ToBase32()
            End Get
            Set(ByVal value As String)
                _Bytes = Global.EldeRia.Base32.FromBase32String(value)
            End Set
        End Property

        Public Function ToBase32() As String
            Return Global.EldeRia.Base32.ToBase32String(_Bytes, False)
        End Function

    End Class

End Namespace
