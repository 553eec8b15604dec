' Helpers of the tests: TokenizedParams made as a caller makes them, calls of the hosted service,
' and the log files it writes. The stand-ins and the service are started by test.sh.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Module Support
    Friend ReadOnly Root As String = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "..", ".."))

    ' RijndaelAlgorithm.Encrypt with the settings the README gives callers.
    Friend Function Tokenize(fields As String, keySize As Integer, Optional key As String = "PLACEHOLDER_PASSPHRASE") As String
        Return RijndaelAlgorithm.Encrypt(fields, key, "PLACEHOLDER_SALT", "SHA1", 2, "PLACEHOLDER_IV16", keySize)
    End Function

    Friend Function Demo() As String
        Return Functions.GetConnectStringByCustCode("DEMO")
    End Function

    Friend Function Post(operation As String, tokenizedParams As String) As String
        Using client As New WebClient()
            client.Headers.Add("Content-Type", "application/json")
            Return client.UploadString(Utils.GetConfigKey("ELROLIAGroundPayHost", "") & "/" & operation, JsonConvert.SerializeObject(New With {.TokenizedParams = tokenizedParams}))
        End Using
    End Function

    Friend Function Json(text As String) As JObject
        Return JObject.Parse(text)
    End Function

    ' The newest log file of an operation that holds the TokenizedParams sent.
    Friend Function LogOf(operation As String, tokenizedParams As String) As String
        Dim logs = Path.Combine(Root, Utils.GetConfigKey("LogPath", ""))
        Return Directory.GetFiles(logs, operation & "_*.txt", SearchOption.AllDirectories).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Select(Function(f) File.ReadAllText(f)).
            LastOrDefault(Function(t) t.Contains("TokenizedParams: " & tokenizedParams))
    End Function

    ' The decrypted responses logged for every call of an operation with the TokenizedParams sent.
    Friend Function LoggedResponse(operation As String, tokenizedParams As String) As String
        Dim lines = Directory.GetFiles(Path.Combine(Root, Utils.GetConfigKey("LogPath", "")), operation & "_*.txt", SearchOption.AllDirectories).SelectMany(Function(f) File.ReadAllLines(f)).ToList()
        Return String.Join(vbLf, Enumerable.Range(0, lines.Count - 1).Where(Function(i) lines(i) = "TokenizedParams: " & tokenizedParams).Select(Function(i) ProjectTools.Decrypt(lines(i + 1).Substring(14), False)))
    End Function

    Friend Function AccountId() As String
        Return Json(Post("GetAuthenticationKey", Tokenize("DEMO[$]5001[$]0", 128)))("hostedPaymentsAccountId").ToString()
    End Function

    Friend Function CardToken() As String
        Return Json(GroundPayAPI.GetClearTextToken("DEMO", "120", "Jane Doe", "4111111111111111", #5/31/2028#, "123", "", "", "0"))("token").ToString()
    End Function
End Module
