' Takes the part of a COM caller on Windows: there is no COM here, so it uses RsaLib directly.
Module Program

    Sub Main(args As String())
        Dim text As String = String.Join(" ", args)
        Dim sender As New RsaLib(), recipient As New RsaLib()

        Dim cipherText As String = sender.Encrypt(text, recipient.PubKeyXmlStr)
        Console.WriteLine("Cipher text:  " & cipherText)
        Console.WriteLine("One-time key: " & sender.OneTimeKey)
        Console.WriteLine("Decrypted:    " & recipient.Decrypt(cipherText, sender.OneTimeKey))

        Dim signature As String = sender.Sign(text)
        Console.WriteLine("Signature:    " & signature)
        Console.WriteLine("Verified:     " & recipient.Verify(sender.PubKeyXmlStr, text, signature))
    End Sub

End Module
