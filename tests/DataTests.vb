' Jobs 10-17: the data services on the SQL Server stand-in.
<TestFixture>
Public Class DataTests
    Private Shared Function Scalar(sql As String) As String
        Return Functions.ExecuteScalarQuery(sql, Demo())
    End Function

    ''' <summary>
    ''' Customer 120 reads back with its email and city, and its contact name can also be fetched by
    ''' numeric ID. Customer 121's name comes back as two lines joined by vbCrLf. An unknown ID such
    ''' as 999 yields Nothing rather than an empty record.
    ''' </summary>
    <Test>
    Public Sub CustomerService_ReadsCustomer()
        Dim cust = CustomerService.GetCustomerByID("120", Demo())
        Assert.That(cust.Email, [Is].EqualTo("jane@example.test"))
        Assert.That(cust.City, [Is].EqualTo("Springfield"))
        Assert.That(CustomerService.GetContactNameByCustomerID(120, Demo()), [Is].EqualTo("Jane Doe"))
        Assert.That(CustomerService.GetNameByCustomerID("121", Demo()), [Is].EqualTo("Marc" & vbCrLf & "Roy"))
        Assert.That(CustomerService.GetCustomerByID("999", Demo()), [Is].Null)
    End Sub

    ''' <summary>
    ''' Adds a card for customer 130 under token TOKEN-130 and reads it back by customer and by
    ''' company. The stored account keeps the first four digits, three X's and the last four, so
    ''' "4111111111111111" becomes "4111XXX1111".
    ''' </summary>
    <Test>
    Public Sub CustAcctHistService_AddUpdateAndReadBack()
        Assert.That(CustAcctHistService.AutoApplyGroundPayDateSubmittedTimestampToCustAcctHist(Demo()), [Is].True)
        CustAcctHistService.AddAcctHist("5001", "130", Demo(), "Tom Card", "4111111111111111", #1/31/2029#, "1 Elm", "10001", 3, "TOKEN-130", #12/30/2026#, "", "Comp130", "US", "Personal", True)
        Dim added = CustAcctHistService.GetCustAcctHist("130", "TOKEN-130", Demo())
        Assert.That(added.CustomerAcct, [Is].EqualTo("4111XXX1111"))
        Assert.That(CustAcctHistService.GetCustAcctHistByCompany("Comp130", "TOKEN-130", Demo()).AcctHistKey, [Is].EqualTo(added.AcctHistKey))
        Assert.That(CustAcctHistService.GetCustAcctHist("130", "4111XXX1111", Demo()), [Is].Null, "the token is matched on the decrypted data")
        ' The update is addressed by the AcctHistKey taken from the earlier read, not by customer.
        ' The readback goes through the key lookup and checks the new name and ZIP.
        CustAcctHistService.UpdateAcctHist(added.AcctHistKey, Demo(), "Tom B Card", #2/28/2030#, "2 Elm", "10002", "US", "Business", True, "130")
        Dim updated = CustAcctHistService.GetCustAcctHistbyAcctHistKey(added.AcctHistKey, Demo())
        Assert.That(updated.AcctName, [Is].EqualTo("Tom B Card"))
        Assert.That(updated.Card_zip, [Is].EqualTo("10002"))
        ' The add and the update together are expected to leave exactly two CustEventLog rows for
        ' customer 130. Any other write to that customer's log in this fixture would change the
        ' count.
        Assert.That(Scalar("select count(*) from CustEventLog where CustomerID = 130"), [Is].EqualTo("2"))
    End Sub

    ''' <summary>
    ''' The web booking string is stored hashed with the customer ID as key, so it is written
    ''' through Utils.HashData and read through GetStringCardInfoFromWebDefaultBooking. Its fields
    ''' are split on "[!]". The save overwrites the name at index 3, the expiry at 7, the save-as
    ''' type at 13 and the country at 15.
    ''' </summary>
    <Test>
    Public Sub CustAcctHistService_SavesDefaultWebBookingCard()
        Dim fields = "A[!]B[!]Visa[!]Old Name[!]4111111111111111[!]5[!]6[!]01/2027[!]1 Old St[!]11111[!]10[!]11[!]12[!]Personal[!]14[!]CA"
        CustAcctHistService.UpdateDefaultWebBookingInfo(121, Utils.HashData("121", fields), Demo())
        CustAcctHistService.SaveCardInfoFromWebDefaultBooking(Demo(), "3", "New Name", #3/1/2027#, "9 Oak", "60601", "US", "Business", True, "121")
        Dim saved = Utils.GetStringCardInfoFromWebDefaultBooking("121", Demo()).Split({"[!]"}, StringSplitOptions.None)
        Assert.That(saved(3), [Is].EqualTo("New Name"))
        ' The expiry date of 1 March 2027 is stored as month and year only, "03/2027".
        Assert.That(saved(7), [Is].EqualTo("03/2027"))
        Assert.That(saved(13), [Is].EqualTo("Business"))
        Assert.That(saved(15), [Is].EqualTo("US"))
        ' A string of 12 fields gets the card fields too, and the country code at index 15.
        CustAcctHistService.UpdateDefaultWebBookingInfo(121, Utils.HashData("121", "A[!]B[!]Visa[!]Old Name[!]4[!]5[!]6[!]01/2027[!]1 Old St[!]11111[!]10[!]11"), Demo())
        CustAcctHistService.SaveCardInfoFromWebDefaultBooking(Demo(), "3", "New Name", #3/1/2027#, "9 Oak", "60601", "CA", "Business", True, "121")
        saved = Utils.GetStringCardInfoFromWebDefaultBooking("121", Demo()).Split({"[!]"}, StringSplitOptions.None)
        Assert.That({saved(3), saved(13), saved(15)}, [Is].EqualTo({"New Name", "Business", "CA"}))
    End Sub

    ''' <summary>
    ''' For trip 5001 of customer 120, the card record carries the billing account "ACME" as its
    ''' CustomerAcct and ZIP 62701.
    ''' </summary>
    <Test>
    Public Sub CustAcctHistService_CardInfoForTrip()
        Dim card = CustAcctHistService.GetCardInfoByTripID("120", "5001", Demo())
        Assert.That(card.CustomerAcct, [Is].EqualTo("ACME"))
        Assert.That(card.Card_zip, [Is].EqualTo("62701"))
    End Sub

    ''' <summary>
    ''' Adding the holder for account ACME with group EAST also writes the card name into that
    ''' AccountGroup row. The card is masked the same way as customer cards, so "5500000000000004"
    ''' becomes "5500XXX0004". The add and the update are expected to leave two EventLogMaintenance
    ''' rows between them whose titles end in "Credit Card Holder".
    ''' </summary>
    <Test>
    Public Sub CreditCardHolderUsedForBillingAccountService_AddUpdateAndReadBack()
        CreditCardHolderUsedForBillingAccountService.AddCreditCardHolderUsedForBillingAccount("ACME", Demo(), "Acme Card", "5500000000000004", #6/30/2029#, "7 Corp Rd", "60602", 2, "TOKEN-ACME", #12/30/2026#, "INV-1", "US", "Corporate", 0, "EAST")
        Dim added = CreditCardHolderUsedForBillingAccountService.GetCreditCardHolderUsedForBillingAccount("ACME", "TOKEN-ACME", Demo())
        Assert.That(added.CustomerAcct, [Is].EqualTo("5500XXX0004"))
        Assert.That(Scalar("select CreditCardName from AccountGroup where AccountGroup = 'EAST'"), [Is].EqualTo("Acme Card"))
        CreditCardHolderUsedForBillingAccountService.UpdateCreditCardHolderUsedForBillingAccount("ACME", Demo(), "Acme Card 2", #7/31/2030#, "8 Corp Rd", "60603", "TOKEN-ACME", "US", "Corporate")
        Dim updated = CreditCardHolderUsedForBillingAccountService.GetCreditCardHolderUsedForBillingAccount("ACME", "TOKEN-ACME", Demo())
        Assert.That(updated.AcctName, [Is].EqualTo("Acme Card 2"))
        Assert.That(Scalar("select count(*) from EventLogMaintenance where Title like '%Credit Card Holder'"), [Is].EqualTo("2"))
    End Sub

    ''' <summary>
    ''' The down payment update answers 1 for a valid expiry month "08" and 0 for month "13". The
    ''' rejected call leaves the trip's auth code AUTH1 and amount 80 in place.
    ''' </summary>
    <Test>
    Public Sub ResdetaillineService_UpdatesAndReadsTrip()
        ResdetaillineService.UpdateCCInfo("5002", "Marc Roy", "5500XXX0004", #8/31/2029#, "3 Rue", "H2X", 2, Demo(), "Business")
        Assert.That(ResdetaillineService.UpdateDownPaymentInfo(Demo(), 5002, "AUTH1", "PN1", 2, "5500XXX0004", 80D, "2029", "08"), [Is].EqualTo(1))
        Assert.That(ResdetaillineService.UpdateDownPaymentInfo(Demo(), 5002, "AUTH2", "PN2", 2, "5500XXX0004", 90D, "2029", "13"), [Is].EqualTo(0))
        ' A null holder name makes UpdateCCInfo raise a SqlException, and the name written by the
        ' first call stays on the trip.
        Assert.Throws(Of SqlClient.SqlException)(Sub() ResdetaillineService.UpdateCCInfo("5002", Nothing, "5500XXX0004", #8/31/2029#, "3 Rue", "H2X", 2, Demo()))
        Dim trip = ResdetaillineService.GetTripByID(5002, Demo())
        Assert.That(trip.AcctName, [Is].EqualTo("Marc Roy"))
        Assert.That(trip.Card_Auth_Cd, [Is].EqualTo("AUTH1"))
        Assert.That(trip.Down_Pay_Rec, [Is].EqualTo(80D))
        ' The pick-up value is read back with its time of day, 2:00 PM, not only the date.
        Assert.That(trip.PickUpDate, [Is].EqualTo(#1/5/2027 2:00:00 PM#))
    End Sub

    ''' <summary>
    ''' The country code and the token are written and read per trip. The encrypted card data is
    ''' checked two ways: it must differ from the clear number, and it must equal it once decrypted.
    ''' </summary>
    <Test>
    Public Sub ResdetailExtensionService_WritesAndReadsTripExtension()
        ResdetailExtensionService.UpdateGroundPayCountryCodeByTripID("CA", "5002", Demo())
        Assert.That(ResdetailExtensionService.GetGroundPayCountryCodeByTripID("5002", Demo()), [Is].EqualTo("CA"))
        ResdetailExtensionService.UpdateGroundPay_CCTokenByTripID("5002", "TK-EXT", Demo())
        Assert.That(Scalar("select GroundPay_CCToken from ResdetailExtension where TripID = 5002"), [Is].EqualTo("TK-EXT"))
        ResdetailExtensionService.updateEncryptedCCDataResdetailExtensionbytripID("5002", "4111111111111111", "US", Demo())
        Assert.That(Scalar("select EncryptedCCData from ResdetailExtension where TripID = 5002"), [Is].Not.EqualTo("4111111111111111"))
        ' The raw batch opens the symmetric key and then decrypts, all in one string.
        ' SplitStatements cuts it at the ";" and ToSqlite turns convert(varchar(50), ...) into
        ' tds_varchar(...), so both statements run in order on one call.
        Assert.That(Scalar("open symmetric key CCENDE_KEY_01 decryption by certificate SelleLorCer; select convert(varchar(50), decryptbykey(EncryptedCCData)) from ResdetailExtension where TripID = 5002"), [Is].EqualTo("4111111111111111"))
        ' For trip 5001 the add-card-from-mail flag reads "1", and the GroundPay email is the same
        ' one customer 120 has.
        Assert.That(ResdetailExtensionService.GetAddCardFromMailbyTripID("5001", Demo()), [Is].EqualTo("1"))
        Assert.That(ResdetailExtensionService.GetGroundPayEmail("5001", Demo()), [Is].EqualTo("jane@example.test"))
    End Sub

    ''' <summary>
    ''' Invoice INV-1 reports manual flag 1, group EAST and the billing email. UpdateiDataCustomer
    ''' then stamps TimestampGet on exactly one GroundPayRequest row for that invoice.
    ''' </summary>
    <Test>
    Public Sub ResdetailExtensionService_ReadsInvoiceRequests()
        Assert.That(ResdetailExtensionService.GetiManual("INV-1", Demo()), [Is].EqualTo(1))
        Assert.That(ResdetailExtensionService.GetAccountGroup("INV-1", Demo()), [Is].EqualTo("EAST"))
        Assert.That(ResdetailExtensionService.GetGroundPayEmailByInvoidRequest("INV-1", Demo()), [Is].EqualTo("billing@acme.test"))
        Dim sent As Date
        ' INV-0 lies in the archive with a negative trip ID, which reads as 4.
        Assert.That(ResdetailExtensionService.CheckiDataCustomerReq("INV-0", Demo(), sent), [Is].EqualTo(4))
        ' The ByRef argument receives the time at which the archived request was sent.
        Assert.That(sent, [Is].EqualTo(#10/1/2026 10:00:00 AM#))
        ResdetailExtensionService.UpdateiDataCustomer("INV-1", Demo())
        Assert.That(Scalar("select count(*) from GroundPayRequest where InvoiceNumReq = 'INV-1' and TimestampGet is not null"), [Is].EqualTo("1"))
    End Sub

    ''' <summary>
    ''' InsertDeposit reports one row written. The amount 42.75 is read back through CDec to check
    ''' that the decimal value survives storage unchanged.
    ''' </summary>
    <Test>
    Public Sub DepositService_InsertsDeposit()
        Dim d As New Deposit With {.TripID = 5001, .PayMethod = 3, .Amount = 42.75D, .Description = "Deposit for trip", .PNRef = "PN9", .AuthCode = "A9", .Refunded = 0, .Customeracct = "4111XXX1111", .userid = "GroundPay", .transactionType = 1}
        Assert.That(DepositService.InsertDeposit(d, Demo()), [Is].EqualTo(1))
        Assert.That(Scalar("select Description from Deposits where PNRef = 'PN9'"), [Is].EqualTo("Deposit for trip"))
        Assert.That(CDec(Scalar("select Amount from Deposits where PNRef = 'PN9'")), [Is].EqualTo(42.75D))
    End Sub

    ''' <summary>
    ''' Trip 5001 maps to the Acme Travel request with its due date, and trip 1 has no request, so
    ''' it gives Nothing. Trip 5003's request has no due date, which leaves the nullable
    ''' invoiceInfo_dueDate empty.
    ''' </summary>
    <Test>
    Public Sub InvoiceRequestService_ReadsRequestOfTrip()
        Dim req = InvoiceRequestService.GetInvoiceRequestByTripID(5001, Demo())
        Assert.That(req.Customer_Company, [Is].EqualTo("Acme Travel"))
        Assert.That(req.Customer_Email, [Is].EqualTo("billing@acme.test"))
        Assert.That(InvoiceRequestService.GetInvoiceRequestByTripID(1, Demo()), [Is].Null)
        Assert.That(req.invoiceInfo_dueDate, [Is].EqualTo(#1/15/2027#))
        Assert.That(InvoiceRequestService.GetInvoiceRequestByTripID(5003, Demo()).invoiceInfo_dueDate.HasValue, [Is].False)
    End Sub

    ''' <summary>
    ''' The second insert leaves Caption, LinkItem and OwnerID unset and is still expected to
    ''' succeed.
    ''' </summary>
    <Test>
    Public Sub TripBookProcessedHoldListService_Inserts()
        Dim item As New TripBookProcessedHoldList With {.Sequence = 1, .ProcessedKey = "PK1", .LogDate = #12/24/2026#, .Caption = "Held", .LinkItem = "link", .OwnerID = 0, .TripID = 5001}
        Assert.That(TripBookProcessedHoldListService.Insert(item, Demo()), [Is].True)
        Assert.That(Scalar("select Caption from TripBookProcessedHoldList where ProcessedKey = 'PK1'"), [Is].EqualTo("Held"))
        Assert.That(TripBookProcessedHoldListService.Insert(New TripBookProcessedHoldList With {.Sequence = 2, .ProcessedKey = "PK2", .LogDate = #12/24/2026#, .TripID = 5001}, Demo()), [Is].True)
    End Sub
End Class
