''' <summary>
''' Tests RsaLib by passing data between separate instances: a sender encrypts or signs, and a
''' recipient decrypts or verifies using only public XML keys and the sender's OneTimeKey. Each test
''' makes new key pairs, so tests share no state. A sender's OneTimeKey is read after its Encrypt
''' call.
''' </summary>
Public Class RsaLibTests

    <Fact>
    Sub NewKeyPairHandsOutOnlyThePublicPart()
        Dim keys As New RsaLib()
        Assert.Contains("<Modulus>", keys.PubKeyXmlStr)
        ' The private exponent element D appears only in AllKeyXmlStr, so PubKeyXmlStr leaks no
        ' private key.
        Assert.DoesNotContain("<D>", keys.PubKeyXmlStr)
        Assert.Contains("<D>", keys.AllKeyXmlStr)
    End Sub

    <Fact>
    Sub RestoredPairDecryptsMessagesSentToTheSavedKey()
        Dim original As New RsaLib(), sender As New RsaLib(), restored As New RsaLib()
        Dim cipherText As String = sender.Encrypt("saved key", original.PubKeyXmlStr)
        ' Assigning the full XML replaces the generated pair, so the public key then matches the
        ' original's.
        restored.AllKeyXmlStr = original.AllKeyXmlStr
        Assert.Equal(original.PubKeyXmlStr, restored.PubKeyXmlStr)
        Assert.Equal("saved key", restored.Decrypt(cipherText, sender.OneTimeKey))
    End Sub

    <Fact>
    Sub EncryptMakesANewOneTimeKeyEachCall()
        Dim sender As New RsaLib(), recipient As New RsaLib()
        Dim cipherText As String = sender.Encrypt("hello", recipient.PubKeyXmlStr)
        Dim firstKey As String = sender.OneTimeKey
        Assert.NotEqual("", cipherText)
        Assert.NotEqual("hello", cipherText)
        ' Each Encrypt overwrites OneTimeKey, so it must be read right after the call it belongs
        ' to.
        sender.Encrypt("hello", recipient.PubKeyXmlStr)
        Assert.NotEqual(firstKey, sender.OneTimeKey)
    End Sub

    <Fact>
    Sub RecipientDecryptsNonAsciiText()
        Dim sender As New RsaLib(), recipient As New RsaLib()
        Dim cipherText As String = sender.Encrypt("Grüße, €5 – 日本", recipient.PubKeyXmlStr)
        Assert.Equal("Grüße, €5 – 日本", recipient.Decrypt(cipherText, sender.OneTimeKey))
    End Sub

    <Fact>
    Sub DecryptOfCipherTextThatIsNotBase64ReturnsEmpty()
        Dim sender As New RsaLib(), recipient As New RsaLib()
        sender.Encrypt("hello", recipient.PubKeyXmlStr)
        ' Malformed cipher text yields an empty string instead of an exception.
        Assert.Equal("", recipient.Decrypt("not base64!", sender.OneTimeKey))
    End Sub

    <Fact>
    Sub SignReturnsABase64Signature()
        Dim signer As New RsaLib()
        ' An RSA signature is as long as the modulus, so 128 bytes means a 1024-bit key.
        Assert.Equal(128, Convert.FromBase64String(signer.Sign("hello")).Length)
    End Sub

    <Fact>
    Sub VerifyAcceptsOnlyTheSignedTextAndTheSendersKey()
        Dim sender As New RsaLib(), other As New RsaLib(), recipient As New RsaLib()
        Dim signature As String = sender.Sign("pay 10")
        Assert.True(recipient.Verify(sender.PubKeyXmlStr, "pay 10", signature))
        Assert.False(recipient.Verify(sender.PubKeyXmlStr, "pay 1000", signature))
        Assert.False(recipient.Verify(other.PubKeyXmlStr, "pay 10", signature))
        ' An unparseable key string gives False rather than throwing.
        Assert.False(recipient.Verify("not a key", "pay 10", signature))
    End Sub

End Class
