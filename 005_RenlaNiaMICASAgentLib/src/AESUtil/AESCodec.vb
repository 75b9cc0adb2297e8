Imports System.IO
Imports System.Security.Cryptography

Imports System.Text


Namespace AESUtil
	Public Class AESCodec
		Dim encryKeyBytes As Byte() = Nothing
		Private aes As New RijndaelManaged()
		''' <summary>
		''' Key and IV are both taken from the UTF-8 bytes of encKey, each cut or zero-padded to its
		''' own length; for example, a 5-byte key becomes a 16-byte Key with 11 trailing zero bytes.
		''' </summary>
		Public Sub New(encKey As String)
			encryKeyBytes = Encoding.UTF8.GetBytes(encKey)
			' KeySize is set before aes.Key.Length is read, so the key is resized to 16 bytes.
			aes.KeySize = 128
			aes.Key = ResizeBytesArray(encryKeyBytes, aes.Key.Length)
			aes.IV = ResizeBytesArray(encryKeyBytes, aes.IV.Length)
		End Sub
		Public Function EncryptString_AES(str As String) As String
			Dim strBytes As Byte() = Encoding.UTF8.GetBytes(str)
			Dim encryptStream As New MemoryStream()
			Dim transform As ICryptoTransform = aes.CreateEncryptor()
			Dim encryptor As New CryptoStream(encryptStream, transform, CryptoStreamMode.Write)
			encryptor.Write(strBytes, 0, strBytes.Length)
			' FlushFinalBlock writes the padded final block, so ToArray must be called after it to
			' get the whole ciphertext.
			encryptor.FlushFinalBlock()
			Dim encryptBytes As Byte() = encryptStream.ToArray()
			encryptor.Close()
			encryptStream.Close()
			Return Convert.ToBase64String(encryptBytes)
		End Function
		''' <summary>
		''' Copies the first min(bytes.Length, newSize) bytes into a zero-filled array of newSize;
		''' longer input is truncated.
		''' </summary>
		Private Shared Function ResizeBytesArray(bytes As Byte(), newSize As Integer) As Byte()
			Dim newBytes As Byte() = New Byte(newSize - 1) {}
			Dim toCopprt As Integer = CInt(IIf(bytes.Length <= newSize, bytes.Length, newSize))
			For i As Integer = 0 To toCopprt - 1
				newBytes(i) = bytes(i)
			Next
			Return newBytes
		End Function
	End Class ' END_CLASS
End Namespace ' END_NAMESPACE
