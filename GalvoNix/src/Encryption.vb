Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

''' <summary>
''' Both methods derive the same key from the shared fields below, so text made by Encrypt only
''' decrypts while those fields stay unchanged.
''' </summary>
Public NotInheritable Class Encryption

    ''' <summary>
    ''' The private constructor stops instances being made; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Advanced encryption standard using Rijndael algorithm

    Private Shared passPhrase As [String] = "PASSPHRASE_PLACEHOLDER" ' can be any string
    Private Shared saltValue As [String] = "SALT_PLACEHOLDER" ' can be any string
    Private Shared hashAlgorithm As [String] = "MD5" ' can be "MD5"
    Private Shared passwordIterations As Integer = 5 ' can be any number
    ''' <summary>
    ''' Both methods read this as ASCII, one byte per character, and the cipher's 128-bit default
    ''' block needs exactly 16 IV bytes.
    ''' </summary>
    Private Shared initVector As [String] = "IV_PLACEHOLDER16" ' must be 16 bytes
    ''' <summary>
    ''' Divided by 8 to give the key length in bytes, so 256 gives a 32-byte key.
    ''' </summary>
    Private Shared keySize As Integer = 256 ' can be 192 or 128


    Public Shared Function Encrypt(plaintext As [String]) As [String]
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plaintext)

        ' The same passphrase, salt and iteration count yield the same key bytes on every call,
        ' which is what lets Decrypt rebuild the key.
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged()

        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream()

        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' Writes the final padded block; without it the last block would be missing from
        ' memoryStream.
        cryptoStream.FlushFinalBlock()
        ' The bytes are taken before the streams close and returned as Base64. For example, 5
        ' UTF-8 bytes pad to one 16-byte block, which becomes 24 Base64 characters.
        Dim cipherTextBytes As Byte() = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()

        Dim cipherText As [String] = Convert.ToBase64String(cipherTextBytes)

        Return cipherText
    End Function

    Public Shared Function Decrypt(cipherText As [String]) As [String]
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        ' Throws FormatException when cipherText is not valid Base64.
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged()

        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        ' Padding only shortens the result, so a buffer the size of the ciphertext always holds
        ' the plaintext.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}

        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        ' A read may return only part of the text, so reading goes on until the stream ends.
        Dim readByteCount As Integer = decryptedByteCount
        Do While readByteCount > 0
            readByteCount = cryptoStream.Read(plainTextBytes, decryptedByteCount, plainTextBytes.Length - decryptedByteCount)
            decryptedByteCount += readByteCount
        Loop
        memoryStream.Close()
        cryptoStream.Close()

        ' Only decryptedByteCount bytes are decoded, which drops the unused end of the buffer.
        Dim plainText As [String] = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        Return plainText
    End Function
End Class
