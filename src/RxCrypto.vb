Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Friend Class RxCrypto

	''' <summary>
	''' Hashes the password's ASCII bytes with SHA-1, hashes that digest again, and keeps its first
	''' 8 bytes, the key length DES takes. The same password always yields the same key, which lets
	''' pull decrypt what put wrote.
	''' </summary>
	Public Shared Function GenerateKey(ByVal password As String) As String
		Dim sha1 As New SHA1Managed()
		Dim passBytes = Encoding.ASCII.GetBytes(password)
		Dim passHash = sha1.ComputeHash(passBytes)
		Dim passHash2 = sha1.ComputeHash(passHash)
		Dim sKey(7) As Byte
		For index As Integer = 0 To 7
			sKey(index) = passHash2(index)
		Next
		Return Encoding.ASCII.GetString(sKey)
	End Function

	Public Shared Function EncryptString(ByVal content As String, ByVal sKey As String) As String
		Dim desProvider As New DESCryptoServiceProvider

		' The same key bytes serve as both key and IV. DecryptString and DecryptFile set them the
		' same way, which decryption depends on.
		desProvider.Key = Encoding.ASCII.GetBytes(sKey)
		desProvider.IV = Encoding.ASCII.GetBytes(sKey)

		Dim ict As ICryptoTransform = desProvider.CreateEncryptor()

		Dim memStream As New MemoryStream

		Dim cryptStream As New CryptoStream(memStream, ict, CryptoStreamMode.Write)

		Dim writer As New StreamWriter(cryptStream)

		writer.Write(content)
		writer.Flush()
		' FlushFinalBlock writes the padded last block into memStream; without it the Base64 text
		' would lack the final bytes and fail to decrypt.
		cryptStream.FlushFinalBlock()
		writer.Flush()

		' GetBuffer can return an array longer than the data written, so only memStream.Length
		' bytes are encoded.
		Return Convert.ToBase64String(memStream.GetBuffer, 0, memStream.Length)

	End Function

	Public Shared Function EncryptStringToFile(ByVal content As String, ByVal sOutputFilename As String, ByVal sKey As String) As Long
		Dim desProvider As New DESCryptoServiceProvider

		desProvider.Key = Encoding.ASCII.GetBytes(sKey)
		desProvider.IV = Encoding.ASCII.GetBytes(sKey)

		Dim ict As ICryptoTransform = desProvider.CreateEncryptor()

		Dim fileStreamOut As New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)

		Dim cryptStream As New CryptoStream(fileStreamOut, ict, CryptoStreamMode.Write)


		Dim bytesIn() As Byte

		' Encrypts the UTF-8 bytes straight into the file; Close writes the final block and closes
		' the file stream.
		bytesIn = Encoding.UTF8.GetBytes(content)

		cryptStream.Write(bytesIn, 0, bytesIn.Length)

		cryptStream.Close()

	End Function

	Public Shared Function EncryptFile(ByVal sInputFilename As String, ByVal sOutputFilename As String, ByVal sKey As String) As Long
		Dim desProvider As New DESCryptoServiceProvider
		Dim fileStreamIn As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
		Dim fileStreamOut As New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)

		desProvider.Key = Encoding.ASCII.GetBytes(sKey)
		desProvider.IV = Encoding.ASCII.GetBytes(sKey)

		Dim ict As ICryptoTransform = desProvider.CreateEncryptor()

		Dim cryptStream As New CryptoStream(fileStreamOut, ict, CryptoStreamMode.Write)


		' An upper bound of Length minus 1 sizes the array to exactly Length bytes; an empty input
		' gives an empty array, and the output holds only the padding block.
		Dim bytesIn(fileStreamIn.Length - 1) As Byte

		fileStreamIn.Read(bytesIn, 0, bytesIn.Length)
		fileStreamIn.Close()

		cryptStream.Write(bytesIn, 0, bytesIn.Length)

		cryptStream.Close()

	End Function

	Public Shared Function DecryptString(ByVal cryptedString As String, ByVal sKey As String) As String
		Dim desProvider As New DESCryptoServiceProvider

		desProvider.Key = Encoding.ASCII.GetBytes(sKey)
		desProvider.IV = Encoding.ASCII.GetBytes(sKey)

		' Reverses EncryptString: Base64 decode, then decrypt, then read the text. A wrong key
		' usually fails the padding check and throws, which pull catches.
		Dim memStream As New MemoryStream(Convert.FromBase64String(cryptedString))

		Dim ict As ICryptoTransform = desProvider.CreateDecryptor()

		Dim cryptStream As New CryptoStream(memStream, ict, CryptoStreamMode.Read)

		Dim sr As New StreamReader(cryptStream)
		Return sr.ReadToEnd

	End Function

	Public Shared Function DecryptFile(ByVal sInputFilename As String, ByVal sOutputFilename As String, ByVal sKey As String) As Long
		Dim desProvider As New DESCryptoServiceProvider
		desProvider.Key = Encoding.ASCII.GetBytes(sKey)
		desProvider.IV = Encoding.ASCII.GetBytes(sKey)
		Dim fileStreamIn As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)

		Dim ict As ICryptoTransform = desProvider.CreateDecryptor()

		Dim cryptStream As New CryptoStream(fileStreamIn, ict, CryptoStreamMode.Read)

		Dim sr As New StreamWriter(sOutputFilename)
		' Reads the whole decrypted text into memory before writing it out.
		sr.Write((New StreamReader(cryptStream)).ReadToEnd())
		sr.Flush()
		sr.Close()
		cryptStream.Close()
	End Function


End Class
