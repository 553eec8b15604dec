' Encryption entry points used by the service and GroundPayAPI. Encrypt/Decrypt protect card
' tokens and logged request/response bodies through LCDecrypt. The two params decrypts read
' TokenizedParams: the "[$]"-separated fields a caller encrypts with RijndaelAlgorithm.Encrypt,
' using LCDecrypt's salt, hash algorithm, iterations and init vector, with a key size of 128
' (DecryptParamsDataByAES) or 256 (DecryptParamsDataByAES256). A key of "" means the default key,
' LCDecrypt.PassPhrase. The Boolean arguments are kept for the callers and change nothing here.
Public Class ProjectTools

    Public Shared Function Encrypt(ByVal sText As String, ByVal bOption As Boolean) As String
        Return LCDecrypt.Encrypt(sText)
    End Function

    Public Shared Function Decrypt(ByVal sText As String, ByVal bOption As Boolean) As String
        Return LCDecrypt.Decrypt(sText)
    End Function

    Public Shared Function DecryptParamsDataByAES(ByVal sParams As String, ByVal sKey As String, ByVal bOption As Boolean) As String
        Return DecryptParams(sParams, sKey, 128)
    End Function

    Public Shared Function DecryptParamsDataByAES256(ByVal sParams As String, ByVal sKey As String, ByVal bOption As Boolean) As String
        Return DecryptParams(sParams, sKey, 256)
    End Function

    Private Shared Function DecryptParams(ByVal sParams As String, ByVal sKey As String, ByVal iKeySize As Integer) As String
        If sKey = "" Then sKey = LCDecrypt.PassPhrase
        Return RijndaelAlgorithm.Decrypt(sParams, sKey, LCDecrypt.SaltValue, LCDecrypt.hashAlgorithm, LCDecrypt.passwordIterations, LCDecrypt.initVector, iKeySize)
    End Function
End Class
