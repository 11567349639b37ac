Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

''' <summary>
''' Exposes the class to COM with the three GUIDs below, so changing any of them breaks clients that
''' were registered against the old values.
''' </summary>
<ComClass(RsaLib.ClassId, RsaLib.InterfaceId, RsaLib.EventsId)> _
Public Class RsaLib

#Region "COM GUIDs"
    Public Const ClassId As String = "7C03C3C7-27C3-45b5-B5F2-4F9A1F45DF34"
    Public Const InterfaceId As String = "5D8C57E9-67F7-4f1a-8A72-B23DF9BB21A7"
    Public Const EventsId As String = "57F3026F-22ED-4fb2-8F3C-951CFB2FC490"
#End Region

#Region "Fields"
    ''' <summary>
    ''' Holds this instance's own key pair; Decrypt and Sign use it, while Encrypt and Verify build
    ''' a separate provider from the other party's public key.
    ''' </summary>
    Private _RSA As RSACryptoServiceProvider
#End Region

#Region "Constructor & C++ instantiation"
    Public Sub New()
        ' Each new instance starts with a fresh key pair, and both XML key strings are filled in
        ' before any property is read.
        GenerateKeys()
    End Sub
#End Region

#Region "Properties"
    Public Property PubKeyXmlStr() As [String]
        Get
            Return m_PubKeyXmlStr
        End Get

        Set
            ' Only the stored string changes here; _RSA keeps its current key, so Decrypt and Sign
            ' are unaffected by this setter.
            m_PubKeyXmlStr = value
        End Set
    End Property
    Private m_PubKeyXmlStr As [String]
    Public Property AllKeyXmlStr() As [String]
        Get
            Return m_AllKeyXmlStr
        End Get

        Set
            m_AllKeyXmlStr = value
            ' Loading the XML replaces the key pair used by Decrypt and Sign, and the public
            ' string is then regenerated so the two properties stay consistent.
            _RSA.FromXmlString(value)
            m_PubKeyXmlStr = _RSA.ToXmlString(False)
        End Set
    End Property
    Private m_AllKeyXmlStr As [String]
    Public ReadOnly Property OneTimeKey() As [String]
        Get
            ' Set only by Encrypt, so read it after each call and send it along with that call's
            ' ciphertext; the next Encrypt call overwrites it.
            Return m_OneTimeKey
        End Get
    End Property
    Private m_OneTimeKey As [String]
#End Region

