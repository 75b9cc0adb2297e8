Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Security
    ''' <summary>
    ''' This method encrypts the value of its parameter strValue using the Triple 
    ''' DES symmetric cipher. The encryption key is calculated from the two parameters
    ''' IDKey and Salt, by XORing their bits together to form the Triple DES key.
    ''' </summary>
    ''' <param name="strValue">A value to encrypt.</param>
    ''' <param name="IDKey">A private key with which to encrypt the value.</param>
    ''' <param name="Salt">A salt to apply to the private key (may be a random Guid value).</param>
    ''' <returns>An encrypted value.</returns>
    Public Shared Function Encrypt(strValue As String, IDKey As Guid, Salt As Guid) As String
        Dim locTripleDESprov As TripleDESCryptoServiceProvider
        Dim locEncryptKey() As Byte
        Dim locValue() As Byte
        Dim locMemoryStream As New MemoryStream()
        Dim locEncryptStream As CryptoStream

        Dim VectorBytes() As Byte = {&H56, &H23, &H89, &HAA, &HFD, &HE5, &H4E, &HAF} ' These bytes must remain static always.

        If strValue Is Nothing Then Return ""
        If strValue.Length = 0 Then Return ""

        ' create a TripleDES crypto service provider
        locTripleDESprov = New TripleDESCryptoServiceProvider()

        ' Create an encryption key
        locEncryptKey = GetEncryptionKey(IDKey, Salt)

        ' convert the value to UTF-8 bytes
        locValue = Encoding.UTF8.GetBytes(strValue)

        ' and encrypt the UTF-8 bytes
        locEncryptStream = New CryptoStream(locMemoryStream, locTripleDESprov.CreateEncryptor(locEncryptKey, VectorBytes), CryptoStreamMode.Write)
        locEncryptStream.Write(locValue, 0, locValue.Length)
        ' Flush and complete the encryption process.
        locEncryptStream.FlushFinalBlock()
        Encrypt = System.Convert.ToBase64String(locMemoryStream.ToArray())
    End Function


    ''' <summary>
    ''' This method decrypts the value of its parameter strValue using the Triple DES
    ''' symmetric cipher. The decryption key is calculated from the two parameters
    ''' IDKey and Salt, by XORing their bits together to form the Triple DES key.
    ''' </summary>
    ''' <param name="strValue">A value to decrypt.</param>
    ''' <param name="IDKey">A private key with which to decrypt the value.</param>
    ''' <param name="Salt">A salt to apply to the private key.</param>
    ''' <returns>An unencrypted text value.</returns>
    Public Shared Function Decrypt(strValue As String, IDKey As Guid, Salt As Guid) As String
        Dim locDecryptKey() As Byte
        Dim locTripleDESprov As TripleDESCryptoServiceProvider
        Dim locValue() As Byte
        Dim locMemoryStream As New MemoryStream()
        Dim locDecryptStream As CryptoStream
        Dim locEncoding As Encoding = Encoding.UTF8

        Dim VectorBytes() As Byte = {&H56, &H23, &H89, &HAA, &HFD, &HE5, &H4E, &HAF} ' These bytes must remain static always.

        If strValue Is Nothing Then Return ""
        If strValue.Length = 0 Then Return ""

        ' Create a decryption key
        locDecryptKey = GetEncryptionKey(IDKey, Salt)

        ' create a TripleDES crypto service provider
        locTripleDESprov = New TripleDESCryptoServiceProvider()

        ' decode the base64 string value to bytes
        locValue = System.Convert.FromBase64String(strValue)

        ' and create a decrypt stream to decrypt our bytes
        locDecryptStream = New CryptoStream(locMemoryStream, locTripleDESprov.CreateDecryptor(locDecryptKey, VectorBytes), CryptoStreamMode.Write)
        locDecryptStream.Write(locValue, 0, locValue.Length)
        ' Flush and complete the decryption process.
        locDecryptStream.FlushFinalBlock()

        ' convert the UTF-8 unencrypted bytes back to a string
        Return locEncoding.GetString(locMemoryStream.ToArray())
    End Function

    ''' <summary>
    ''' Combines the two supplied 'keys' to form a single encryption key.
    ''' </summary>
    ''' <returns>An array of bytes representing the encryption key.</returns>
    Private Shared Function GetEncryptionKey(IDKey As Guid, Salt As Guid) As Byte()
        Dim Result(15) As Byte
        ' XOR the bytes in IDKey and Salt together to
        ' form an array of 16 bytes. These bytes will
        ' be used as the encryption key.

        Dim KeyBytes() As Byte = IDKey.ToByteArray()
        Dim SaltBytes() As Byte = Salt.ToByteArray()

        For Index As Integer = 0 To 15
            Result(Index) = SaltBytes(Index) Xor KeyBytes(Index)
        Next

        Return Result
    End Function
End Class
