' Jobs 6, 7 and 9, and the owner lookup of the token job: GroundPayAPI against the stand-ins.
<TestFixture>
Public Class GatewayTests
    <Test>
    Public Sub ProcessClearTextCharge_ChargesTheToken()
        Dim answer = Json(GroundPayAPI.ProcessClearTextCharge("DEMO", "120", "120", CardToken(), 25.5D, "12 Main St", "62701", "Jane Doe"))
        Assert.That(CBool(answer("isSuccessful")), [Is].True)
        Assert.That(CDec(answer("amountDetails")("approvedTotalAmount")), [Is].EqualTo(25.5D))
    End Sub

    <Test>
    Public Sub PreAuth_AuthorizesAmountOnToken()
        Dim result = GroundPayAPI.PreAuth("DEMO", "120", "5001", CardToken(), 10D, "12 Main St", "62701", "US", "Jane Doe")
        Assert.That(result.isSuccessful, [Is].True)
        Assert.That(result.amountDetails.approvedTotalAmount, [Is].EqualTo(10.0F))
        Assert.That(result.accountDetails.paymentAccountLast4, [Is].EqualTo("1111"))
        ' Trip 5003 has no owner, so the default gateway list is used.
        Assert.That(GroundPayAPI.PreAuth("DEMO", "120", "5003", CardToken(), 10D, "12 Main St", "62701", "US", "Jane Doe").isSuccessful, [Is].True)
    End Sub

    <Test>
    Public Sub PreAuth_OwnerWithWrongGatewayPassword_ReturnsNothing()
        ' Trip 5002 belongs to owner 2, whose VeriSignList2 holds a stale password.
        Assert.That(GroundPayAPI.PreAuth("DEMO", "121", "5002", CardToken(), 10D, "", "", "CA", "Marc Roy"), [Is].Null)
    End Sub

    <Test>
    Public Sub GetTokenByhostedPaymentsAccountId_SendsOwnerOfTheTrip()
        Dim account = AccountId()
        ' Owner 2's credentials are refused, so the call through trip 5002 fails, while type 1
        ' skips the lookup and sends owner 0.
        Assert.That(GroundPayAPI.GetTokenByhostedPaymentsAccountId(Tokenize($"DEMO[$]5002[$]{account}", 128)), [Is].EqualTo(""))
        Assert.That(GroundPayAPI.GetTokenByhostedPaymentsAccountId(Tokenize($"DEMO[$]5002[$]{account}", 128), "", 1), Does.Contain(account))
    End Sub

    <Test>
    Public Sub AccountsReceivable_UpdateStatusRetiresTheRow()
        Dim row = GroundPayAPI.GetGroundPayAccountsReceivablebyTripID(5001, Demo())
        Assert.That(row.CustFullName, [Is].EqualTo("ACME:EAST"))
        Assert.That(row.IsArchived, [Is].EqualTo(1))
        Assert.That(row.GroundPayAmountPaid, [Is].EqualTo(150D))
        GroundPayAPI.UpdateGroundPayStatus(5001, row.GroupInvoiceNum, row.GroundPayUUID, Demo())
        Assert.That(GroundPayAPI.GetGroundPayAccountsReceivablebyTripID(5001, Demo()), [Is].Null)
    End Sub
End Class
