' Stand-in for the payment gateway that GroundPayAPI posts to (the real one is an outside server
' that cannot be had here). An HttpListener on 127.0.0.1 that checks the Username, Password and
' Merchant headers, issues tokens, hosted payments account IDs and authentication keys, keeps
' tokens in memory, authorizes and charges against them and updates them.
' Settings (environment): GATEWAY_PORT (5081), GATEWAY_USERNAME, GATEWAY_PASSWORD, GATEWAY_MERCHANT.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes

''' <summary>
''' Answers the gateway calls over plain HTTP on the loopback address, one request at a time. It
''' keeps tokens and hosted accounts only in this process's memory, so all of them are lost when it
''' exits, unlike a real gateway, whose tokens outlive a restart. It never declines a payment: any
''' known token with a positive amount is approved for the full amount, with a made-up transaction
''' ID and authorization code.
''' </summary>
Module Program
    Private Class CardToken
        Public Last4 As String = ""
        Public Bin As String = ""
        Public ExpMonth As Integer
        Public ExpYear As Integer
        Public Holder As String = ""
        Public Street As String = ""
        Public Zip As String = ""
    End Class

    Private ReadOnly Tokens As New Dictionary(Of String, CardToken)
    Private ReadOnly Accounts As New Dictionary(Of String, String) ' account ID -> token ID ("" until one is made)
    Private ReadOnly Lock As New Object

    Private Function Setting(name As String, defaultValue As String) As String
        Dim v = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), defaultValue, v)
    End Function

    Private Function NewId(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 16).ToUpperInvariant()
    End Function

    Sub Main()
        Dim port = Setting("GATEWAY_PORT", "5081")
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"gateway stand-in listening on http://127.0.0.1:{port}")
        While True
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Reply(ctx, 500, New JsonObject From {{"error", ex.Message}})
            End Try
        End While
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, body As JsonNode)
        Dim bytes = Encoding.UTF8.GetBytes(body.ToJsonString())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        If req.Headers("Username") <> Setting("GATEWAY_USERNAME", "stub-user") OrElse
           req.Headers("Password") <> Setting("GATEWAY_PASSWORD", "stub-pass") OrElse
           req.Headers("Merchant") <> Setting("GATEWAY_MERCHANT", "stub-merchant") Then
            Reply(ctx, 401, New JsonObject From {{"error", "invalid credentials"}})
            Return
        End If
        Dim path = "/" & req.Url.AbsolutePath.TrimStart("/"c)
        Dim text = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
        Dim body As JsonObject = If(text.Trim() = "", New JsonObject(), JsonNode.Parse(text).AsObject())
        Dim parts = path.Split("/"c)
        SyncLock Lock
            If path = "/api/authenticationKey/hostedPaymentsAccountId/create" Then
                Dim account = NewId("HPA")
                Accounts(account) = ""
                Reply(ctx, 200, New JsonObject From {{"hostedPaymentsAccountId", account}, {"authenticationKey", Guid.NewGuid().ToString()}, {"isSuccessful", True}, {"responseCode", 0}})
            ElseIf path = "/api/token/card/hostedPaymentsAccountId/create" Then
                Dim account = CStr(body("hostedPaymentsAccountId"))
                If account Is Nothing OrElse Not Accounts.ContainsKey(account) Then
                    Reply(ctx, 200, Failure(404, "unknown hostedPaymentsAccountId"))
                    Return
                End If
                Accounts(account) = NewId("TK")
                Tokens(Accounts(account)) = New CardToken()
                Reply(ctx, 200, New JsonObject From {{"token", Accounts(account)}, {"hostedPaymentsAccountId", account}, {"isSuccessful", True}, {"responseCode", 0}})
            ElseIf path = Setting("GATEWAY_TOKEN_PATH", "/api/token/card/clearText/create") Then
                Dim card = body("clearTextCardData")
                Dim number = CStr(card?("cardNumber"))
                ' The card number is only checked for a length of at least 12. There is no
                ' check-digit test and no expiry test, so numbers a real gateway would refuse
                ' still get a token here.
                If number Is Nothing OrElse number.Length < 12 Then
                    Reply(ctx, 200, Failure(400, "invalid card number"))
                    Return
                End If
                Dim t As New CardToken With {.Last4 = number.Substring(number.Length - 4), .Bin = number.Substring(0, 6),
                    .ExpMonth = CInt(card("expirationMonth")), .ExpYear = CInt(card("expirationYear")),
                    .Holder = CStr(card("billingInformation")?("nameOnAccount")), .Street = CStr(card("billingInformation")?("address1")), .Zip = CStr(card("billingInformation")?("zip"))}
                Dim id = NewId("TK")
                Tokens(id) = t
                Reply(ctx, 200, New JsonObject From {{"token", id}, {"accountDetails", Details(t)}, {"isSuccessful", True}, {"responseCode", 0}})
            ElseIf path = "/api/transaction/card/hostedPaymentsAccountId/authorize" OrElse path = Setting("GATEWAY_CHARGE_PATH", "/api/transaction/card/token/charge") Then
                Transact(ctx, body)
            ElseIf parts.Length = 5 AndAlso parts(1) = "api" AndAlso parts(2) = "token" AndAlso parts(4) = "update" Then
                Dim t As CardToken = Nothing
                If Not Tokens.TryGetValue(parts(3), t) Then
                    Reply(ctx, 200, Failure(404, "unknown token"))
                    Return
                End If
                t.ExpMonth = CInt(body("expirationMonth"))
                t.ExpYear = CInt(body("expirationYear"))
                Dim holder = body("accountHolderInformation")
                If holder IsNot Nothing Then
                    t.Holder = CStr(holder("nameOnAccount"))
                    t.Street = CStr(holder("address1"))
                    t.Zip = CStr(holder("zip"))
                End If
                Reply(ctx, 200, New JsonObject From {{"token", parts(3)}, {"accountDetails", Details(t)}, {"isSuccessful", True}, {"responseCode", 0}})
            Else
                Reply(ctx, 404, New JsonObject From {{"error", "no such path " & path}})
            End If
        End SyncLock
    End Sub

    ' Authorize or charge: the token is the one sent, or the one made for the hosted account
    ' (issued now when returnToken asks for it and the account has none yet).
    Private Sub Transact(ctx As HttpListenerContext, body As JsonObject)
        Dim tokenId = CStr(body("token"))
        Dim account = CStr(body("hostedPaymentsAccountID"))
        If tokenId Is Nothing AndAlso account IsNot Nothing AndAlso Accounts.ContainsKey(account) Then
            If Accounts(account) = "" Then
                Accounts(account) = NewId("TK")
                Tokens(Accounts(account)) = New CardToken()
            End If
            tokenId = Accounts(account)
        End If
        Dim amount = CDec(If(body("totalAmount")?.ToString(), "0"))
        If tokenId Is Nothing OrElse Not Tokens.ContainsKey(tokenId) Then
            Reply(ctx, 200, Failure(404, "unknown token or hostedPaymentsAccountId"))
            Return
        End If
        If amount <= 0 Then
            Reply(ctx, 200, Failure(400, "amount must be positive"))
            Return
        End If
        Dim result As New JsonObject From {
            {"transactionID", NewId("TR")},
            {"amountDetails", New JsonObject From {{"attemptedTotalAmount", amount}, {"approvedTotalAmount", amount}}},
            {"issuerResponseDetails", New JsonObject From {{"issuerResponseCode", "00"}, {"authCode", NewId("").Substring(0, 6)}}},
            {"accountDetails", Details(Tokens(tokenId))},
            {"isSuccessful", True}, {"responseCode", 0}}
        If body("returnToken") IsNot Nothing AndAlso CBool(body("returnToken").ToString()) Then result("token") = tokenId
        Reply(ctx, 200, result)
    End Sub

    Private Function Details(t As CardToken) As JsonObject
        Return New JsonObject From {{"cardBIN", t.Bin}, {"paymentAccountLast4", t.Last4}, {"nameOnAccount", t.Holder}, {"expirationMonth", t.ExpMonth}, {"expirationYear", t.ExpYear}}
    End Function

    Private Function Failure(code As Integer, message As String) As JsonObject
        Return New JsonObject From {{"isSuccessful", False}, {"responseCode", code}, {"responseDetails", New JsonArray(New JsonObject From {{"message", message}})}}
    End Function
End Module
