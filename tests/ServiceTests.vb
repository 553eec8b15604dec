' Jobs 1-5 and 8: the GroundPay operations called over HTTP on the hosted service.
Imports Newtonsoft.Json.Linq

<TestFixture>
Public Class ServiceTests
    ''' <summary>
    ''' The authentication key must be a 36-character lowercase GUID, and the account ID must start
    ''' with "HPA". The key must not appear in the request log for these parameters, but it must
    ''' appear in the logged response.
    ''' </summary>
    <Test>
    Public Sub GetAuthenticationKey_IssuesKeyAndLogsTheCall()
        Dim params = Tokenize("DEMO[$]5001[$]0", 128)
        Dim answer = Json(Post("GetAuthenticationKey", params))
        Assert.That(answer("authenticationKey").ToString(), Does.Match("^[0-9a-f-]{36}$"))
        Assert.That(answer("hostedPaymentsAccountId").ToString(), Does.StartWith("HPA"))
        StringAssert.DoesNotContain(answer("authenticationKey").ToString(), LogOf("GetAuthenticationKey", params))
        StringAssert.Contains(answer("authenticationKey").ToString(), LoggedResponse("GetAuthenticationKey", params))
    End Sub

    ''' <summary>
    ''' A parameter string holding only the customer code gives "{}". Text that does not decrypt
    ''' gives a JSON object with an "error" member.
    ''' </summary>
    <Test>
    Public Sub GetAuthenticationKey_TooFewFieldsOrBadParams_AnswersEmptyObjectOrError()
        Assert.That(Post("GetAuthenticationKey", Tokenize("DEMO", 128)), [Is].EqualTo("{}"))
        Assert.That(Json(Post("ProcessGetClearTextToken", "not-encrypted"))("error"), [Is].Not.Null)
        Assert.That(Json(Post("UpdateToken", "not-encrypted"))("error"), [Is].Not.Null)
    End Sub

    ''' <summary>
    ''' The answer must return the same account ID that was sent as the third field, along with a
    ''' token starting with "TK".
    ''' </summary>
    <Test>
    Public Sub GetTokenByhostedPaymentsAccountId_ReturnsTokenOfTheAccount()
        Dim account = AccountId()
        Dim params = Tokenize($"DEMO[$]5001[$]{account}[$]120", 128)
        Dim answer = Json(Post("GetTokenByhostedPaymentsAccountId", params))
        Assert.That(answer("hostedPaymentsAccountId").ToString(), [Is].EqualTo(account))
        Assert.That(answer("token").ToString(), Does.StartWith("TK"))
        StringAssert.Contains(answer("token").ToString(), LoggedResponse("GetTokenByhostedPaymentsAccountId", params))
    End Sub

    ''' <summary>
    ''' These card parameters use a 256-bit key. The expiry "2029-02-28" comes back as month 2, and
    ''' the answer carries the last four digits, "0004".
    ''' </summary>
    <Test>
    Public Sub ProcessGetClearTextToken_TokenizesTheCard()
        Dim params = Tokenize("120[$]Jane Doe[$]5500000000000004[$]321[$]2029-02-28[$]1 Side St[$]60601[$]0[$]DEMO", 256)
        Dim answer = Json(Post("ProcessGetClearTextToken", params))
        Assert.That(answer("accountDetails")("paymentAccountLast4").ToString(), [Is].EqualTo("0004"))
        Assert.That(CInt(answer("accountDetails")("expirationMonth")), [Is].EqualTo(2))
        Assert.That(answer("accountDetails")("nameOnAccount").ToString(), [Is].EqualTo("Jane Doe"))
        StringAssert.Contains(answer("token").ToString(), LoggedResponse("ProcessGetClearTextToken", params))
    End Sub

    ''' <summary>
    ''' The approved amount is not among the parameters; it is expected to equal the PreAuthAmount
    ''' setting.
    ''' </summary>
    <Test>
    Public Sub PreAuthByHostedPaymentsAccountId_AuthorizesConfiguredAmount()
        Dim params = Tokenize($"DEMO[$]120[$]5001[$]{AccountId()}[$]12 Main St[$]62701[$]USA[$]Jane Doe[$]0", 256)
        Dim answer = Json(Post("PreAuthByHostedPaymentsAccountId", params))
        Assert.That(CBool(answer("isSuccessful")), [Is].True)
        Assert.That(CDec(answer("amountDetails")("approvedTotalAmount")), [Is].EqualTo(CDec(Utils.GetConfigKey("PreAuthAmount", ""))))
        Assert.That(answer("token").ToString(), Does.StartWith("TK"))
        Assert.That(LogOf("PreAuthByHostedPaymentsAccountId", params), [Is].Not.Null)
    End Sub

    ''' <summary>
    ''' The token ID is the card token wrapped in "abcd" and "wxyz" and then encrypted. This is the
    ''' same wrapping that GetURLGroundPay strips for UpdateToken.
    ''' </summary>
    <Test>
    Public Sub UpdateToken_ChangesExpiryAndHolder()
        Dim tokenId = ProjectTools.Encrypt("abcd" & CardToken() & "wxyz", False)
        Dim params = Tokenize($"DEMO[$]120[$]{tokenId}[$]7[$]2030[$]J Doe[$]1 Elm St[$]10001", 256)
        Dim answer = Json(Post("UpdateToken", params))
        Assert.That(CInt(answer("accountDetails")("expirationYear")), [Is].EqualTo(2030))
        Assert.That(answer("accountDetails")("nameOnAccount").ToString(), [Is].EqualTo("J Doe"))
        Assert.That(LogOf("UpdateToken", params), [Is].Not.Null)
    End Sub

    ''' <summary>
    ''' The hosted URL for "getauthenticationkey" answers with a key, while "Charge" maps to no
    ''' hosted operation and gives an empty URL.
    ''' </summary>
    <Test>
    Public Sub CallGroundPayByURL_ReachesTheHostedOperation()
        Dim answer = GroundPayAPI.CallGroundPayByURL(GroundPayAPI.GetELROLIAGroundPayFunctionURL("getauthenticationkey"), Tokenize("DEMO[$]5001[$]0", 128))
        Assert.That(Json(answer)("authenticationKey"), [Is].Not.Null)
        Assert.That(GroundPayAPI.GetELROLIAGroundPayFunctionURL("Charge"), [Is].EqualTo(""))
    End Sub
End Class
