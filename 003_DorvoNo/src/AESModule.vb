Option Strict Off
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Encrypts and decrypts strings and byte arrays with AES in CBC mode with PKCS7 padding, using a
''' key made by hashing a password with SHA-256. Every encrypt routine generates a fresh random IV
''' and places it as the first 16 bytes of its output. Every decrypt routine splits those bytes off
''' again through ExtractIV and decrypts the rest. The public overloads differ only in how the
''' password and plaintext become bytes and whether the result is raw bytes, Base64 or hexadecimal.
''' Data must therefore be decrypted by the routine whose encodings mirror the one that encrypted
''' it. No state is kept between calls.
''' </summary>
Module AESModule

    ' === FIPS 140-2 Compliant Password Hashing (SHA-256) ===
    Private Function GetFIPSKey(ByVal passBytes As Byte()) As Byte()
        ' The SHA-256 digest is 32 bytes whatever the password length, so the AES key is 256 bits.
        ' An empty password still produces a 32-byte key.
        Dim keyBytes As Byte() = New Byte() {}
        Try
            Using sha As New SHA256Cng()
                keyBytes = sha.ComputeHash(passBytes)
            End Using
        Catch ex As Exception

        End Try

        Return keyBytes
    End Function


    ''' <summary>
    ''' Builds a new array of length iv.Length + data.Length with the IV first. For example, a
    ''' 16-byte IV and 32 bytes of ciphertext give 48 bytes.
    ''' </summary>
    Private Function PrependIV(iv As Byte(), data As Byte()) As Byte()
        Dim result(iv.Length + data.Length - 1) As Byte
        Array.Copy(iv, 0, result, 0, iv.Length)
        Array.Copy(data, 0, result, iv.Length, data.Length)
        Return result
    End Function

    ''' <summary>
    ''' Inverse of PrependIV. ReDim takes upper bounds, so iv gets 16 elements and payload gets
    ''' data.Length - 16. For example, 48 input bytes give a 16-byte IV and a 32-byte payload. The
    ''' ByRef arrays are replaced, so the empty arrays callers pass in only serve as placeholders.
    ''' </summary>
    Private Sub ExtractIV(data As Byte(), ByRef iv As Byte(), ByRef payload As Byte())
        ' Requires 16 IV bytes plus at least one payload byte. Anything shorter throws before any
        ' AES object is built.
        If data.Length < 17 Then
            Throw New CryptographicException("Data too short to contain IV.")
        End If
        ReDim iv(15)
        ReDim payload(data.Length - 17)
        Array.Copy(data, 0, iv, 0, 16)
        Array.Copy(data, 16, payload, 0, payload.Length)
    End Sub

    Private Sub DebugLog(label As String, bytes As Byte())
    End Sub

    ''' <summary>
    ''' Hashes the password bytes exactly as given, so the output matches AES_Decrypt(Byte(),
    ''' Byte()) or AES_DecryptBA(Byte(), Byte()). The plaintext is UTF-8 encoded.
    ''' </summary>
    Public Function AES_Encrypt(input As String, pass As Byte()) As Byte()
        Dim AES As New System.Security.Cryptography.AesCryptoServiceProvider
        Dim encrypted As Byte()
        Dim keyBytes = GetFIPSKey(pass)

        Using AES
            AES.Key = keyBytes
            ' A new random IV is made on each call, so encrypting the same text twice gives
            ' different output. Decryption recovers the IV from the front of the result.
            AES.GenerateIV()
            ' Mode and padding only need to be set before CreateEncryptor, which builds the
            ' transform from the settings current at that moment.
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Dim plainBytes = Encoding.UTF8.GetBytes(input)
            Using enc = AES.CreateEncryptor()
                ' TransformFinalBlock pads and encrypts in one step. With PKCS7 the ciphertext is
                ' the input length rounded up to the next multiple of 16, so 5 bytes give 16 and
                ' 16 bytes give 32.
                Dim encryptedBytes = enc.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                encrypted = PrependIV(AES.IV, encryptedBytes)
            End Using
        End Using
        Return encrypted
    End Function
    ''' <summary>
    ''' Pairs with AES_DecryptFromHEX: on both sides the password is ASCII-encoded and the plaintext
    ''' UTF-8-encoded.
    ''' </summary>
    Public Function AES_Encrypt2HEX(input As String, pass As String) As String
        Dim encrypted As String
        Dim keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass))
        Dim AES As New System.Security.Cryptography.AesCryptoServiceProvider()
        Using AES
            AES.Key = keyBytes
            AES.GenerateIV()
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Dim plainBytes = Encoding.UTF8.GetBytes(input)
            Using enc = AES.CreateEncryptor()
                Dim encryptedBytes = enc.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                ' BitConverter gives dash-separated uppercase hex pairs, and removing the dashes
                ' leaves two characters per byte. A 5-byte plaintext gives 16 IV bytes plus 16
                ' cipher bytes, which is 64 hex characters.
                encrypted = BitConverter.ToString(PrependIV(AES.IV, encryptedBytes)).Replace("-", "")
            End Using
        End Using
        Return encrypted
    End Function
    ''' <summary>
    ''' DoUnicode switches both password and plaintext to UTF-16. Otherwise the password is ASCII
    ''' and the plaintext UTF-8. AES_Decrypt(String, String) must get the same flag, or the key and
    ''' text bytes will differ.
    ''' </summary>
    Public Function AES_Encrypt(input As String, pass As String, Optional DoUnicode As Boolean = False) As String
        Dim encrypted As String = ""
        Dim currentEncoding = If(DoUnicode, Encoding.Unicode, Encoding.ASCII)
        ' Under ASCII encoding, any non-ASCII password character becomes '?' before hashing.
        Dim keyBytes = GetFIPSKey(currentEncoding.GetBytes(pass))
        Dim AES As New AesCryptoServiceProvider()
        Using AES
            AES.Key = keyBytes
            AES.GenerateIV()
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Dim plainBytes = If(DoUnicode, Encoding.Unicode, Encoding.UTF8).GetBytes(input)
            DebugLog("Key", keyBytes)
            DebugLog("IV", AES.IV)
            DebugLog("Plaintext", plainBytes)

            Using enc = AES.CreateEncryptor()
                Dim encryptedBytes = enc.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                ' The Base64 result holds IV and ciphertext together. For example, 32 bytes encode
                ' to 44 characters.
                encrypted = Convert.ToBase64String(PrependIV(AES.IV, encryptedBytes))
                DebugLog("Encrypted", encryptedBytes)
            End Using
        End Using
        Return encrypted
    End Function

    ''' <summary>
    ''' Same derivation and encodings as AES_Encrypt(String, String, Boolean), but returns the raw
    ''' IV-plus-ciphertext bytes instead of Base64.
    ''' </summary>
    Public Function AES_Encrypt_byteoutput(input As String, pass As String, Optional DoUnicode As Boolean = False) As Byte()
        Dim currentEncoding = If(DoUnicode, Encoding.Unicode, Encoding.ASCII)
        Dim keyBytes = GetFIPSKey(currentEncoding.GetBytes(pass))
        Dim AES As New AesCryptoServiceProvider()
        Dim encrypted As Byte()
        Using AES
            AES.Key = keyBytes
            AES.GenerateIV()
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Dim plainBytes = If(DoUnicode, Encoding.Unicode, Encoding.UTF8).GetBytes(input)
            Using enc = AES.CreateEncryptor()
                Dim encryptedBytes = enc.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                encrypted = PrependIV(AES.IV, encryptedBytes)
            End Using
        End Using
        Return encrypted
    End Function
    ''' <summary>
    ''' Encrypts the bytes as given, with no text encoding. The Base64 result is reversed by
    ''' AES_DecryptBA(String, String).
    ''' </summary>
    Public Function AES_Encrypt(input As Byte(), pass As String) As String
        Dim encrypted As String
        Dim keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass))
        Dim AES As New System.Security.Cryptography.AesCryptoServiceProvider()
        Using AES
            AES.Key = keyBytes
            AES.GenerateIV()
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using enc = AES.CreateEncryptor()
                Dim encryptedBytes = enc.TransformFinalBlock(input, 0, input.Length)
                encrypted = Convert.ToBase64String(PrependIV(AES.IV, encryptedBytes))
            End Using
        End Using
        Return encrypted
    End Function

    ''' <summary>
    ''' Byte-in, byte-out form with an ASCII password, reversed by AES_DecryptBA(Byte(), String).
    ''' </summary>
    Public Function AES_EncryptBA(input() As Byte, pass As String) As Byte()
        Dim encrypted As Byte()
        Dim keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass))
        Dim AES As New System.Security.Cryptography.AesCryptoServiceProvider()
        Using AES
            AES.Key = keyBytes
            AES.GenerateIV()
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using enc = AES.CreateEncryptor()
                Dim encryptedBytes = enc.TransformFinalBlock(input, 0, input.Length)
                encrypted = PrependIV(AES.IV, encryptedBytes)
            End Using
        End Using
        Return encrypted
    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt(String, Byte()). The first 16 input bytes are taken as the IV and the
    ''' remainder as ciphertext.
    ''' </summary>
    Public Function AES_Decrypt(input() As Byte, pass As Byte()) As String
        Dim plain As String
        Dim keyBytes = GetFIPSKey(pass)
        Dim iv() As Byte = New Byte() {}
        Dim encryptedBytes() As Byte = New Byte() {}
        ExtractIV(input, iv, encryptedBytes)
        Using AES As New AesCryptoServiceProvider()
            AES.Key = keyBytes
            ' The IV must be the one stored by the encrypting call; a different IV corrupts the
            ' first decrypted block.
            AES.IV = iv
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using dec = AES.CreateDecryptor()
                ' With a wrong key or altered data, the PKCS7 padding check inside
                ' TransformFinalBlock typically throws a CryptographicException instead of
                ' returning text.
                Dim plainBytes = dec.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)
                plain = Encoding.UTF8.GetString(plainBytes)
            End Using
        End Using
        Return plain
    End Function

    Public Function AES_DecryptFromHEX(inputHEX As String, pass As String) As String
        ' Each pair of characters is parsed as one base-16 byte, so "0AFF" becomes &H0A, &HFF.
        ' With an odd length the integer division drops the last character, and a non-hex pair
        ' makes Convert.ToByte throw.
        Dim input = Enumerable.Range(0, inputHEX.Length \ 2) _
                          .Select(Function(i) Convert.ToByte(inputHEX.Substring(i * 2, 2), 16)) _
                          .ToArray()

        Dim plain As String
        Dim keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass))
        Dim iv() As Byte = New Byte() {}
        Dim encryptedBytes() As Byte = New Byte() {}
        ExtractIV(input, iv, encryptedBytes)
        Using AES As New AesCryptoServiceProvider()
            AES.Key = keyBytes
            AES.IV = iv
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using dec = AES.CreateDecryptor()
                Dim plainBytes = dec.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)
                plain = Encoding.UTF8.GetString(plainBytes)
            End Using
        End Using
        Return plain
    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt(String, String, Boolean) when given the same DoUnicode value.
    ''' </summary>
    Public Function AES_Decrypt(input As String, pass As String, Optional DoUnicode As Boolean = False) As String
        Dim plain As String = ""
        Dim currentEncoding = If(DoUnicode, Encoding.Unicode, Encoding.ASCII)
        ' Base64 decoding comes first, so malformed text throws a FormatException before any key
        ' work.
        Dim encryptedBytes = Convert.FromBase64String(input)
        Dim keyBytes = GetFIPSKey(currentEncoding.GetBytes(pass))
        Dim iv() As Byte = New Byte() {}
        Dim cipherBytes() As Byte = New Byte() {}
        ExtractIV(encryptedBytes, iv, cipherBytes)
        Using AES As New AesCryptoServiceProvider()
            AES.Key = keyBytes
            AES.IV = iv
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            DebugLog("Key", keyBytes)
            DebugLog("IV", AES.IV)
            DebugLog("Encrypted", cipherBytes)

            Using dec = AES.CreateDecryptor()
                Dim plainBytes = dec.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length)
                ' Text decoding mirrors the encrypting side: UTF-16 with DoUnicode, UTF-8
                ' otherwise.
                plain = If(DoUnicode, Encoding.Unicode, Encoding.UTF8).GetString(plainBytes)
                DebugLog("decrypted", plainBytes)
            End Using
        End Using
        Return plain
    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt(Byte(), String): Base64 text in, original bytes out, with no text
    ''' decoding of the result.
    ''' </summary>
    Public Function AES_DecryptBA(input As String, pass As String) As Byte()
        Dim plainBytes As Byte()
        Dim encryptedBytes = Convert.FromBase64String(input)
        Dim keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass))
        Dim iv() As Byte = New Byte() {}
        Dim cipherBytes() As Byte = New Byte() {}
        ExtractIV(encryptedBytes, iv, cipherBytes)
        Using AES As New AesCryptoServiceProvider()
            AES.Key = keyBytes
            AES.IV = iv
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using dec = AES.CreateDecryptor()
                plainBytes = dec.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length)
            End Using
        End Using
        Return plainBytes
    End Function

    ''' <summary>
    ''' Reverses AES_EncryptBA, and also reads the output of AES_Encrypt_byteoutput when DoUnicode
    ''' was False, returning the UTF-8 bytes.
    ''' </summary>
    Public Function AES_DecryptBA(input() As Byte, pass As String) As Byte()
        Dim decrypted As Byte()
        Dim keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass))
        Dim iv() As Byte = New Byte() {}
        Dim encryptedBytes() As Byte = New Byte() {}
        ExtractIV(input, iv, encryptedBytes)
        Using AES As New AesCryptoServiceProvider()
            AES.Key = keyBytes
            AES.IV = iv
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using dec = AES.CreateDecryptor()
                decrypted = dec.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)
            End Using
        End Using
        Return decrypted
    End Function

    ''' <summary>
    ''' Takes the password as raw bytes. It reads AES_Encrypt(String, Byte()) output but returns the
    ''' UTF-8 plaintext bytes rather than a string.
    ''' </summary>
    Public Function AES_DecryptBA(input() As Byte, pass As Byte()) As Byte()
        Dim decrypted As Byte()
        Dim keyBytes = GetFIPSKey(pass)
        Dim iv() As Byte = New Byte() {}
        Dim encryptedBytes() As Byte = New Byte() {}
        ExtractIV(input, iv, encryptedBytes)
        Using AES As New AesCryptoServiceProvider()
            AES.Key = keyBytes
            AES.IV = iv
            AES.Mode = CipherMode.CBC
            AES.Padding = PaddingMode.PKCS7

            Using dec = AES.CreateDecryptor()
                decrypted = dec.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)
            End Using
        End Using
        Return decrypted
    End Function

End Module