#Region "Methods"

    ' create new RSACryptoServiceProvider instance to generate 
    ' and store the public & private key
    Sub GenerateKeys()
        _RSA = New RSACryptoServiceProvider()
        ' False exports only the modulus and exponent, while True below also includes the private
        ' parameters.
        m_PubKeyXmlStr = _RSA.ToXmlString(False)
        m_AllKeyXmlStr = _RSA.ToXmlString(True)
    End Sub
    Function Encrypt(ClearText As String, RecipientPubKeyXmlStr As [String]) As [String]
        Dim _symm As New SymmCrypto(SymmCrypto.SymmProvEnum.DES)
        Dim RSA As New RSACryptoServiceProvider()
        Dim OneTimeKeyBa As Byte()
        Dim CypherKeyBa As Byte()
        Dim OneTimeKeyStr As String

        ' A new GUID string, 36 characters long, becomes the symmetric password for this one
        ' message.
        OneTimeKeyStr = Guid.NewGuid().ToString()
        ' UTF-16 gives 72 bytes, which is small enough to fit into one RSA block; Decrypt must
        ' decode the result with the same encoding.
        OneTimeKeyBa = Encoding.Unicode.GetBytes(OneTimeKeyStr)

        RSA.FromXmlString(RecipientPubKeyXmlStr)
        ' False selects PKCS#1 v1.5 padding, which Decrypt also passes, so the two calls stay
        ' matched.
        CypherKeyBa = RSA.Encrypt(OneTimeKeyBa, False)
        m_OneTimeKey = Convert.ToBase64String(CypherKeyBa)

        ' The symmetric layer returns an empty string on any failure instead of throwing.
        Return _symm.Encrypting(ClearText, OneTimeKeyStr)
    End Function
    Function Decrypt(CypherText As String, OneTimeKey As [String]) As [String]
        Dim _symm As New SymmCrypto(SymmCrypto.SymmProvEnum.DES)
        Dim OneTimeKeyBa As Byte()
        Dim CypherKeyBa As Byte()
        Dim OneTimeKeyStr As String

        CypherKeyBa = Convert.FromBase64String(OneTimeKey)

        ' Only works if _RSA holds the private key that matches the public key the sender used; a
        ' mismatch throws a CryptographicException here.
        OneTimeKeyBa = _RSA.Decrypt(CypherKeyBa, False)
        OneTimeKeyStr = Encoding.Unicode.GetString(OneTimeKeyBa)

        Return _symm.Decrypting(CypherText, OneTimeKeyStr)
    End Function
    Function Sign(Text As String) As [String]
        Dim ba As Byte() = Encoding.Unicode.GetBytes(Text)
        Dim sha1 As New SHA1Managed()
        Dim hash As Byte() = sha1.ComputeHash(ba)

        ' The SHA-1 OID tells SignHash which hash algorithm produced the bytes; Verify has to hash
        ' the same UTF-16 bytes with the same algorithm.
        Dim result As Byte() = _RSA.SignHash(hash, CryptoConfig.MapNameToOID("SHA1"))

        Return Convert.ToBase64String(result)
    End Function
    Function Verify(SenderPubKeyXmlStr As [String], Text As String, Signature As String) As Boolean
        Dim ba As Byte() = Encoding.Unicode.GetBytes(Text)
        Dim sha1 As New SHA1Managed()
        Dim Hash As Byte() = Nothing
        Dim Usr_RsaCP As New RSACryptoServiceProvider

        Try
            ' recreate the user's RSACryptoServiceProvider class
            ' from the user's public key
            Usr_RsaCP.FromXmlString(SenderPubKeyXmlStr)

            Hash = sha1.ComputeHash(ba)

            ' Any failure, including malformed key XML or a signature that is not Base64, falls to
            ' the Catch and returns False.
            Return Usr_RsaCP.VerifyHash(Hash, CryptoConfig.MapNameToOID("SHA1"), Convert.FromBase64String(Signature))
        Catch e As Exception
            ' could not verify the message
            Return False
        End Try
    End Function

#End Region

End Class


' Symmetric Key Encryption helper class
Class SymmCrypto
#Region "Fields"

    Private _CryptoService As SymmetricAlgorithm
    Enum SymmProvEnum
        DES
        RC2
        Rijndael
    End Enum

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Any enum value that is not listed leaves _CryptoService as Nothing, so later calls fail and
    ''' Encrypting and Decrypting return an empty string.
    ''' </summary>
    Sub New(NetSelected As SymmProvEnum)
        Select Case NetSelected
            Case SymmProvEnum.DES
                _CryptoService = New DESCryptoServiceProvider
            Case SymmProvEnum.RC2
                _CryptoService = New RC2CryptoServiceProvider
            Case SymmProvEnum.Rijndael
                _CryptoService = New RijndaelManaged
        End Select
    End Sub
    Sub New(ServiceProvider As SymmetricAlgorithm)
        _CryptoService = ServiceProvider
    End Sub

#End Region

