Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Encrypts strings to Base64 text and back with Rijndael in CBC mode. Key and IV come from the
''' fixed fields below, so Decrypt only accepts output that Encrypt produced with the same settings.
''' </summary>
Friend NotInheritable Class Encryption

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated. All its members are Shared.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

#Region "Private data"

    Private Shared passPhrase As String = "<PASS-PHRASE>"        ' can be any string
    Private Shared saltValue As String = "<SALT-VALUE>"   ' can be any string
    Private Shared hashAlgorithm As String = "MD5"             ' can be "MD5"
    Private Shared passwordIterations As Integer = 5            ' can be any number
    Private Shared initVector As String = "<INIT-VECTOR-16>" ' must be 16 bytes
    ''' <summary>
    ''' Key length in bits. Both methods divide it by 8, so 256 gives a 32-byte key.
    ''' </summary>
    Private Shared keySize As Integer = 256                ' can be 192 or 128

#End Region

    ''' <summary>
    ''' Returns Base64 text. Even an empty plaintext produces one 16-byte padding block.
    ''' </summary>
    Public Shared Function Encrypt(plaintext As String) As String

        ' Convert strings defining encryption key characteristics into byte arrays.
        Dim initVectorBytes() As Byte = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes() As Byte = Encoding.ASCII.GetBytes(saltValue)

        Dim plainTextBytes() As Byte = Encoding.UTF8.GetBytes(plaintext)

        ' Rfc2898DeriveBytes (PBKDF2, HMAC-SHA1 by default) stretches the pass phrase and salt
        ' over passwordIterations rounds. The same inputs always yield the same key bytes, which
        ' is what lets Decrypt rebuild the key.
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim KeyBytes() As Byte = password.GetBytes(keySize \ 8)

        ' RijndaelManaged keeps its default 128-bit block and PKCS7 padding, so the cipher text is
        ' the UTF-8 length rounded up to the next multiple of 16. For example, 5 bytes become 16
        ' and 16 bytes become 32.
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(KeyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream()
        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' FlushFinalBlock writes the padded last block. Without it, the final block would never
        ' reach the memory stream.
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes() As Byte = New Byte(-1) {}
        Try
            ' The bytes are read before the streams are closed below.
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

        Dim cipherText As String = [String].Empty
        If cipherTextBytes IsNot New Object(-1) {} Then
            cipherText = Convert.ToBase64String(cipherTextBytes)
        End If
        Return cipherText
    End Function

    Public Shared Function Decrypt(cipherText As String) As String
        ' Convert strings defining encryption key characteristics into byte arrays.
        Dim initVectorBytes() As Byte = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes() As Byte = Encoding.ASCII.GetBytes(saltValue)

        ' Text that isn't valid Base64 throws FormatException here, before any key work.
        Dim cipherTextBytes() As Byte = Convert.FromBase64String(cipherText)

        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes() As Byte = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        ' Padded plain text is never longer than the cipher text, so this buffer is large enough.
        ' The number of bytes actually written is returned in decryptedByteCount.
        Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
        Dim decryptedByteCount As Integer = 0
        Try
            ' A wrong key, a wrong IV or damaged input makes the padding check fail here. The
            ' memory stream is disposed and the CryptographicException reaches the caller.
            decryptedByteCount = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        Catch
            memoryStream.Dispose()
            Throw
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
        Dim plainText As String = [String].Empty
        ' An encrypted empty string decrypts to zero bytes, which returns an empty string.
        If decryptedByteCount <> 0 Then
            plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        End If
        Return plainText
    End Function

End Class
