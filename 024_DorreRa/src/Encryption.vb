Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

''' <summary>
''' Encryption class ...
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class Encryption

	''' <summary>
	''' Shared defaults used by the one-argument Encrypt and by Decrypt; the three-argument Encrypt
	''' replaces only the passphrase and salt.
	''' </summary>
	Private Shared passPhrase As String = "PASSPHRASE_PLACEHOLDER"	' can be any string
	Private Shared saltValue As String = "SALT_PLACEHOLDER"			' can be any string
	Private Shared hashAlgorithm As String = "MD5"		' can be "MD5"
	''' <summary>
	''' Iteration count given to Rfc2898DeriveBytes in every method here, so changing it makes
	''' existing ciphertext fail to decrypt.
	''' </summary>
	Private Shared passwordIterations As Integer = 5	' can be any number
	Private Shared initVector As String = "IV_PLACEHOLDER16"				' must be 16 bytes
	''' <summary>
	''' Each method asks Rfc2898DeriveBytes for keySize \ 8 bytes, 256 \ 8 = 32, so RijndaelManaged
	''' runs with a 256-bit key.
	''' </summary>
	Private Shared keySize As Integer = 256			' can be 192 or 128

	Private Sub New()
		''prevents need to create new instances of this object
	End Sub


	''' <summary>
	''' Encrypt input string using default keys
	''' </summary>
	''' <param name="plaintext">string text to encrypt</param>
	''' <returns>Encrypted string as string, return empty string if error</returns>
	''' <remarks></remarks>
	Public Shared Function Encrypt(ByVal plaintext As String) As String

		Dim InitVectorBytes As Byte()
		Dim SaltValueBytes As Byte()
		Dim plainTextBytes As Byte()
		'--------------------------------------------
		InitVectorBytes = Encoding.ASCII.GetBytes(initVector)
		' The salt is taken as ASCII bytes; Rfc2898DeriveBytes rejects a salt shorter than 8 bytes
		' with an ArgumentException, which is not caught here.
		SaltValueBytes = Encoding.ASCII.GetBytes(saltValue)
		' Plaintext is encoded as UTF-8, and Decrypt decodes with UTF-8, so non-ASCII text
		' round-trips.
		plainTextBytes = Encoding.UTF8.GetBytes(plaintext)
		'--------------------------------------------
		Dim passwordBytes As Byte() = New Rfc2898DeriveBytes(passPhrase, SaltValueBytes, passwordIterations).GetBytes(keySize \ 8)
		' RijndaelManaged keeps its default 128-bit block and PKCS7 padding, so the output is the
		' plaintext length rounded up to the next multiple of 16: 5 bytes give 16, exactly 16 give
		' 32, and an empty string still gives 16.
		Dim symmetricKey As New RijndaelManaged
		symmetricKey.Mode = CipherMode.CBC
		'--------------------------------------------
		Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(passwordBytes, InitVectorBytes)
		Dim memoryStream As New MemoryStream
		Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
		'--------------------------------------------
		cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
		' FlushFinalBlock writes the padded last block; without it the stream would lack its final
		' block and the output would not decrypt.
		cryptoStream.FlushFinalBlock()
		Dim cipherTextBytes As Byte() = New Byte() {}
		Try
			cipherTextBytes = memoryStream.ToArray()
		Catch
		End Try

		' The cipher bytes were already copied out by ToArray, so closing the streams loses
		' nothing; each close is guarded on its own so one failure does not skip the rest.
		Try
			memoryStream.Close()
		Catch
		End Try
		Try
			memoryStream.Dispose()
		Catch
		End Try
		Try
			cryptoStream.Close()
		Catch
		End Try
		Try
			cryptoStream.Dispose()
		Catch
		End Try

		Dim cipherText As String = String.Empty
		' The result is Base64 text: 16 cipher bytes become 24 characters, and 32 become 44.
		If cipherTextBytes IsNot New Object() {} Then
			'--------------------------------------------
			cipherText = Convert.ToBase64String(cipherTextBytes)
		End If
		'--------------------------------------------
		Return cipherText
	End Function

	''' <summary>
	''' Same pipeline as the one-argument Encrypt but with a caller-supplied passphrase and salt;
	''' the IV, iteration count and key size still come from the shared fields, and Decrypt reverses
	''' only output made with the defaults.
	''' </summary>
	Public Shared Function Encrypt(ByVal plaintext As String, ByVal pPassphrase As String, ByVal pSalt As String) As String

		Dim InitVectorBytes As Byte()
		Dim SaltValueBytes As Byte()
		Dim plainTextBytes As Byte()
		'--------------------------------------------
		InitVectorBytes = Encoding.ASCII.GetBytes(initVector)
		' pSalt must give at least 8 ASCII bytes, or Rfc2898DeriveBytes throws.
		SaltValueBytes = Encoding.ASCII.GetBytes(pSalt)
		plainTextBytes = Encoding.UTF8.GetBytes(plaintext)
		'--------------------------------------------
		Dim passwordBytes As Byte() = New Rfc2898DeriveBytes(pPassphrase, SaltValueBytes, passwordIterations).GetBytes(keySize \ 8)
		Dim symmetricKey As New RijndaelManaged
		symmetricKey.Mode = CipherMode.CBC
		'--------------------------------------------
		Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(passwordBytes, InitVectorBytes)
		Dim memoryStream As New MemoryStream
		Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
		'--------------------------------------------
		cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
		cryptoStream.FlushFinalBlock()
		Dim cipherTextBytes As Byte() = New Byte() {}
		Try
			cipherTextBytes = memoryStream.ToArray()
		Catch
		End Try

		Try
			memoryStream.Close()
		Catch
		End Try
		Try
			memoryStream.Dispose()
		Catch
		End Try
		Try
			cryptoStream.Close()
		Catch
		End Try
		Try
			cryptoStream.Dispose()
		Catch
		End Try

		Dim cipherText As String = String.Empty
		If cipherTextBytes IsNot New Object() {} Then
			'--------------------------------------------
			cipherText = Convert.ToBase64String(cipherTextBytes)
		End If
		'--------------------------------------------
		Return cipherText
	End Function

	''' <summary>
	''' Decrypt input string using default keys
	''' </summary>
	''' <param name="cipherText">string text to decrypt</param>
	''' <returns>Decrypted string as string, return empty string if error</returns>
	''' <remarks></remarks>
	Public Shared Function Decrypt(ByVal cipherText As String) As String
		Dim InitVectorBytes As Byte()
		Dim SaltValueBytes As Byte()
		Dim cipherTextBytes As Byte()
		'--------------------------------------------
		InitVectorBytes = Encoding.ASCII.GetBytes(initVector)
		SaltValueBytes = Encoding.ASCII.GetBytes(saltValue)
		' Invalid Base64 makes FromBase64String throw a FormatException that reaches the caller,
		' unlike the decryption errors swallowed below.
		cipherTextBytes = Convert.FromBase64String(cipherText)
		'--------------------------------------------
		Dim passwordBytes As Byte() = New Rfc2898DeriveBytes(passPhrase, SaltValueBytes, passwordIterations).GetBytes(keySize \ 8)
		Dim symmetricKey As New RijndaelManaged
		symmetricKey.Mode = CipherMode.CBC
		'--------------------------------------------
		Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(passwordBytes, InitVectorBytes)
		Dim memoryStream As New MemoryStream(cipherTextBytes)
		' Decrypted output is never longer than the ciphertext, so the buffer sized to
		' cipherTextBytes.Length always has room.
		Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
		'--------------------------------------------
		Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
		Dim decryptedByteCount As Integer = 0
		Try
			' A wrong key, a changed salt or corrupted input makes the padding check throw; the
			' error is swallowed, the count stays 0 and Decrypt returns an empty string.
			decryptedByteCount = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
		Catch
		End Try
		Try
			memoryStream.Close()
		Catch
		End Try
		Try
			memoryStream.Dispose()
		Catch
		End Try
		Try
			cryptoStream.Close()
		Catch
		End Try
		Try
			cryptoStream.Dispose()
		Catch
		End Try

		'--------------------------------------------
		Dim plainText As String = String.Empty
		' Only the first decryptedByteCount bytes are decoded, which drops the unused zero tail of
		' the buffer; a count of 0 yields an empty string, the same result as decrypting an
		' encrypted empty string.
		If decryptedByteCount <> 0 Then
			'--------------------------------------------
			plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
		End If
		'--------------------------------------------
		Return plainText
	End Function

End Class