#Region "Methods"

    Private Function GetLegalKey(Key As [String]) As Byte()
        ' methode get the legal key size
        Dim keyBa As Byte() = Encoding.ASCII.GetBytes(Key)
        Dim hash As Byte()
        Dim md5 As New MD5CryptoServiceProvider
        ' MD5 always yields 16 bytes (128 bits), whatever the length of the key string.
        hash = md5.ComputeHash(keyBa)
        ' if key size return is larger than 0 means do the validation
        If _CryptoService.LegalKeySizes.Length > 0 Then
            ' For DES the first range is Min=Max=64 with Skip 0, so the loop runs once and exits
            ' with moreSize=64; the array below then holds 8 bytes.
            Dim moreSize As Integer = _CryptoService.LegalKeySizes(0).MinSize

            ' The loop steps moreSize up by SkipSize until it covers the 128-bit hash or reaches
            ' MaxSize, so the key never exceeds the algorithm's maximum.
            While (hash.Length * 8) > moreSize
                moreSize += _CryptoService.LegalKeySizes(0).SkipSize
                If moreSize >= _CryptoService.LegalKeySizes(0).MaxSize Then
                    Exit While
                End If
            End While

            ' Because "/" is floating division, moreSize/8-1 gives the upper bound; for 64 bits
            ' that is 7, which makes an 8-byte array.
            Dim tempHash As Byte() = New Byte((moreSize / 8 - 1)) {}
            For i As Integer = 0 To tempHash.Length - 1
                If i < hash.Length Then
                    tempHash(i) = hash(i)
                Else
                    ' Positions past the 16 hash bytes are filled with the constant 22; a shorter
                    ' key simply truncates the hash.
                    tempHash(i) = 22
                End If
            Next
            ' return the tempHash byte as key with the correct size
            Return tempHash
        End If
        Return hash
    End Function

    Private Function GetLegalIV(Key As String) As Byte()
        Dim i As Integer
        Dim ivBa As Byte() = Encoding.ASCII.GetBytes(Key)
        Dim hash As Byte()
        Dim md5 As New MD5CryptoServiceProvider
        ' The IV comes from the same string and the same MD5 hash as the key, so its leading bytes
        ' match the key's leading bytes.
        hash = md5.ComputeHash(ivBa)

        If _CryptoService.LegalBlockSizes.Length > 0 Then
            ' Sizing works as in GetLegalKey but uses the block size; for DES that is 64 bits,
            ' which gives an 8-byte IV.
            Dim moreSize As Integer = _CryptoService.LegalBlockSizes(0).MinSize

            While (hash.Length * 8) > moreSize
                moreSize += _CryptoService.LegalBlockSizes(0).SkipSize
                If moreSize >= _CryptoService.LegalBlockSizes(0).MaxSize Then
                    Exit While
                End If
            End While

            Dim tempHash As Byte() = New Byte((moreSize / 8 - 1)) {}
            For i = 0 To tempHash.Length - 1
                If i < hash.Length Then
                    tempHash(i) = hash(i)
                Else
                    tempHash(i) = 22
                End If
            Next
            Return tempHash
        End If

        Return hash
    End Function
    Function Encrypting(stringToEncrypt As String, Key As String) As String

        Try
            Dim LegalKey As Byte() = GetLegalKey(Key)
            Dim LegalIV As Byte() = GetLegalIV(Key)

            Dim inputByteArray As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)

            ' create mem stream
            Dim MemStream As New MemoryStream

            ' create crypto stream and set to that service provider
            Dim DCStream As New CryptoStream(MemStream, _CryptoService.CreateEncryptor(LegalKey, LegalIV), CryptoStreamMode.Write)

            ' write crypto stream
            DCStream.Write(inputByteArray, 0, inputByteArray.Length)
            ' Writes the final padded block; without this call the last block would never reach
            ' MemStream.
            DCStream.FlushFinalBlock()

            Return Convert.ToBase64String(MemStream.ToArray)

        Catch ex As Exception
            ' Callers cannot tell an encryption failure from encrypting an empty string, since
            ' both return "".
            Return ""
        End Try

    End Function

    Function Decrypting(stringToDecrypt As String, Key As String) As String
        Try
            Dim LegalKey As Byte() = GetLegalKey(Key)
            Dim LegalIV As Byte() = GetLegalIV(Key)

            ' Input that is not valid Base64 throws here and ends up returning "".
            Dim inputByteArray As Byte() = Convert.FromBase64String(stringToDecrypt)

            ' create mem stream
            Dim MemStream As New MemoryStream

            ' create crypto stream and set to that service provider
            Dim DCStream As New CryptoStream(MemStream, _CryptoService.CreateDecryptor(LegalKey, LegalIV), CryptoStreamMode.Write)

            ' write crypto stream
            DCStream.Write(inputByteArray, 0, inputByteArray.Length)
            ' With a wrong key, the padding check on the last block usually throws here, so the
            ' method returns "" instead of garbled text.
            DCStream.FlushFinalBlock()

            Return Encoding.UTF8.GetString(MemStream.ToArray)

        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region


End Class
