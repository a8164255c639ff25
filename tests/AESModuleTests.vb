Imports DorvoNo

''' <summary>
''' AES_Encrypt takes a password. Its result decrypts only with the same password, and the umlauts
''' check that non-ASCII text survives the round trip.
''' </summary>
Public Class AESModuleTests

    <Fact>
    Public Sub StringsBytesAndHexRoundTripWithThePassword()
        Dim cipher As String = AESModule.AES_Encrypt("Grüße 123", "secret")
        Assert.NotEqual("Grüße 123", cipher)
        Assert.Equal("Grüße 123", AESModule.AES_Decrypt(cipher, "secret"))

        Dim unicode As String = AESModule.AES_Encrypt("Grüße 123", "secret", True)
        Assert.Equal("Grüße 123", AESModule.AES_Decrypt(unicode, "secret", True))

        Dim data As Byte() = {0, 1, 2, 250, 255}
        Assert.Equal(data, AESModule.AES_DecryptBA(AESModule.AES_EncryptBA(data, "pw"), "pw"))
        ' AES_Encrypt also takes a byte array, and AES_DecryptBA reads that result the same way it
        ' reads one made by AES_EncryptBA.
        Assert.Equal(data, AESModule.AES_DecryptBA(AESModule.AES_Encrypt(data, "pw"), "pw"))

        Dim hex As String = AESModule.AES_Encrypt2HEX("text", "pw")
        Assert.Matches("^[0-9A-Fa-f]+$", hex)
        Assert.Equal("text", AESModule.AES_DecryptFromHEX(hex, "pw"))
    End Sub

    <Fact>
    Public Sub EachEncryptionHasItsOwnIV()
        ' Equal text and password still give different cipher texts, so each call must mix in
        ' something fresh: by the test's name, a new IV.
        Assert.NotEqual(AESModule.AES_Encrypt("same", "pw"), AESModule.AES_Encrypt("same", "pw"))
    End Sub

    <Fact>
    Public Sub WrongPasswordOrShortDataDoesNotGiveThePlainText()
        Dim cipher As String = AESModule.AES_Encrypt("plain text here", "right")
        Dim result As String = Nothing
        ' A wrong password may throw or return other text. Either passes, as long as the plain
        ' text does not come back.
        Try
            result = AESModule.AES_Decrypt(cipher, "wrong")
        Catch ex As Exception
        End Try
        Assert.NotEqual("plain text here", result)
        Assert.ThrowsAny(Of Exception)(Function() AESModule.AES_DecryptBA(New Byte() {1, 2, 3}, "pw"))
    End Sub
End Class
