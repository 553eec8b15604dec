' Encrypts and decrypts strings with Rijndael in CBC mode, producing and accepting Base64 text.
' Both methods derive the key through PasswordDeriveBytes from a pass phrase, an ASCII salt, a
' hash name and an iteration count, and they read the IV as ASCII text. Decrypt recovers the text
' only when all of these values, and keySize, match the ones used to Encrypt.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography


Public Class RijndaelAlgorithm


    Public Shared Function Encrypt(plainText As String, passPhrase As String, saltValue As String, hashAlgorithm As String, passwordIterations As Integer, initVector As String,
        keySize As Integer) As String
        Dim initVectorBytes As Byte()
        ' RijndaelManaged keeps its default 128-bit block, so the IV string must give exactly 16
        ' ASCII bytes, or CreateEncryptor throws.
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)


        Dim plainTextBytes As Byte()
        plainTextBytes = Encoding.UTF8.GetBytes(plainText)


        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)


        Dim keyBytes As Byte()
        ' keySize is in bits, and the division yields a Double that is converted to Integer, so
        ' 256 gives 32 key bytes; sizes the algorithm does not accept, anything other than 128,
        ' 192 or 256, make CreateEncryptor throw.
        keyBytes = password.GetBytes(keySize / 8)


        Dim symmetricKey As RijndaelManaged
        symmetricKey = New RijndaelManaged()

        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform
        encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)


        ' Define memory stream which will be used to hold encrypted data.

        Dim memoryStream As MemoryStream
        memoryStream = New MemoryStream()

        Dim cryptoStream As CryptoStream
        cryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

        ' Start encrypting.
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)


        ' FlushFinalBlock writes the last block with its padding; reading the MemoryStream before
        ' this call would return incomplete ciphertext.
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes As Byte()
        cipherTextBytes = memoryStream.ToArray()

        memoryStream.Close()

        cryptoStream.Close()


        Dim cipherText As String
        ' Base64 turns the binary ciphertext into text. Decrypt expects exactly this form, and
        ' Convert.FromBase64String throws on anything else.
        cipherText = Convert.ToBase64String(cipherTextBytes)

        Encrypt = cipherText

    End Function


    Public Shared Function Decrypt(cipherText As String, passPhrase As String, saltValue As String, hashAlgorithm As String, passwordIterations As Integer, initVector As String,
        keySize As Integer) As String

        Dim initVectorBytes As Byte()
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)


        Dim cipherTextBytes As Byte()
        cipherTextBytes = Convert.FromBase64String(cipherText)

        Dim password As PasswordDeriveBytes
        password = New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm,
        passwordIterations)


        Dim keyBytes As Byte()
        keyBytes = password.GetBytes(keySize / 8)


        Dim symmetricKey As RijndaelManaged
        symmetricKey = New RijndaelManaged()

        symmetricKey.Mode = CipherMode.CBC


        Dim decryptor As ICryptoTransform
        decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        Dim memoryStream As MemoryStream
        memoryStream = New MemoryStream(cipherTextBytes)

        Dim cryptoStream As CryptoStream
        cryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)


        Dim plainTextBytes As Byte()
        ' ReDim takes an upper bound, so the buffer has one element more than the ciphertext.
        ' Padded plaintext is always shorter than its ciphertext, so it fits: 32 ciphertext bytes
        ' give a 33-byte buffer for at most 31 plaintext bytes.
        ReDim plainTextBytes(cipherTextBytes.Length)

        ' Read may return fewer bytes than asked, so it is repeated until the stream ends.
        Dim decryptedByteCount As Integer
        Dim readCount As Integer
        Do
            readCount = cryptoStream.Read(plainTextBytes, decryptedByteCount, plainTextBytes.Length - decryptedByteCount)
            decryptedByteCount += readCount
        Loop While readCount > 0

        memoryStream.Close()
        cryptoStream.Close()

        Dim plainText As String
        ' Only the decryptedByteCount bytes actually read are decoded, so the unused tail of the
        ' buffer adds no trailing characters.
        plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)


        Decrypt = plainText

    End Function


End Class
