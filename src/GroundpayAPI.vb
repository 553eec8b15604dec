' Sends JSON payment requests (charges, pre-authorizations, card tokens, token updates and
' authentication keys) to the payment gateway, and reads and updates invoice payment status rows
' in the database. Most gateway methods resolve a connection string from a customer code and pick
' an owner ID. They then serialize an anonymous object with Newtonsoft.Json, get the endpoint from
' Functions.GetURLGroundPay, post it with Functions.SendRequestHTTPPost and read the whole
' response body. Request and response bodies reach the log only after ProjectTools.Encrypt.
' Failures are caught and logged, and the caller gets an empty string or Nothing instead of an
' exception. GetGroundPayAccountsReceivablebyTripID returns only rows that UpdateGroundPayStatus
' has not yet marked, so calling the update retires a row from later reads.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Public Class GroundPayAPI
    ''' <summary>
    ''' One logger, named after the declaring type through reflection, is shared by every method in
    ''' the class.
    ''' </summary>
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Charges a stored card token and returns the raw, unparsed response body, or an empty string
    ''' if anything throws.
    ''' </summary>
    Public Shared Function ProcessClearTextCharge(sCustCode As String, sCustomerID As String, sTripID As String, sToken As String, dAmount As Decimal, sStreet As String, sZip As String, sCardHolder As String) As String
        Dim result As String = ""
        Try
            Dim sConnect As String = Functions.GetConnectStringByCustCode(sCustCode)
            ' Owner ID stays "0" when the customer ID equals the trip ID (for example "120" and
            ' "120"); otherwise it is looked up from the trip.
            Dim sOwnerID As String = "0"
            If sCustomerID <> sTripID Then
                sOwnerID = Functions.GetOwnerIDByTripID(sConnect, sTripID)
            End If
            ' The request ID comes from Functions.GenerateOrderID(32, trip ID), partial
            ' authorization and store-and-forward are fixed to False, and the cardholder name
            ' travels as businessName in shippingInformation.
            Dim sPostData As String = JsonConvert.SerializeObject(New With {.token = sToken, .allowPartialAuthorization = False, .isStoreAndForward = False, .cardEntryContext = "WebMerchantEnteredPhoneOrder", .avsOptions = New With {.action = Utils.GetActionKey(), .codes = {"00"}}, .cvvOptions = New With {.action = Utils.GetActionKey(), .codes = {"00"}}, .totalAmount = dAmount, .customerID = sCustomerID, .requestID = Functions.GenerateOrderID(32, sTripID), .shippingInformation = New With {.address1 = sStreet, .zip = sZip, .businessName = sCardHolder}})
            Dim sURL As String = Functions.GetURLGroundPay("Charge", sConnect, "")
            log.Info("URL: " & sURL)
            ' The body carries the card token, so it is written to the log only in encrypted form.
            log.Info("sPostData: " & ProjectTools.Encrypt(sPostData, False))
            Dim response As WebResponse = Functions.SendRequestHTTPPost(sURL, sPostData, sConnect, sOwnerID)
            Using dataStream As Stream = response.GetResponseStream()
                Using reader As New StreamReader(dataStream)
                    result = reader.ReadToEnd()
                End Using
            End Using
            log.Info("resultStr: " & ProjectTools.Encrypt(result, False))
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Pre-authorizes an amount on a card token and returns the deserialized GroundpayResponse, or
    ''' Nothing when any step throws. Unlike the clear-text charge, the owner ID is always looked up
    ''' from the trip.
    ''' </summary>
    Public Shared Function PreAuth(sCustCode As String, sCustomerID As String, sTripID As String, sToken As String, dAmount As Decimal, sStreet As String, sZip As String, sCountryCode As String, sCardHolder As String) As GroundpayResponse 'Result of PreAuth
        Dim result As GroundpayResponse = Nothing
        Try
            Dim sConnect As String = Functions.GetConnectStringByCustCode(sCustCode)
            Dim sOwnerID As String = Functions.GetOwnerIDByTripID(sConnect, sTripID)
            ' Adds lodgingData, whose duration comes from config key PreAuthDuration (default
            ' "0"), plus autoVoidIfNotCapturedTimeInMinutes = 1 and a country inside
            ' shippingInformation.
            Dim sPostData As String = JsonConvert.SerializeObject(New With {.token = sToken, .lodgingData = New With {.duration = Utils.GetConfigKey("PreAuthDuration", "0"), .prestigiousPropertyCode = 0}, .allowPartialAuthorization = False, .isStoreAndForward = False, .cardEntryContext = "WebMerchantEnteredPhoneOrder", .avsOptions = New With {.action = Utils.GetActionKey(), .codes = {"00"}}, .cvvOptions = New With {.action = Utils.GetActionKey(), .codes = {"00"}}, .autoVoidIfNotCapturedTimeInMinutes = 1, .totalAmount = dAmount, .customerID = sCustomerID, .requestID = Functions.GenerateOrderID(32, sTripID), .shippingInformation = New With {.address1 = sStreet, .zip = sZip, .businessName = sCardHolder, .country = sCountryCode}})
            Dim sUrl As String = Functions.GetURLGroundPay("authorize", sConnect, "")
            log.Info("URL: " & sURL)
            log.Info("sPostData: " & ProjectTools.Encrypt(sPostData, False))

            Dim response As WebResponse = Functions.SendRequestHTTPPost(sUrl, sPostData, sConnect, sOwnerID)
            Dim resultStr As String = ""
            Using dataStream As Stream = response.GetResponseStream()
                Using reader As New StreamReader(dataStream)
                    resultStr = reader.ReadToEnd()
                End Using
            End Using
            log.Info("resultStr: " & ProjectTools.Encrypt(resultStr, False))
            ' The success path returns here; the result variable is only returned when the Try
            ' block failed, including when the body is not valid JSON for GroundpayResponse.
            Return JsonConvert.DeserializeObject(Of GroundpayResponse)(resultStr)
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Pre-authorizes against a hosted payments account ID instead of a token and asks for a token
    ''' back through returnToken. The owner ID comes from the caller (default 0) with no database
    ''' lookup.
    ''' </summary>
    Public Shared Function PreAuthByHostedPaymentsAccountId(sCustCode As String, sCustomerID As String, sTripID As String, hostedPaymentsAccountID As String, dAmount As Decimal, sStreet As String, sZip As String, sCountryCode As String, sCardHolder As String, Optional ownerID As Integer = 0) As GroundpayResponse 'Result of PreAuth
        Dim result As GroundpayResponse = Nothing
        Try
            Dim sConnect As String = Functions.GetConnectStringByCustCode(sCustCode)
            ' A trimmed "-1" customer or trip ID is replaced by 8888, and "USA" becomes "US". For
            ' example, customer " -1 " with country "USA" sends customerID 8888 and country "US".
            ' Because IIf returns Object, 8888 serializes as a number while other IDs stay
            ' strings.
            Dim sPostData As String = JsonConvert.SerializeObject(New With {.hostedPaymentsAccountID = hostedPaymentsAccountID, .lodgingData = New With {.duration = Utils.GetConfigKey("PreAuthDuration", "0"), .prestigiousPropertyCode = 0}, .allowPartialAuthorization = False, .isStoreAndForward = False, .cardEntryContext = "WebMerchantEnteredPhoneOrder", .avsOptions = New With {.action = Utils.GetActionKey(), .codes = {"00"}}, .cvvOptions = New With {.action = Utils.GetActionKey(), .codes = {"00"}}, .autoVoidIfNotCapturedTimeInMinutes = 1, .totalAmount = dAmount, .customerID = IIf(sCustomerID.Trim = "-1", 8888, sCustomerID), .requestID = Functions.GenerateOrderID(32, IIf(sTripID.Trim = "-1", 8888, sTripID)), .shippingInformation = New With {.address1 = sStreet, .zip = sZip, .businessName = sCardHolder, .country = IIf(sCountryCode = "USA", "US", sCountryCode)}, .returnToken = True})
            Dim sUrl As String = Functions.GetURLGroundPay("authorize", sConnect, "")
            log.Info("URL: " & sURL)
            log.Info("sPostData: " & ProjectTools.Encrypt(sPostData, False))

            Dim response As WebResponse = Functions.SendRequestHTTPPost(sUrl, sPostData, sConnect, ownerID)
            Dim resultStr As String = ""
            Using dataStream As Stream = response.GetResponseStream()
                Using reader As New StreamReader(dataStream)
                    resultStr = reader.ReadToEnd()
                End Using
            End Using
            log.Info("resultStr: " & ProjectTools.Encrypt(resultStr, False))
            Return JsonConvert.DeserializeObject(Of GroundpayResponse)(resultStr)
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends raw card number, CVV and expiry to be tokenized, with billing details taken from the
    ''' customer record. Returns the response re-serialized through JObject, or an empty string on
    ''' failure.
    ''' </summary>
    Public Shared Function GetClearTextToken(fCustCode As String, sCustomerId As String, fsCardHolder As String, fsCardNumber As String, fsExpDate As Date, fsCVV As String, fsStreet As String, fsZip As String, ownerID As String) As String
        Dim result As String = ""
        Dim jsonResp As String

        Try
            Dim fsEmail As String = ""
            Dim fsPhoneCountryCode As String = ""
            Dim fsCtry As String = ""

            Dim sConnect As String = Functions.GetConnectStringByCustCode(fCustCode)
            Dim cust As Customer = Nothing
            ' The fixed ID "999999999" builds an in-memory customer with placeholder values and
            ' skips all database lookups; country "US" and calling code "1" are set directly.
            If sCustomerId = "999999999" Then
                ' override info for TEST
                cust = New Customer()
                cust.First_Name = "DEV"
                cust.Last_Name = "ELROLIA"
                cust.Street = "100 Test Street"
                cust.City = "Testville"
                cust.State = "PA"
                cust.Zip = "12345"
                cust.Email = "devtest@mail.example"
                cust.Phone = "5555550100"
                fsEmail = "devtest@mail.example"
                fsCtry = "US"
                fsPhoneCountryCode = "1"
                'END override info for TEST
            Else
                ' A customer record is needed: when none is found, reading its fields while
                ' building the request below ends in the catch block and returns an empty string.
                cust = CustomerService.GetCustomerByID(sCustomerId, sConnect)
                Dim sCountry As String = ""
                If cust IsNot Nothing Then
                    fsEmail = Split(Utils.ObjectToString(cust.Email) & vbCrLf, vbCrLf)(0)
                    sCountry = Utils.ObjectToString(cust.Country)
                    ' A blank or "US" country is turned into "United States" so the lookups below
                    ' can match by country name.
                    If UCase(sCountry) = "US" Or sCountry = "" Then
                        sCountry = "United States"
                    End If
                End If
                ' Both lookups embed the country name as a literal after Utils.EscQuote; a country
                ' with no row yields an empty string through ObjectToString.
                fsCtry = Utils.ObjectToString(Functions.ExecuteScalarQuery($"select GroundPayCountry from Country where Name = '{Utils.EscQuote(sCountry)}' ", sConnect))
                fsPhoneCountryCode = Utils.ObjectToString(Functions.ExecuteScalarQuery($"select CallingCodes from CountryCallingCodes where CountryName = '{Utils.EscQuote(sCountry)}' ", sConnect))
                ' Strips the plus sign from the calling code, for example "+44" becomes "44".
                fsPhoneCountryCode = fsPhoneCountryCode.ToString().Replace("+", "")
            End If

            ' Street and zip prefer the customer record and fall back to the passed values. The
            ' customer street is used only when it is non-empty, and the zip only when it is
            ' non-empty and not "0". Expiry month and year are both taken from fsExpDate.
            Dim pojoData = New With {
                .clearTextCardData = New With {
                    .cardNumber = fsCardNumber,
                    .cvv = fsCVV,
                    .expirationMonth = Utils.ObjectToDate(fsExpDate).Month,
                    .expirationYear = Utils.ObjectToDate(fsExpDate).Year,
                    .billingInformation = New With {
                        .nameOnAccount = fsCardHolder,
                        .businessName = "",
                        .firstName = cust.First_Name,
                        .lastName = cust.Last_Name,
                        .middleName = "",
                        .address1 = IIf(cust.Street > "", cust.Street, fsStreet),
                        .address2 = cust.Address2,
                        .address3 = "",
                        .city = cust.City,
                        .state = cust.State,
                        .zip = IIf(cust.Zip > "" And cust.Zip <> "0", cust.Zip, fsZip),
                        .country = fsCtry,
                        .phone = cust.Phone,
                        .phoneCountryCode = fsPhoneCountryCode,
                        .email = fsEmail
                    }
                },
                .cardEntryContext = "WebMerchantEnteredPhoneOrder",
                .avsOptions = New With {
                    .action = Utils.GetActionKey(),
                    .codes = {"00"}
                },
                .cvvOptions = New With {
                    .action = Utils.GetActionKey(),
                    .codes = {"00"}
                },
                .performAccountVerification = True,
                .customerId = sCustomerId
            }

            Dim sPostData As String = Newtonsoft.Json.JsonConvert.SerializeObject(pojoData)

            Dim sURL As String = Functions.GetURLGroundPay("ClearTextToken", sConnect, "")
            log.Info("URL: " & sURL)
            log.Info("sPostData: " & ProjectTools.Encrypt(sPostData, False))

            ' The owner ID here is the caller's string, passed through unchanged.
            Dim response As WebResponse = Functions.SendRequestHTTPPost(sURL, sPostData, sConnect, ownerID)
            Using dataStream As Stream = response.GetResponseStream()
                ' open the stream using a StreamReader for easy access
                Using reader As New StreamReader(dataStream)
                    ' read the content fully up to the end
                    jsonResp = reader.ReadToEnd()

                    ' Parsing makes an invalid JSON body throw into the catch block, so the caller
                    ' gets an empty string rather than malformed text.
                    Dim json As JObject = JObject.Parse(jsonResp)
                    result = json.ToString()
                End Using
            End Using
            Return result
        Catch ex As Exception
            log.Error(ex.ToString())
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Decrypts TokenizedParams into "[$]"-separated fields: customer code, trip ID, hosted
    ''' payments account ID and customer ID. It then requests a token for that account and returns the
    ''' re-serialized JSON response, or an empty string on failure. When sConnection is empty, the
    ''' resolved connection string is written back through ByRef.
    ''' </summary>
    Public Shared Function GetTokenByhostedPaymentsAccountId(TokenizedParams As String, Optional ByRef sConnection As String = "", Optional type As Integer = 0) As String
        Dim result As String = ""
        Try
            Dim sPostData As String
            Dim param As String = ProjectTools.DecryptParamsDataByAES(TokenizedParams, "", True)
            ' Four extra separators keep indexes 0 to 3 in range for short input. For example,
            ' "ABC[$]55" splits into "ABC", "55" and then empty strings, so the account and customer
            ' ID fields become "".
            Dim listParams As String() = Split(param & "[$][$][$][$]", "[$]")
            If listParams.Length > 1 Then
                Dim sCustCode As String = listParams(0)
                Dim sTripID As String = listParams(1)
                Dim hostedPaymentsAccountId As String = listParams(2)
                Dim sCustomerID As String = listParams(3)
                If sConnection = "" Then
                    sConnection = Functions.GetConnectStringByCustCode(sCustCode)
                End If
                ' The owner ID sent is "0" unless type 0 with a trip other than "0" looks it up.
                Dim sOwnerID As String = 0
                If type = 0 And sTripID <> "0" Then
                    sOwnerID = Functions.GetOwnerIDByTripID(sConnection, sTripID)
                End If
                ' The body holds only the account ID unless the fourth field is non-empty, in
                ' which case it also carries customerID. For example, fields "ABC[$]55[$]H1[$]77"
                ' send hostedPaymentsAccountId "H1" and customerID "77".
                sPostData = (New JObject(New JProperty("hostedPaymentsAccountId", hostedPaymentsAccountId))).ToString()
                If sCustomerID > "" Then
                    sPostData = (New JObject(New JProperty("hostedPaymentsAccountId", hostedPaymentsAccountId), New JProperty("customerID", sCustomerID))).ToString()
                End If
                Dim sURL As String = Functions.GetURLGroundPay("Token", sConnection, "")
                log.Info("URL: " & sURL)
                log.Info("postData: " & ProjectTools.Encrypt(sPostData, False))

                Dim response As WebResponse = Functions.SendRequestHTTPPost(sURL, sPostData, sConnection, sOwnerID)
                Using dataStream As Stream = response.GetResponseStream()
                    ' open the stream using a StreamReader for easy access
                    Using reader As New StreamReader(dataStream)
                        ' read the content fully up to the end
                        Dim jsonResp As String = reader.ReadToEnd()

                        Dim json As JObject = JObject.Parse(jsonResp)
                        result = json.ToString()
                    End Using
                End Using
                ' The response is closed explicitly once its stream has been read.
                response.Close()
            End If
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Decrypts TokenizedParams into "[$]"-separated customer code, trip ID and type, then posts a
    ''' fixed performCaptcha request. It returns the re-serialized JSON response, or an empty string
    ''' on failure.
    ''' </summary>
    Public Shared Function GetAuthenticationKey(TokenizedParams As String, Optional sConnection As String = "") As String
        Dim result As String = ""
        Try

            Dim param As String = ProjectTools.DecryptParamsDataByAES(TokenizedParams, "", True)
            ' Input with only two fields has no type, which then reads as 0.
            Dim listParams As String() = Split(param, "[$]")
            If listParams.Length > 1 Then
                Dim sCustCode As String = listParams(0)
                Dim sTripID As String = listParams(1)
                Dim type As Integer = Utils.ObjectToInteger(If(listParams.Length > 2, listParams(2), ""))
                If sConnection = "" Then
                    sConnection = Functions.GetConnectStringByCustCode(sCustCode)
                End If
                Dim sOwnerID As String = 0
                ' The owner ID is looked up only for type 0 with a trip other than "0"; otherwise
                ' "0" is sent.
                If type = 0 And sTripID <> "0" Then
                    sOwnerID = Functions.GetOwnerIDByTripID(sConnection, sTripID)
                End If
                ' The body is a fixed literal with nothing sensitive, so only the URL is logged.
                Dim sPostData As String = "{""performCaptcha"": true}"

                Dim sURL As String = Functions.GetURLGroundPay("GetAuthenKey", sConnection, "")
                log.Info("URL: " & sURL)

                Dim response As WebResponse = Functions.SendRequestHTTPPost(sURL, sPostData, sConnection, sOwnerID)
                Using dataStream As Stream = response.GetResponseStream()
                    ' open the stream using a StreamReader for easy access
                    Using reader As New StreamReader(dataStream)
                        ' read the content fully up to the end
                        Dim jsonResp As String = reader.ReadToEnd()

                        Dim json As JObject = JObject.Parse(jsonResp)
                        result = json.ToString()
                    End Using
                End Using
                response.Close()
            End If
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates expiry and account holder details on an existing token and returns the raw response
    ''' body. The encrypted token ID is decrypted, trimmed and passed to GetURLGroundPay as the
    ''' third argument, with an empty connection string there. The owner ID is always "0".
    ''' </summary>
    Public Shared Function UpdateToken(sCustCode As String, sCustomerID As String, tokenID As String, expirationMonth As Integer, expirationYear As Integer, sNameOnCard As String, sCardStreet As String, sCardZip As String) As String
        Dim result As String = ""
        Try
            Dim sOwnerID As String = "0"
            Dim sConnect As String = Functions.GetConnectStringByCustCode(sCustCode)
            Dim sPostData As String = JsonConvert.SerializeObject(New With {.expirationMonth = expirationMonth, .expirationYear = expirationYear, .accountHolderInformation = New With {.nameOnAccount = sNameOnCard, .address1 = sCardStreet, .zip = sCardZip}})
            Dim sURL As String = Functions.GetURLGroundPay("UpdateToken", "", ProjectTools.Decrypt(tokenID, False).Trim())
            log.Info("URL: " & sURL)
            log.Info("sPostData: " & ProjectTools.Encrypt(sPostData, False))
            Dim response As WebResponse = Functions.SendRequestHTTPPost(sURL, sPostData, sConnect, sOwnerID)
            Using dataStream As Stream = response.GetResponseStream()
                Using reader As New StreamReader(dataStream)
                    result = reader.ReadToEnd()
                End Using
            End Using
            log.Info("resultStr: " & ProjectTools.Encrypt(result, False))
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Posts {"TokenizedParams": value} as JSON to the given URL with WebClient and returns the
    ''' response text. WebClient.UploadString throws on a non-success HTTP status, which is caught
    ''' here, so the caller gets an empty string.
    ''' </summary>
    Public Shared Function CallGroundPayByURL(sURL As String, sTokenizedParams As String) As String
        Dim result As String = ""
        Try
            Dim sPostData As String = JsonConvert.SerializeObject(New With {.TokenizedParams = sTokenizedParams})
            Using client = New WebClient()
                client.Headers.Add("Content-Type", "application/json")
                client.Headers.Add("Accept", "application/json")
                result = client.UploadString(sURL, sPostData)
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds a service operation URL from config key ELROLIAGroundPayHost, or a built-in host
    ''' when that key is empty. The type is matched case-insensitively, so "token" gives the host
    ''' plus "/GetTokenByhostedPaymentsAccountId". Unknown types return an empty string rather than
    ''' the bare host.
    ''' </summary>
    Public Shared Function GetELROLIAGroundPayFunctionURL(sType As String) As String
        Dim sGroundPayHost As String = Utils.GetConfigKey("ELROLIAGroundPayHost", "")
        If sGroundPayHost = "" Then
            sGroundPayHost = "https://payments.example/Groundpay.svc"
        End If

        Try
            Select Case UCase(sType)
                Case UCase("GetAuthenticationKey")
                    sGroundPayHost &= "/GetAuthenticationKey"
                Case UCase("PreAuthByHostedPaymentsAccountId")
                    sGroundPayHost &= "/PreAuthByHostedPaymentsAccountId"
                Case UCase("UpdateToken")
                    sGroundPayHost &= "/UpdateToken"
                Case UCase("ChargeByHostedPaymentsAccountId")
                    sGroundPayHost &= "/ChargeByHostedPaymentsAccountId"
                Case UCase("Token")
                    sGroundPayHost &= "/GetTokenByhostedPaymentsAccountId"
                Case UCase("ClearTextToken")
                    sGroundPayHost &= "/ProcessGetClearTextToken"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sGroundPayHost
    End Function

    ''' <summary>
    ''' Returns the first receivable row for the trip that is still pending, meaning its status is
    ''' null or 0 and TimestampGetStatus is null. It returns Nothing when no row exists or the query
    ''' fails. Subqueries against Grouped_InvoicesArchive add the name as
    ''' "CustomerAcct:Account_Group", the invoice date, and IsArchived, which is 1 only when an
    ''' archive row for the trip exists.
    ''' </summary>
    Public Shared Function GetGroundPayAccountsReceivablebyTripID(iTripID As Integer, sConnectString As String) As GroundPayAccountsReceivable
        Dim result As GroundPayAccountsReceivable = Nothing
        Try
            Dim sSql As String = "select distinct FirstTripID, CustomerAcct, GroupInvoiceNum, GroundPayUUID, GroundPayAmountPaid, TimestampSent, InvoiceID "
            sSql = $"{sSql} , (select top 1 CustomerAcct + ':' + Account_Group from Grouped_InvoicesArchive where TripID = GroundPayAccountsReceivable.FirstTripID) CustFullName "
            sSql = $"{sSql}  , (select top 1 InvoiceDate from Grouped_InvoicesArchive where TripID = GroundPayAccountsReceivable.FirstTripID) InvoiceDate "
            sSql = $"{sSql} , (case when isnull((select top 1 1 from Grouped_InvoicesArchive where TripID = GroundPayAccountsReceivable.FirstTripID), 0) = 1 then 1 else 0 end ) IsArchived "
            ' The trip ID is an Integer, so interpolating it can only insert digits and a sign.
            sSql = $"{sSql}  from GroundPayAccountsReceivable where isnull(GroundPayStatus,0) = 0 And TimestampGetStatus Is null and FirstTripID = {iTripID}"

            Using conn As New SqlConnection(sConnectString)
                conn.Open()

                Using command As New SqlCommand(sSql, conn)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        ' Only the first row is read even if several pending rows match.
                        If reader.Read() Then
                            result = New GroundPayAccountsReceivable()
                            result.FirstTripID = Utils.ObjectToInteger(reader("FirstTripID"))
                            result.CustomerAcct = Utils.ObjectToString(reader("CustomerAcct"))
                            result.GroupInvoiceNum = Utils.ObjectToString(reader("GroupInvoiceNum"))
                            result.GroundPayUUID = Utils.ObjectToString(reader("GroundPayUUID"))
                            result.GroundPayAmountPaid = Utils.ObjectToDec(reader("GroundPayAmountPaid"))
                            result.TimestampSent = Utils.ObjectToDate(reader("TimestampSent"))
                            result.InvoiceID = Utils.ObjectToString(reader("InvoiceID"))
                            result.CustFullName = Utils.ObjectToString(reader("CustFullName"))
                            result.InvoiceDate = Utils.ObjectToDate(reader("InvoiceDate"))
                            result.IsArchived = Utils.ObjectToInteger(reader("IsArchived"))


                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Marks the matching receivable rows done by setting GroundPayStatus to 1 and
    ''' TimestampGetStatus to the server time, which drops them from
    ''' GetGroundPayAccountsReceivablebyTripID. The row count is discarded and errors are only
    ''' logged.
    ''' </summary>
    Public Shared Sub UpdateGroundPayStatus(iTripID As Integer, sGroupInvoiceNum As String, sGroundpayUUID As String, sConnectString As String)
        Try
            Dim sSQL As String = "update GroundPayAccountsReceivable set GroundPayStatus = 1,TimestampGetStatus = getdate() where FirstTripID = @FirstTripID and GroupInvoiceNum = @GroupInvoiceNum and GroundPayUUID = @GroundPayUUID"
            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                Using command As New SqlCommand(sSql, connection)
                    command.Parameters.AddWithValue("@FirstTripID", iTripID)
                    ' Nothing is replaced by an empty string so each parameter carries a value; an
                    ' empty string then matches only rows whose column is an empty string.
                    command.Parameters.AddWithValue("@GroupInvoiceNum", If(sGroupInvoiceNum, ""))
                    command.Parameters.AddWithValue("@GroundPayUUID", If(sGroundpayUUID, ""))
                    command.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub
End Class
