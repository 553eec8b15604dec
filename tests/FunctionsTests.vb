' Jobs 18-21: Functions, its WebForms helpers, Utils and the encryption.
Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

<TestFixture>
Public Class FunctionsTests
    ''' <summary>
    ''' DEMO resolves to a connection string on the lcmain catalog that passes the connection check.
    ''' An unknown customer code, or one with no database, yields an empty string.
    ''' </summary>
    <Test>
    Public Sub ConnectionByCustomerCode_ChecksAndFallsOver()
        Dim demo = Functions.GetConnectStringByCustCode("DEMO")
        Assert.That(demo, Does.Contain("Initial Catalog=lcmain"))
        Assert.That(Functions.CheckDatabaseConnection(demo), [Is].True)
        ' FAILOVER's first server port has nothing listening; its primary is the stand-in.
        Assert.That(Functions.GetConnectStringByCustCode("FAILOVER"), Does.StartWith("Data Source=127.0.0.1,14330;"))
        ' FAILOVER2's primary is its first server; its secondary is the stand-in.
        Assert.That(Functions.GetConnectStringByCustCode("FAILOVER2"), Does.StartWith("Data Source=127.0.0.1,14330;"))
        Assert.That(Functions.GetConnectStringByCustCode("NOSUCH"), [Is].EqualTo(""))
        Assert.That(Functions.GetConnectStringByCustCode("NODB"), [Is].EqualTo(""))
    End Sub

    ''' <summary>
    ''' The company name is looked up by customer code alone. Address, phone and policy are looked
    ''' up by customer ID on a connection, and the info comes back keyed by field name.
    ''' </summary>
    <Test>
    Public Sub CompanyInfoAndPolicy()
        Assert.That(Functions.GetCompanyName("DEMO"), [Is].EqualTo("Demo Livery"))
        Assert.That(Functions.GetCompanyName("FAILOVER"), [Is].EqualTo("Failover Cars"))
        Dim info = Functions.GetCompanyInfo("120", Demo(), "en")
        Assert.That(info("Address"), [Is].EqualTo("12 Depot Rd"))
        Assert.That(info("Phone"), [Is].EqualTo("555-0199"))
        Assert.That(Functions.GetCompanyPolicy("120", Demo()), [Is].EqualTo("Cancel 24 hours ahead. No smoking. Thank you."))
        Assert.That(Functions.GetCompanyNameByCustomerID(Demo(), 120), [Is].EqualTo("Acme Travel"))
    End Sub

    ''' <summary>
    ''' Preferences are looked up by a section name such as "DefaultSystem!!!GroundPayInfo" plus an
    ''' item name. A missing item returns the default passed as the last argument.
    ''' </summary>
    <Test>
    Public Sub UserPreferencesAndOptions()
        Dim conn = Demo()
        Assert.That(Functions.GetUserPreference("DefaultSystem!!!GroundPayInfo", "URLToken", conn), [Is].EqualTo("/api/token/card/clearText/create"))
        Assert.That(Functions.GetUserPreference("DefaultSystem!!!GroundPayInfo", "Missing", conn, "dflt"), [Is].EqualTo("dflt"))
        Assert.That(Functions.GetURLGroundPay("Charge", conn), [Is].EqualTo("/api/transaction/card/token/charge"))
        ' For UpdateToken, the token argument loses its first four and last four characters, so
        ' "abcdTOKENwxyz" puts "TOKEN" into the path. A value as short as "short" gives an empty
        ' URL.
        Assert.That(Functions.GetURLGroundPay("UpdateToken", "", "abcdTOKENwxyz"), [Is].EqualTo("/api/token/TOKEN/update"))
        Assert.That(Functions.GetURLGroundPay("UpdateToken", "", "short"), [Is].EqualTo(""))
        Assert.That(Functions.GetExprireInHour(conn), [Is].EqualTo(48))
        Assert.That(Functions.GetHideCaptcha(conn), [Is].EqualTo("0"))
        Assert.That(Functions.GetEnforceEnteringStreetAddressAndZIP(conn), [Is].True)
        Assert.That(Functions.GetDefaultCountry(conn), [Is].EqualTo("USA"))
        Assert.That(Functions.IsFullSteamCA(conn), [Is].False)
        Assert.That(Functions.IsMilitaryTime(conn), [Is].EqualTo(1))
        Assert.That(Functions.GetILiveryWebServiceURL("DEMO", conn), [Is].EqualTo("http://127.0.0.1:8080/ilivery"))
        ' GetGroundPayInfo fills its four ByRef strings for owner "2". That owner's password is
        ' "old-pass", the one the gateway tests expect to be refused.
        Dim user = "", pass = "", merchant = "", host = ""
        Functions.GetGroundPayInfo(conn, "2", user, pass, merchant, host)
        Assert.That({user, pass, merchant, host}, [Is].EqualTo({"stub-user", "old-pass", "stub-merchant", "http://127.0.0.1:5081"}))
    End Sub

    ''' <summary>
    ''' Trip 5002 and customer 121 both belong to owner "2". An unknown trip such as 9999 gives "0",
    ''' not an empty string.
    ''' </summary>
    <Test>
    Public Sub OwnerIDs()
        Assert.That(Functions.GetOwnerIDByTripID(Demo(), 5002), [Is].EqualTo("2"))
        Assert.That(Functions.GetOwnerIDByTripID(Demo(), 9999), [Is].EqualTo("0"))
        Assert.That(Functions.GetOwnerIDByCustomerID(Demo(), 121), [Is].EqualTo("2"))
    End Sub

    ''' <summary>
    ''' The category is a fresh GUID, so the count of one is not disturbed by rows left from earlier
    ''' runs. The check also requires DateTimeStamp to be filled in, although the test never sets
    ''' it.
    ''' </summary>
    <Test>
    Public Sub EventLogs()
        Dim conn = Demo(), category = Guid.NewGuid().ToString("N")
        Assert.That(Functions.InsertCustEventLog(New CustEventLog With {.OperatorID = "T", .CustomerID = 140, .Category = category, .FromData = "a", .ToData = "b"}, conn), [Is].EqualTo(1))
        Assert.That(Functions.InsertEventLogMaintenance(New CustEventLog With {.OperatorID = "T", .Category = "C", .FromData = "a", .ToData = "b", .Title = "Maint140"}, conn), [Is].EqualTo(1))
        Functions.InsertEventLog(New EventLog("T", "5001", "Trip140", "a", "b"), conn)
        Assert.That(Functions.ExecuteScalarQuery($"select count(*) from CustEventLog where Category = '{category}' and DateTimeStamp is not null", conn), [Is].EqualTo("1"))
        Assert.That(Functions.ExecuteScalarQuery("select ToData from EventLogMaintenance where Title = 'Maint140'", conn), [Is].EqualTo("b"))
        Assert.That(Functions.ExecuteScalarQuery("select TripID from EventLog where Category = 'Trip140'", conn), [Is].EqualTo("5001"))
    End Sub

    ''' <summary>
    ''' The order ID is the prefix, a "Z", twelve digits and then letters or digits up to the
    ''' requested length. For example, length 32 with prefix "123" gives 3+1+12+16 characters.
    ''' Length 5 with prefix "123456" still keeps the prefix, the "Z" and all twelve digits.
    ''' </summary>
    <Test>
    Public Sub OrderIDsAndCardFormatting()
        Assert.That(Functions.GenerateOrderID(32, "123"), Does.Match("^123Z\d{12}[0-9A-Z]{16}$"))
        Assert.That(Functions.GenerateOrderID(5, "123456"), Does.Match("^123456Z\d{12}$"))
        ' Masking trims spaces and takes a count of X's. A count of 3 gives "4111XXX1111"; 3 with
        ' -1 gives eleven X's and the last five digits; 2 with 2 gives "XX11111"; and 4 returns
        ' the number unchanged. RemoveCardSpaces drops spaces but keeps hyphens.
        Assert.That(Functions.FormatCreditCardNumber(" 4111111111111111 ", 3), [Is].EqualTo("4111XXX1111"))
        Assert.That(Functions.FormatCreditCardNumber("4111111111111111", 3, -1), [Is].EqualTo("XXXXXXXXXXX11111"))
        Assert.That(Functions.FormatCreditCardNumber("4111111111111111", 2, 2), [Is].EqualTo("XX11111"))
        Assert.That(Functions.FormatCreditCardNumber("4111111111111111", 4), [Is].EqualTo("4111111111111111"))
        Assert.That(Functions.RemoveCardSpaces("4111 1111-1111"), [Is].EqualTo("41111111-1111"))
    End Sub

    ''' <summary>
    ''' The country list holds Canada and United States in that order, with "CA" selected. The month
    ''' list has 13 items with value "12" at index 12, and the year list has 32 with the current
    ''' year at index 1. Both lists therefore start with one item ahead of the real values.
    ''' </summary>
    <Test>
    Public Sub WebFormsHelpers()
        Dim countries As New DropDownList()
        Functions.LoadCountryList(Demo(), countries, "CA", 1)
        Assert.That(countries.Items.Cast(Of ListItem).Select(Function(i) i.Text), [Is].EqualTo({"Canada", "United States"}))
        Assert.That(countries.SelectedValue, [Is].EqualTo("CA"))
        Dim months As New DropDownList()
        Assert.That(Functions.LoadDataExpirationMonth(months), [Is].True)
        Assert.That(months.Items.Count, [Is].EqualTo(13))
        Assert.That(months.Items(12).Value, [Is].EqualTo("12"))
        Dim years As New DropDownList()
        Functions.LoadDataExpirationYear(years)
        Assert.That(years.Items.Count, [Is].EqualTo(32))
        Assert.That(years.Items(1).Text, [Is].EqualTo(Date.Now.Year.ToString()))
        Dim saveAs As New DropDownList()
        ' The save-as list starts with an empty entry ahead of Personal and Business, and the
        ' passed "Business" becomes the selection.
        Functions.GetCardTypeSaveAs(Demo(), saveAs, "Business")
        Assert.That(saveAs.Items.Cast(Of ListItem).Select(Function(i) i.Text), [Is].EqualTo({"", "Personal", "Business"}))
        Assert.That(saveAs.SelectedValue, [Is].EqualTo("Business"))
        ' Outside a web host, Mono's System.Web replaces the domain's configuration once a style
        ' is set, so the label is styled in a domain of its own.
        Dim web = AppDomain.CreateDomain("web", Nothing, AppDomain.CurrentDomain.SetupInformation)
        web.DoCallBack(AddressOf StyleVersionLabel)
        ' The expected label text is the site version, and its style centres the text.
        Assert.That(web.GetData("label"), [Is].EqualTo(BuildInfo.SiteVersion & "|center"))
        AppDomain.Unload(web)
    End Sub

    ''' <summary>
    ''' Runs inside the separate domain. The control stays there, and only one string, the text and
    ''' the alignment joined by "|", goes back through SetData.
    ''' </summary>
    Private Shared Sub StyleVersionLabel()
        Dim label As New HtmlGenericControl("div")
        Functions.SetVersionLable(label)
        AppDomain.CurrentDomain.SetData("label", label.InnerText & "|" & label.Style("text-align"))
    End Sub

    ''' <summary>
    ''' The hashing key is "jane", and the data holds an apostrophe and a "[!]" separator that must
    ''' both survive the round trip. HideCardNumber keeps the full length with eight X's, unlike
    ''' FormatCreditCardNumber. An invoice account passes through unmasked.
    ''' </summary>
    <Test>
    Public Sub UtilsCardsAndKeys()
        Dim hashed = Utils.HashData("jane", "a'b[!]4111")
        Assert.That(hashed, [Is].Not.EqualTo("a'b[!]4111"))
        Assert.That(Utils.UnHashData("jane", hashed), [Is].EqualTo("a'b[!]4111"))
        Assert.That(Utils.HideCardNumber("4111111111111111", 3), [Is].EqualTo("4111XXXXXXXX1111"))
        Assert.That(Utils.HideCardNumberForLiveryCoachCer("ACCT-778899", Enum_Payment_Method.Invoice), [Is].EqualTo("ACCT-778899"))
        Assert.That(Utils.GetPaymentMethodByCardType(6), [Is].EqualTo(CInt(Enum_Payment_Method.Discover)))
        Assert.That(Utils.GetPaymentMethodByCardType(10), [Is].EqualTo(0))
        Assert.That(Utils.GetCardNameByCardType(1), [Is].EqualTo("American Express"))
        ' GetCardInfo splits on "[[!]]": field 3 is the card number, masked to "5500XXX0004", and
        ' field 9 is the country. Card type 10 maps to no payment method and gives 0.
        Dim card = Utils.GetCardInfo("0[[!]]1[[!]]2[[!]]5500000000000004[[!]]Ann[[!]]2[[!]]01/2028[[!]]1 St[[!]]11111[[!]]US")
        Assert.That(card.CustomerAcct, [Is].EqualTo("5500XXX0004"))
        Assert.That(card.GroundPay_CountryCode, [Is].EqualTo("US"))
        Assert.That(Utils.GetActionKey(), [Is].EqualTo(2))
        Assert.That(Utils.GetDataSiteKey(), [Is].EqualTo(ConfigurationManager.AppSettings("DataSiteKey")))
        Assert.That(Utils.IsCaptchaEnabled(), [Is].False)
        Assert.That(Utils.GetConfigKey("NoSuchKey", "dflt"), [Is].EqualTo("dflt"))
    End Sub

    ''' <summary>
    ''' Each cipher must decrypt what it encrypted. A string tokenized with a 256-bit key and the
    ''' passphrase "other key" decrypts when that passphrase is passed back, and tokens made without
    ''' a passphrase are decrypted with an empty one.
    ''' </summary>
    <Test>
    Public Sub Encryption_RoundTripsAndReadsTokenizedParams()
        Assert.That(LCDecrypt.Decrypt(LCDecrypt.Encrypt("4111111111111111")), [Is].EqualTo("4111111111111111"))
        Dim secret = ProjectTools.Encrypt("{""token"":""TK1""}", False)
        Assert.That(secret, [Is].Not.EqualTo("{""token"":""TK1""}"))
        Assert.That(ProjectTools.Decrypt(secret, False), [Is].EqualTo("{""token"":""TK1""}"))
        Assert.That(ProjectTools.DecryptParamsDataByAES(Tokenize("DEMO[$]5001[$]0", 128), "", True), [Is].EqualTo("DEMO[$]5001[$]0"))
        Assert.That(ProjectTools.DecryptParamsDataByAES256(Tokenize("A[$]B", 256), "", True), [Is].EqualTo("A[$]B"))
        Dim ownKey = Tokenize("A[$]B", 256, "other key")
        Assert.That(ProjectTools.DecryptParamsDataByAES256(ownKey, "other key", True), [Is].EqualTo("A[$]B"))
        ' Feeding a 128-bit token to the 256-bit decryptor may throw, which is swallowed, or it
        ' may return other text. In either case the result must differ from the clear text, and
        ' wrongSize stays empty when it throws.
        Dim wrongSize = ""
        Try
            wrongSize = ProjectTools.DecryptParamsDataByAES256(Tokenize("A[$]B", 128), "", True)
        Catch ex As Exception
        End Try
        Assert.That(wrongSize, [Is].Not.EqualTo("A[$]B"))
    End Sub
End Class
