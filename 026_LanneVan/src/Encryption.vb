Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public NotInheritable Class Encryption

	'The assumption is that only two parameters may change with each installation: 
	'  the pass phrase and initial vector (below)
	Private Shared passPhrase As String = "<pass-phrase>"      ' can be any string
	Private Shared saltValue As String = "<salt-value>"        ' can be any alphanumeric string
	Private Shared hashAlgorithm As String = "MD5"
	Private Shared passwordIterations As Integer = 5                ' can be any number
	Private Shared initVector As String = "<init-vector-16>"
	Private Shared keySize As Integer = 256                ' can be 192 or 128
	Private Sub New()
	End Sub

	Public Shared Function Encrypt(ByVal plaintext As String) As String
		Return Encrypt(plaintext, passPhrase, saltValue)
	End Function

	Public Shared Function Encrypt(ByVal plaintext As String, ByVal pPassphrase As String, ByVal pSalt As String) As String
		' Convert strings defining encryption key characteristics.
		Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
		Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(pSalt)

		' Convert our plaintext into a byte array.
		Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plaintext)

		' First, we must create a password, from which the key will be 
		' derived. This password will be generated from the specified 
		' passphrase and salt value. Password creation can be done in
		' several iterations.
		Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(pPassphrase, saltValueBytes, passwordIterations)

		' Use the password to generate pseudo-random bytes for the encryption
		' key. Specify the size of the key in bytes (instead of bits).
		Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

		' Create uninitialized Rijndael encryption object.
		Dim symmetricKey As RijndaelManaged = New RijndaelManaged()

		' It is reasonable to set encryption mode to Cipher Block Chaining
		' (CBC). Use default options for other symmetric key parameters.
		symmetricKey.Mode = CipherMode.CBC

		' Generate encryptor from the existing key bytes and initialization 
		' vector. Key size will be defined based on the number of the key 
		' bytes.
		Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

		' Define memory stream which will be used to hold encrypted data.
		Dim memStream As MemoryStream = New MemoryStream()

		' Define cryptographic stream (always use Write mode for encryption).
		Dim cryptStream As CryptoStream = New CryptoStream(memStream, encryptor, CryptoStreamMode.Write)

		' Start encrypting.
		cryptStream.Write(plainTextBytes, 0, plainTextBytes.Length)

		' Finish encrypting.
		cryptStream.FlushFinalBlock()

		' Convert our encrypted data from a memory stream into a byte array.
		Dim cipherTextBytes As Byte() = New Byte() {}
		Try
			cipherTextBytes = memStream.ToArray()
		Catch
		End Try

		' Close both streams.
		Try
			memStream.Close()
		Catch
		End Try
		Try
			memStream.Dispose()
		Catch
		End Try
		Try
			cryptStream.Close()
		Catch
		End Try
		Try
			cryptStream.Dispose()
		Catch
		End Try

		' Convert encrypted data into a base64-encoded string.
		Dim cipherText As String = String.Empty
		If cipherTextBytes IsNot New Object() {} Then
			cipherText = Convert.ToBase64String(cipherTextBytes)
		End If

		' Return encrypted string.
		Return cipherText
	End Function

	Public Shared Function Decrypt(ByVal cipherText As String) As String

		' Convert strings defining encryption key characteristics.
		Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
		Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

		' Convert our ciphertext into a byte array.
		Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

		' First, we must create a password, from which the key will be derived.
		' This password will be generated from the specified passphrase and 
		' salt value. Password creation can be done in several iterations.
		Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

		' Use the password to generate pseudo-random bytes for the encryption
		' key. Specify the size of the key in bytes (instead of bits).
		Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

		' Create uninitialized Rijndael encryption object.
		Dim symmetricKey As RijndaelManaged = New RijndaelManaged()

		' It is reasonable to set encryption mode to Cipher Block Chaining
		' (CBC). Use default options for other symmetric key parameters.
		symmetricKey.Mode = CipherMode.CBC

		' Generate decryptor from the existing key bytes and initialization 
		' vector. Key size will be defined based on the number of the key 
		' bytes.
		Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

		' Define memory stream which will be used to hold encrypted data.
		Dim memStream As MemoryStream = New MemoryStream(cipherTextBytes)

		' Define cryptographic stream (always use Read mode for decryption).
		Dim cryptStream As CryptoStream = New CryptoStream(memStream, decryptor, CryptoStreamMode.Read)

		' Since at this point we don't know what the size of decrypted data
		' will be, allocate the buffer long enough to hold ciphertext;
		' plaintext is never longer than ciphertext.
		Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}

		' Start decrypting.
		Dim decryptedByteCount As Integer = 0
		Try
			decryptedByteCount = cryptStream.Read(plainTextBytes, 0, plainTextBytes.Length)
		Catch
		End Try
		' Close both streams.
		Try
			memStream.Close()
		Catch
		End Try
		Try
			memStream.Dispose()
		Catch
		End Try
		Try
			cryptStream.Close()
		Catch
		End Try
		Try
			cryptStream.Dispose()
		Catch
		End Try
		' Convert decrypted data into a string. 
		' Let us assume that the original plaintext string was UTF8-encoded.
		Dim plainText As String = String.Empty
		If decryptedByteCount <> 0 Then
			plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
		End If

		' Return decrypted string.
		Return plainText
	End Function

End Class
