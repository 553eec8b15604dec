' Encrypts and decrypts strings through the RijndaelAlgorithm helper with one fixed set of
' passphrase, salt, hash name, iteration count, IV and key size held as constants, so callers pass
' only the text. Both functions catch any exception from the helper and return their input
' unchanged instead.
Imports Microsoft.VisualBasic

Public Class LCDecrypt
    Friend Const PassPhrase As String = "PLACEHOLDER_PASSPHRASE"    ' can be any string
    Friend Const SaltValue As String = "PLACEHOLDER_SALT"        ' can be any string
    Friend Const hashAlgorithm As String = "SHA1"             ' can be "MD5"
    Friend Const passwordIterations As Integer = 2                  ' can be any number
    Friend Const initVector As String = "PLACEHOLDER_IV16" ' must be 16 bytes
    Private Const keySize As Integer = 256                ' can be 192 or 128

    Public Shared Function Encrypt(ByVal plainText As String) As String
        Dim encryptedText As String = ""
        Try
            encryptedText = RijndaelAlgorithm.Encrypt(plainText, PassPhrase, SaltValue, hashAlgorithm, passwordIterations, initVector, keySize)
        Catch ex As Exception
            ' Any failure yields the plain text itself rather than an empty string.
            encryptedText = plainText
        End Try
        Return encryptedText
    End Function

    Public Shared Function Decrypt(ByVal cipherText As String) As String
        Dim decryptedText As String = ""

        Try
            decryptedText = RijndaelAlgorithm.Decrypt(cipherText, PassPhrase, SaltValue, hashAlgorithm, passwordIterations, initVector, keySize)
        Catch ex As Exception
            ' Input that makes the helper throw is returned as given, so Decrypt never raises.
            decryptedText = cipherText
        End Try
        Return decryptedText
    End Function
End Class
