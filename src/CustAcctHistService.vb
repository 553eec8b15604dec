' Stores, edits and reads customers' saved payment cards in CustAcctHist, updates card details on
' trips in ResDetailLine, and rewrites the card part of a customer's default web booking string.
' The write paths are AddAcctHist, UpdateAcctHist and UpdateCardInfoIntotrip. Each builds a
' CustAcctHist and clears the customer's other default cards first when the new one is marked
' default. It then calls a lower-level insert or update and writes an audit event only when rows
' changed. The update paths first read the current row, so the audit entry holds both the old and
' the new values. Reads and inserts that touch the encrypted card data open and close the
' symmetric key within the same SQL batch. Every method catches and logs its own exceptions, so
' callers get 0, False or Nothing instead of an exception.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices

Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Web.HttpContext
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Newtonsoft.Json


''' <summary>
''' Stateless class of shared methods. Every method opens its own SqlConnection, so calls do not
''' share a transaction, and a failure partway through a multi-step method leaves the earlier steps
''' committed.
''' </summary>
Public Class CustAcctHistService
    ''' <summary>
    ''' One logger for the whole class. Every Catch block writes the full exception text here and
    ''' does not rethrow it.
    ''' </summary>
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)


    ''' <summary>
    ''' Saves a new card row for a customer and, only when the insert reports affected rows, writes
    ''' an audit event. Errors are logged, not thrown, so the caller cannot tell whether the save
    ''' succeeded.
    ''' </summary>
    Public Shared Sub AddAcctHist(ByVal sTripID As String, ByVal sCustomerID As String, ByVal sConnectString As String, ByVal sAcctName As String, ByVal sCustomerAcct As String, ByVal card_ExpDt As DateTime, ByVal sCardStreet As String, ByVal sCardZip As String, ByVal iPaymentMethod As Integer, ByVal sCustomerAcctEN As String, ByVal PickUpDate As DateTime, ByVal sInvoiceNumReq As String, Optional sCompanyName As String = "", Optional ByVal sCountryCode As String = "", Optional ByVal sCardType As String = "", Optional ByVal sSetDefault As Boolean = False)
        Dim sCustacchist As CustAcctHist = Nothing
        Try
            sCustacchist = New CustAcctHist
            sCustacchist.CustomerID = sCustomerID

            ' The raw account number goes through Functions.FormatCreditCardNumber before it is
            ' stored. The encrypted copy is passed in separately as sCustomerAcctEN.
            sCustacchist.CustomerAcct = Functions.FormatCreditCardNumber(sCustomerAcct, iPaymentMethod, 0)
            sCustacchist.PayMethod = iPaymentMethod
            ' New rows always start with a usage count of 1 and no CVV. Lastuseddate is set to the
            ' trip's pickup date rather than the current time.
            sCustacchist.UsageCount = 1
            sCustacchist.AcctName = sAcctName
            sCustacchist.Card_ExpDt = card_ExpDt
            sCustacchist.Card_Street = sCardStreet
            sCustacchist.Card_zip = sCardZip
            sCustacchist.Card_type = sCardType
            sCustacchist.Card_Default = sSetDefault
            sCustacchist.Card_cvv = ""
            sCustacchist.GroundPay_CountryCode = sCountryCode
            sCustacchist.Lastuseddate = PickUpDate
            sCustacchist.EncryptedccData = sCustomerAcctEN
            sCustacchist.CompanyName = sCompanyName
            ' A non-empty invoice request number selects the email lookup by invoice. Otherwise
            ' the lookup goes by trip ID. The ">" string comparison is True for any non-empty
            ' value.
            If sInvoiceNumReq > "" Then
                sCustacchist.GroundPay_Email = ResdetailExtensionService.GetGroundPayEmailByInvoidRequest(sInvoiceNumReq, sConnectString)
            Else
                sCustacchist.GroundPay_Email = ResdetailExtensionService.GetGroundPayEmail(sTripID, sConnectString)
            End If


            ' This must run before InsertCustHist. removeDefaultCard sets setdefault to 0 on every
            ' row of the customer, so running it after the insert would also clear the new row's
            ' flag.
            If (CBool(sCustacchist.Card_Default)) Then
                Dim sGrCustAccthistKey As String = ""
                ' IsExistDefaultCard returns False for an empty ID or "0", so no clearing happens
                ' for those IDs. The key it returns through its ByRef argument is not used here.
                If IsExistDefaultCard(sConnectString, sCustacchist.CustomerID.ToString(), sGrCustAccthistKey) Then
                    removeDefaultCard(sConnectString, sCustacchist.CustomerID.ToString())
                End If
            End If

            ' InsertCustHist returns 0 on any failure. A failed insert therefore skips the audit
            ' entry without raising an error.
            If InsertCustHist(sCustacchist, sConnectString) > 0 Then
                ' The audit text is built from the already formatted CustomerAcct, which is passed
                ' through FormatCreditCardNumber a second time and given a literal "XXXXX" prefix.
                ' The fields are separated by ";;; " to match the other audit strings in this
                ' class.
                Dim sNewData As String = "AccountNumber=XXXXX" + Functions.FormatCreditCardNumber(sCustacchist.CustomerAcct, sCustacchist.PayMethod, 0)
                sNewData += ";;; AccountName=" + sCustacchist.AcctName
                sNewData += ";;; SaveAs=" + sCustacchist.Card_type
                sNewData += ";;; ExpDate=" + Format(sCustacchist.Card_ExpDt, "MM/yyyy")
                sNewData += ";;; Street=" + sCustacchist.Card_Street
                sNewData += ";;; Zip/Postal CD=" + sCustacchist.Card_zip
                sNewData += ";;; GroundPay_Email=" + sCustacchist.GroundPay_Email
                sNewData += ";;; Set Default=" + sCustacchist.Card_Default

                Dim sCustEventLog As New CustEventLog
                sCustEventLog.OperatorID = "GroundPay"
                ' The timestamp comes from Functions.GetDateTimeStamp using the database
                ' connection, not from the web server's clock.
                sCustEventLog.DateTimeStamp = Functions.GetDateTimeStamp(sConnectString)
                sCustEventLog.CustomerID = sCustacchist.CustomerID
                sCustEventLog.Category = "GroundPay Charge Info"
                sCustEventLog.FromData = "Client Submitted Card"
                sCustEventLog.ToData = sNewData

                ' Customer ID "-1" has no customer to attach the event to. Such events go to the
                ' maintenance event log instead, which also needs a Title.
                If sCustacchist.CustomerID <> "-1" Then
                    Functions.InsertCustEventLog(sCustEventLog, sConnectString)
                Else
                    sCustEventLog.Title = "GroundPay Charge Info"
                    Functions.InsertEventLogMaintenance(sCustEventLog, sConnectString)
                End If
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        Finally
            ' Clears the local reference only. Nothing else holds on to the object.
            sCustacchist = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds the nullable GroundPaySubmittedTimestamp column to CustAcctHist if sys.columns shows it
    ''' is missing. The IF NOT EXISTS guard makes repeated calls harmless. Returns True when the
    ''' statement ran without error, whether or not the column was added.
    ''' </summary>
    Public Shared Function AutoApplyGroundPayDateSubmittedTimestampToCustAcctHist(sConnectString As String) As Boolean
        Dim bResult = False
        Try
            Using SQLConn As New SqlConnection(sConnectString)
                SQLConn.Open()

                Dim AutoApplyGroundPayDateSubmittedTimestampSQL = "IF NOT EXISTS (SELECT * FROM sys.columns WHERE Name = N'GroundPaySubmittedTimestamp' AND Object_ID = Object_ID(N'CustAcctHist')) "
                AutoApplyGroundPayDateSubmittedTimestampSQL = String.Concat(AutoApplyGroundPayDateSubmittedTimestampSQL,
                                                                  " BEGIN ALTER TABLE CustAcctHist ADD GroundPaySubmittedTimestamp DATETIME null END")

                Using cmd As SqlCommand = New SqlCommand(AutoApplyGroundPayDateSubmittedTimestampSQL, SQLConn)
                    cmd.ExecuteNonQuery()
                    bResult = True
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Inserts one card row with the card data encrypted on the server. Returns the rows affected,
    ''' 1 on success and 0 on failure. The schema check runs first on every call, because the INSERT
    ''' names GroundPaySubmittedTimestamp and would fail on a table that lacks that column. Its
    ''' result is ignored.
    ''' </summary>
    Public Shared Function InsertCustHist(ByVal custacchist As CustAcctHist, ByVal sConnectString As String) As Integer
        Dim iResults As Integer = 0
        AutoApplyGroundPayDateSubmittedTimestampToCustAcctHist(sConnectString)
        Try


            Using db As SqlConnection = New SqlConnection(sConnectString)
                db.Open()

                ' OPEN SYMMETRIC KEY holds only for the session. For that reason, opening the key,
                ' EncryptByKey and closing the key all run in one batch on one connection.
                ' GroundPaySubmittedTimestamp is set by the server's getdate(). The rows-affected
                ' total counts only the INSERT, so a successful save returns 1.
                Dim sql As String = "open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer; INSERT INTO CustAcctHist (CustomerID, CustomerAcct, PayMethod, UsageCount, AcctName, Card_ExpDt, Card_Street, Card_zip, Card_type, setdefault, Lastuseddate, EncryptedccData,GroundPay_Email,companyName,GroundPay_CountryCode,GroundPaySubmittedTimestamp ) " &
                    "VALUES (@CustomerID, @CustomerAcct, @PayMethod, @UsageCount, @AcctName, @Card_ExpDt, @Card_Street, @Card_zip, @Card_type, @Card_Default, @Lastuseddate, EncryptByKey(Key_GUID('CCENDE_KEY_01'), @EncryptedccData),@GroundPay_Email,@companyName,@GroundPay_CountryCode,getdate()) ; CLOSE SYMMETRIC KEY CCENDE_KEY_01"
                Using command As SqlCommand = New SqlCommand(sql, db)
                    command.Parameters.AddWithValue("@CustomerID", custacchist.CustomerID)
                    command.Parameters.AddWithValue("@CustomerAcct", custacchist.CustomerAcct)
                    command.Parameters.AddWithValue("@PayMethod", custacchist.PayMethod)
                    command.Parameters.AddWithValue("@UsageCount", custacchist.UsageCount)
                    command.Parameters.AddWithValue("@AcctName", custacchist.AcctName)
                    command.Parameters.AddWithValue("@Card_ExpDt", custacchist.Card_ExpDt)
                    command.Parameters.AddWithValue("@Card_Street", custacchist.Card_Street)
                    command.Parameters.AddWithValue("@Card_zip", custacchist.Card_zip)
                    command.Parameters.AddWithValue("@Card_type", custacchist.Card_type)
                    ' The Boolean default flag is stored as 1 or 0 in setdefault.
                    command.Parameters.AddWithValue("@Card_Default", If(CBool(custacchist.Card_Default), 1, 0))
                    command.Parameters.AddWithValue("@Lastuseddate", custacchist.Lastuseddate)
                    ' This parameter is typed as VarChar explicitly, not inferred by AddWithValue.
                    ' A Nothing value is sent as an empty string instead of a missing parameter
                    ' value.
                    command.Parameters.Add("@EncryptedccData", SqlDbType.VarChar).Value = If(custacchist.EncryptedccData, "")
                    command.Parameters.AddWithValue("@GroundPay_Email", custacchist.GroundPay_Email)
                    command.Parameters.AddWithValue("@companyName", custacchist.CompanyName)
                    command.Parameters.AddWithValue("@GroundPay_CountryCode", custacchist.GroundPay_CountryCode)
                    iResults = command.ExecuteNonQuery()
                End Using
            End Using


        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return iResults
    End Function

    ''' <summary>
    ''' Overwrites the editable card fields of the row identified by AcctHistKey. It leaves
    ''' CustomerAcct, the encrypted data, PayMethod, UsageCount and Lastuseddate untouched. Returns
    ''' the rows affected, which is 0 when the key matches no row or the update fails.
    ''' </summary>
    Public Shared Function UpdateCustHist(ByVal custacchist As CustAcctHist, ByVal sConnectString As String) As Integer
        Dim iResults As Integer = 0

        Try
            Using db As SqlConnection = New SqlConnection(sConnectString)
                db.Open()
                Dim sql As String = "UPDATE CustAcctHist SET  AcctName = @AcctName, Card_ExpDt = @Card_ExpDt, Card_Street = @Card_Street, Card_zip = @Card_zip, GroundPay_CountryCode = @GroundPay_CountryCode , Card_type = @Card_type, setdefault = @Card_Default WHERE AcctHistKey = @AcctHistKey; "
                Using command As SqlCommand = New SqlCommand(sql, db)
                    command.Parameters.AddWithValue("@AcctHistKey", custacchist.AcctHistKey)
                    command.Parameters.AddWithValue("@AcctName", custacchist.AcctName)
                    command.Parameters.AddWithValue("@Card_ExpDt", custacchist.Card_ExpDt)
                    command.Parameters.AddWithValue("@Card_Street", custacchist.Card_Street)
                    command.Parameters.AddWithValue("@Card_zip", custacchist.Card_zip)
                    command.Parameters.AddWithValue("@GroundPay_CountryCode", custacchist.GroundPay_CountryCode)
                    command.Parameters.AddWithValue("@Card_type", custacchist.Card_type)
                    command.Parameters.AddWithValue("@Card_Default", If(CBool(custacchist.Card_Default), 1, 0))
                    iResults = command.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return iResults
    End Function

    ''' <summary>
    ''' Edits a saved card and, when the update changes a row, writes an audit event with the old
    ''' and new values. customerID is used only to clear other default cards. With its default of ""
    ''' no clearing happens, because IsExistDefaultCard rejects an empty ID.
    ''' </summary>
    Public Shared Sub UpdateAcctHist(ByVal sAcctHistKey As String, ByVal sConnectString As String, ByVal sAcctName As String, ByVal card_ExpDt As DateTime, ByVal sCardStreet As String, ByVal sCardZip As String, ByVal sGroundPay_CountryCode As String, ByVal sCard_type As String, ByVal sSetDefault As Boolean, Optional ByVal customerID As String = "")
        Dim sCustacchist As CustAcctHist = Nothing
        Dim sOldCustAcct As CustAcctHist = Nothing
        Try

            ' The current row must be read before UpdateCustHist runs. Otherwise the audit's
            ' "from" values would already show the new data.
            sOldCustAcct = GetCustAcctHistbyAcctHistKey(sAcctHistKey, sConnectString)
            sCustacchist = New CustAcctHist
            sCustacchist.AcctHistKey = sAcctHistKey
            sCustacchist.AcctName = sAcctName
            sCustacchist.Card_ExpDt = card_ExpDt
            sCustacchist.Card_Street = sCardStreet
            sCustacchist.Card_zip = sCardZip
            sCustacchist.GroundPay_CountryCode = sGroundPay_CountryCode
            sCustacchist.Card_type = sCard_type
            sCustacchist.Card_Default = sSetDefault

            ' Clearing the customer's defaults before the update leaves only this row flagged when
            ' sSetDefault is True. The clearing also resets this row, and the update then sets its
            ' flag back.
            If (CBool(sCustacchist.Card_Default)) Then
                Dim sGrCustAccthistKey As String = ""
                If IsExistDefaultCard(sConnectString, customerID, sGrCustAccthistKey) Then
                    removeDefaultCard(sConnectString, customerID.ToString())
                End If
            End If

            If UpdateCustHist(sCustacchist, sConnectString) > 0 Then

                ' Both audit strings start with the old CustomerAcct, because this update never
                ' changes the account number.
                Dim sOldData As String = sOldCustAcct.CustomerAcct
                sOldData += ";;; AccountName=" + sOldCustAcct.AcctName
                sOldData += ";;; ExpDate=" + Format(sOldCustAcct.Card_ExpDt, "MM/yyyy")
                sOldData += ";;; Street=" + sOldCustAcct.Card_Street
                sOldData += ";;; Zip/Postal CD=" + sOldCustAcct.Card_zip
                sOldData += ";;; Save As =" + sOldCustAcct.Card_type
                sOldData += ";;; Set Default=" + sOldCustAcct.Card_Default

                Dim sNewData As String = sOldCustAcct.CustomerAcct
                sNewData += ";;; AccountName=" + sCustacchist.AcctName
                sNewData += ";;; ExpDate=" + Format(sCustacchist.Card_ExpDt, "MM/yyyy")
                sNewData += ";;; Street=" + sCustacchist.Card_Street
                sNewData += ";;; Zip/Postal CD=" + sCustacchist.Card_zip
                sNewData += ";;; Save As =" + sCustacchist.Card_type
                sNewData += ";;; Set Default=" + sCustacchist.Card_Default

                Dim sCustEventLog As New CustEventLog
                sCustEventLog.OperatorID = "GroundPay"
                sCustEventLog.DateTimeStamp = Functions.GetDateTimeStamp(sConnectString)
                ' The event is filed under the customer ID read from the database row, not the
                ' optional customerID argument.
                sCustEventLog.CustomerID = sOldCustAcct.CustomerID
                sCustEventLog.Category = "GroundPay Charge Info"
                sCustEventLog.FromData = sOldData
                sCustEventLog.ToData = sNewData

                If sOldCustAcct.CustomerID <> "-1" Then
                    Functions.InsertCustEventLog(sCustEventLog, sConnectString)
                Else
                    sCustEventLog.Title = "GroundPay Charge Info"
                    Functions.InsertEventLogMaintenance(sCustEventLog, sConnectString)
                End If
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        Finally
            sCustacchist = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Finds one saved card of a customer whose decrypted encrypted data equals sToken. Returns
    ''' Nothing when no row matches or an error occurs. The key is opened and closed inside the same
    ''' batch, as on insert.
    ''' </summary>
    Public Shared Function GetCustAcctHist(ByVal sCustomerID As String, ByVal sToken As String, ByVal sConnection As String) As CustAcctHist
        Dim sCustomerAcctHist As CustAcctHist = Nothing
        Try

            Dim sSqlstmt As String = " open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer;"
            sSqlstmt = $"{sSqlstmt} select top 1 isnull(GroundPay_CountryCode,'') GroundPay_CountryCode,isnull(PayMethod,0) PayMethod,AcctHistKey,isnull(CustomerAcct,'') CustomerAcct, isnull(AcctName,'') AcctName, Card_ExpDt,isnull(Card_Street,'') Card_Street, isnull(Card_zip,'') Card_Zip, isnull(Card_Type,'') Card_Type, isnull(setdefault,'') setdefault"
            ' When decryptbykey yields NULL, ISNULL falls back to the plain CustomerAcct column.
            ' Rows without encrypted data can then still match the token. The decrypted value is
            ' compared as varchar(50).
            sSqlstmt = $"{sSqlstmt} from CustAcctHist where customerID = @customerID and isnull(convert(varchar(50), decryptbykey(encryptedccdata)), CustomerAcct) = @token"
            ' With several matches, TOP 1 with ORDER BY CustomerAcct picks the lowest account
            ' value, so the result is repeatable.
            sSqlstmt = $"{sSqlstmt}  order by CustomerAcct   ; CLOSE SYMMETRIC KEY CCENDE_KEY_01"

            Using db As SqlConnection = New SqlConnection(sConnection)
                db.Open()
                Using command As SqlCommand = New SqlCommand(sSqlstmt, db)
                    command.Parameters.AddWithValue("@customerID", sCustomerID)
                    ' A Nothing token becomes "". It then matches only rows whose decrypted or
                    ' plain value is an empty string.
                    command.Parameters.AddWithValue("@token", If(sToken, ""))
                    Using oReader As SqlDataReader = command.ExecuteReader()
                        If oReader.Read Then
                            sCustomerAcctHist = New CustAcctHist
                            sCustomerAcctHist.AcctHistKey = oReader("AcctHistKey")
                            sCustomerAcctHist.CustomerID = sCustomerID
                            sCustomerAcctHist.CustomerAcct = oReader("CustomerAcct").ToString
                            sCustomerAcctHist.AcctName = oReader("AcctName").ToString
                            sCustomerAcctHist.Card_ExpDt = oReader("Card_ExpDt")
                            sCustomerAcctHist.Card_Street = oReader("Card_Street").ToString
                            sCustomerAcctHist.Card_zip = oReader("Card_Zip").ToString
                            sCustomerAcctHist.PayMethod = oReader("PayMethod")
                            sCustomerAcctHist.Card_type = oReader("Card_Type").ToString
                            sCustomerAcctHist.Card_Default = oReader("setdefault")
                            sCustomerAcctHist.GroundPay_CountryCode = oReader("GroundPay_CountryCode").ToString
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return sCustomerAcctHist
    End Function

    ''' <summary>
    ''' Rewrites the card fields inside the customer's default web booking string. The string's
    ''' fields are separated by "[!]", and the result is stored back on the Customer row through
    ''' UpdateDefaultWebBookingInfo.
    ''' </summary>
    Public Shared Sub SaveCardInfoFromWebDefaultBooking(sConnection As String, sPaymethod As String, sNameOnAccount As String, sCardExpiration As DateTime, sCardBilling As String, sZip As String, sCountryCode As String, sSaveAs As String, sSetDefault As Boolean, ByVal sCustomerID As String)
        Try
            Dim sCardType As String = Utils.getCardTypeByPayMethod(sConnection, sPaymethod)
            Dim sCardInfoWebbooking = Utils.GetStringCardInfoFromWebDefaultBooking(sCustomerID, sConnection)
            Dim sExpDt = sCardExpiration.ToString("MM/yyyy")
            ' StringSplitOptions.None keeps empty fields, so each field keeps its position.
            ' Indexes 3, 7, 8, 9 and 13 hold the name, expiry, billing street, zip and save-as
            ' label, and index 15 holds the country code.
            Dim sData() As String = sCardInfoWebbooking.Split(New String() {"[!]"}, StringSplitOptions.None)
            If sData.Length > 11 Then
                ' 12 or 13 fields are padded to 14 so that the save-as label has its place.
                If sData.Length < 14 Then ReDim Preserve sData(13)
                sData(3) = sNameOnAccount
                sData(13) = sSaveAs
                ' The expiry is stored as text in MM/yyyy form. For example, a date in March 2027
                ' becomes "03/2027".
                sData(7) = sExpDt
                sData(8) = sCardBilling
                sData(9) = sZip
                ' The country code is written in place only when a 16th field already exists.
                ' Shorter strings get it appended below.
                If sData.Length - 1 >= 15 Then
                    sData(15) = sCountryCode
                End If
            End If

            ' Fewer than 14 fields are first padded with empty fields to 14.
            If sData.Length < 14 Then ReDim Preserve sData(13)
            Dim sNewCardInfo = String.Join("[!]", sData)
            Dim sHashDefault = ""
            ' Pads short strings so that the country code lands at index 15. With 15 fields, the
            ' country code is appended as the 16th. With 14 fields, a "0" is appended as field 15
            ' and the country code as field 16. Strings of 16 or more fields are left at their
            ' length.
            If sData.Length <= 15 Then
                If sData.Length - 1 = 14 Then
                    sNewCardInfo = $"{sNewCardInfo}[!]{sCountryCode}"
                Else
                    sNewCardInfo = $"{sNewCardInfo}[!]0"
                    sNewCardInfo = $"{sNewCardInfo}[!]{sCountryCode}"
                End If
            End If
            ' The padded string and the customer ID go through Utils.HashData, and that result,
            ' not the plain string, is what gets saved.
            sHashDefault = Utils.HashData(sCustomerID, sNewCardInfo)
            ' sCustomerID is converted implicitly to the Integer parameter. A non-numeric ID
            ' raises an exception here, and the Catch only logs it.
            UpdateDefaultWebBookingInfo(sCustomerID, sHashDefault, sConnection)
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as GetCustAcctHist, but scoped by companyName instead of customer ID. A Nothing
    ''' company name is sent as "". The returned object carries the company name that was passed in,
    ''' not a customer ID.
    ''' </summary>
    Public Shared Function GetCustAcctHistByCompany(ByVal sCompany As String, ByVal sToken As String, ByVal sConnection As String) As CustAcctHist
        Dim sCustomerAcctHist As CustAcctHist = Nothing
        Try

            Dim sSqlstmt As String = " open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer;"
            ' A NULL setdefault is returned here as 0.
            sSqlstmt = $"{sSqlstmt} select top 1 isnull(GroundPay_CountryCode,'') GroundPay_CountryCode,isnull(PayMethod,0) PayMethod,AcctHistKey,isnull(CustomerAcct,'') CustomerAcct, isnull(AcctName,'') AcctName, Card_ExpDt,isnull(Card_Street,'') Card_Street, isnull(Card_zip,'') Card_Zip, isnull(Card_Type,'') Card_Type, isnull(setdefault,0) setdefault"
            sSqlstmt = $"{sSqlstmt} from CustAcctHist where companyName = @companyName and isnull(convert(varchar(50), decryptbykey(encryptedccdata)), CustomerAcct) = @token"
            sSqlstmt = $"{sSqlstmt}  order by CustomerAcct   ; CLOSE SYMMETRIC KEY CCENDE_KEY_01"

            Using db As SqlConnection = New SqlConnection(sConnection)
                db.Open()
                Using command As SqlCommand = New SqlCommand(sSqlstmt, db)
                    command.Parameters.AddWithValue("@companyName", If(sCompany, ""))
                    command.Parameters.AddWithValue("@token", If(sToken, ""))
                    Using oReader As SqlDataReader = command.ExecuteReader()
                        If oReader.Read Then
                            sCustomerAcctHist = New CustAcctHist
                            sCustomerAcctHist.AcctHistKey = oReader("AcctHistKey")
                            sCustomerAcctHist.CompanyName = sCompany
                            sCustomerAcctHist.CustomerAcct = oReader("CustomerAcct").ToString
                            sCustomerAcctHist.AcctName = oReader("AcctName").ToString
                            sCustomerAcctHist.Card_ExpDt = oReader("Card_ExpDt")
                            sCustomerAcctHist.Card_Street = oReader("Card_Street").ToString
                            sCustomerAcctHist.Card_zip = oReader("Card_Zip").ToString
                            sCustomerAcctHist.PayMethod = oReader("PayMethod")
                            sCustomerAcctHist.Card_type = oReader("Card_Type").ToString
                            sCustomerAcctHist.Card_Default = oReader("setdefault")
                            sCustomerAcctHist.GroundPay_CountryCode = oReader("GroundPay_CountryCode").ToString
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return sCustomerAcctHist
    End Function


    ''' <summary>
    ''' Reads one saved card by its key and returns Nothing if none exists. The result lacks
    ''' PayMethod and the country code, and it holds no decrypted data even though the key is
    ''' opened. UpdateAcctHist uses it for the audit's old values.
    ''' </summary>
    Public Shared Function GetCustAcctHistbyAcctHistKey(ByVal sAcctHistKey As String, ByVal sConnection As String) As CustAcctHist
        Dim sCustomerAcctHist As CustAcctHist = Nothing
        Try

            Dim sSqlstmt As String = " open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer;"
            sSqlstmt = $"{sSqlstmt} Select top 1 CustomerID, isnull(CustomerAcct,'') CustomerAcct, isnull(AcctName,'') AcctName, Card_ExpDt,isnull(Card_Street,'') Card_Street, isnull(Card_zip,'') Card_Zip, isnull(Card_Type,'') Card_Type, isnull(setdefault,0) setdefault"
            sSqlstmt = $"{sSqlstmt} from CustAcctHist where AcctHistKey = @AcctHistKey"
            sSqlstmt = $"{sSqlstmt}  order by CustomerAcct   ; CLOSE SYMMETRIC KEY CCENDE_KEY_01"

            Using db As SqlConnection = New SqlConnection(sConnection)
                db.Open()
                Using command As SqlCommand = New SqlCommand(sSqlstmt, db)
                    command.Parameters.AddWithValue("@AcctHistKey", sAcctHistKey)
                    Using oReader As SqlDataReader = command.ExecuteReader()
                        If oReader.Read Then
                            sCustomerAcctHist = New CustAcctHist
                            sCustomerAcctHist.CustomerID = oReader("CustomerID").ToString
                            sCustomerAcctHist.CustomerAcct = oReader("CustomerAcct").ToString
                            sCustomerAcctHist.AcctName = oReader("AcctName").ToString
                            sCustomerAcctHist.Card_ExpDt = oReader("Card_ExpDt")
                            sCustomerAcctHist.Card_Street = oReader("Card_Street").ToString
                            sCustomerAcctHist.Card_zip = oReader("Card_Zip").ToString
                            sCustomerAcctHist.Card_type = oReader("Card_Type").ToString
                            sCustomerAcctHist.Card_Default = oReader("setdefault")
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return sCustomerAcctHist
    End Function


    ''' <summary>
    ''' Sets setdefault to 0 on every card row of the customer. Callers run it just before saving a
    ''' card flagged as default, so the customer ends with at most one default set through these
    ''' paths.
    ''' </summary>
    Private Shared Sub removeDefaultCard(ByVal sConnectString As String, ByVal customerID As String)
        Try

            Dim sSqlstmt As String = " Update CustAcctHist set setdefault= 0 WHERE customerID = @customerID "

            Using db As SqlConnection = New SqlConnection(sConnectString)
                db.Open()
                Using command As SqlCommand = New SqlCommand(sSqlstmt, db)
                    command.Parameters.AddWithValue("@customerID", customerID)
                    command.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if the customer has any row with setdefault = 1, and passes back the first such
    ''' row's key through custAccthistKey. An empty ID or "0" skips the query and returns False.
    ''' </summary>
    Private Shared Function IsExistDefaultCard(ByVal sConnectString As String, ByVal customerID As String, ByRef custAccthistKey As String) As Boolean
        Dim result As Boolean = False
        Try
            ' The ">" comparison against "" is True for any non-empty string.
            If customerID > "" AndAlso customerID.Equals("0") = False Then
                Dim sqlstmt As String = "select accthistkey from CustAcctHist where customerID = @customerID and setdefault = 1 "
                Using db As SqlConnection = New SqlConnection(sConnectString)
                    db.Open()
                    Using command As SqlCommand = New SqlCommand(sqlstmt, db)
                        command.Parameters.AddWithValue("@customerID", customerID)
                        Using oReader As SqlDataReader = command.ExecuteReader()
                            If oReader.Read Then
                                custAccthistKey = oReader("accthistkey").ToString
                                result = True
                            End If
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Replaces the whole DefaultWebbookingInfo value on the Customer row. The error log message
    ''' carries the class and method name, unlike the other handlers in this class.
    ''' </summary>
    Public Shared Sub UpdateDefaultWebBookingInfo(customerID As Integer, defaultWebBookingInfo As String, sConnection As String)
        Try
            Dim sSql As String = $"Update Customer set DefaultWebbookingInfo=@DefaultWebbookingInfo where customerID=@customerID"
            Using SQLConn As SqlConnection = New SqlConnection(sConnection)
                SQLConn.Open()
                Using SQLCMD As SqlCommand = New SqlCommand(sSql, SQLConn)
                    SQLCMD.Parameters.AddWithValue("@DefaultWebbookingInfo", defaultWebBookingInfo)
                    SQLCMD.Parameters.AddWithValue("@customerID", customerID)
                    SQLCMD.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            log.Error("CustAcctHistService - UpdateDefaultWebBookingInfo: ERROR-> " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Reads the card details stored on a trip's ResDetailLine row, plus the trip's country code
    ''' from the extension service. Returns Nothing if the query fails.
    ''' </summary>
    Public Shared Function GetCardInfoByTripID(scustomerid As String, ByVal sTripID As String, ByVal sConnection As String) As CustAcctHist
        Dim sCustomerAcctHist As CustAcctHist = Nothing
        Try
            ' The ISNULL aliases are listed before *, so name lookups on the reader resolve to
            ' them rather than to the raw columns that * returns again. The * also brings in
            ' card_cvv when the table has that column.
            Dim sSql As String = "SELECT CustomerID, ISNULL(CustomerAcct, '') AS CustomerAcct, ISNULL(AcctName, '') AS AcctName, Card_ExpDt, ISNULL(card_street, '') AS card_street, ISNULL(card_type, '') AS card_type, ISNULL(card_zip, '') AS card_zip, ISNULL(PayMethod, 0) AS PayMethod, * FROM ResDetailLine where tripid = @tripid"
            Using db As SqlConnection = New SqlConnection(sConnection)
                db.Open()
                Using command As SqlCommand = New SqlCommand(sSql, db)
                    command.Parameters.AddWithValue("@tripid", sTripID)
                    Using oReader As SqlDataReader = command.ExecuteReader()
                        If oReader.Read Then
                            sCustomerAcctHist = New CustAcctHist
                            sCustomerAcctHist.CustomerID = oReader("CustomerID").ToString
                            sCustomerAcctHist.CustomerAcct = oReader("CustomerAcct").ToString
                            sCustomerAcctHist.AcctName = oReader("AcctName").ToString
                            ' HasColumn guards against tables without card_cvv. A NULL value
                            ' leaves Card_cvv unset.
                            If Utils.HasColumn(oReader, "card_cvv") AndAlso Not IsDBNull(oReader("card_cvv")) Then
                                sCustomerAcctHist.Card_cvv = oReader("card_cvv").ToString
                            End If
                            sCustomerAcctHist.Card_ExpDt = oReader("Card_ExpDt")
                            sCustomerAcctHist.Card_Street = oReader("card_street").ToString
                            sCustomerAcctHist.Card_zip = oReader("card_zip").ToString
                            sCustomerAcctHist.Card_type = oReader("card_type").ToString
                            sCustomerAcctHist.PayMethod = oReader("PayMethod")
                        End If
                    End Using
                End Using
            End Using

            sCustomerAcctHist.GroundPay_CountryCode = ResdetailExtensionService.GetGroundPayCountryCodeByTripID(sTripID, sConnection)
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return sCustomerAcctHist
    End Function

    ''' <summary>
    ''' Writes the card fields onto every ResDetailLine row of the trip. The country code is not
    ''' part of this update, and UpdateCardInfoIntotrip stores it separately. Returns the rows
    ''' affected, which is 0 on failure.
    ''' </summary>
    Public Shared Function UpdateCardInfoForTrip(ByVal custacchist As CustAcctHist, ByVal sConnectString As String, ByVal sTripID As String) As Integer
        Dim iResults As Integer = 0

        Try
            Using db As SqlConnection = New SqlConnection(sConnectString)
                db.Open()
                Dim sql As String = "UPDATE ResDetailLine SET  AcctName = @AcctName, Card_ExpDt = @Card_ExpDt, card_street = @Card_Street, card_zip = @Card_zip , card_type = @Card_type WHERE tripid = @TripID; "
                Using command As SqlCommand = New SqlCommand(sql, db)
                    command.Parameters.AddWithValue("@TripID", sTripID)
                    command.Parameters.AddWithValue("@AcctName", custacchist.AcctName)
                    command.Parameters.AddWithValue("@Card_ExpDt", custacchist.Card_ExpDt)
                    command.Parameters.AddWithValue("@Card_Street", custacchist.Card_Street)
                    command.Parameters.AddWithValue("@Card_zip", custacchist.Card_zip)
                    command.Parameters.AddWithValue("@Card_type", custacchist.Card_type)
                    iResults = command.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return iResults
    End Function

    ''' <summary>
    ''' Edits the card details on a trip and, only if the trip rows changed, stores the country code
    ''' and writes an audit event. Old values are read first, so the audit can show both sides.
    ''' customerID is only passed on to the read.
    ''' </summary>
    Public Shared Sub UpdateCardInfoIntotrip(ByVal tripID As String, ByVal sConnectString As String, ByVal sAcctName As String, ByVal card_ExpDt As DateTime, ByVal sCardStreet As String, ByVal sCardZip As String, ByVal sGroundPay_CountryCode As String, ByVal sCard_type As String, Optional ByVal customerID As String = "")
        Dim sOldCustAcct As CustAcctHist = Nothing
        Dim sCustacchist As CustAcctHist = Nothing
        Try
            sOldCustAcct = GetCardInfoByTripID(customerID, tripID, sConnectString)
            sCustacchist = New CustAcctHist

            sCustacchist.AcctName = sAcctName
            sCustacchist.Card_ExpDt = card_ExpDt
            sCustacchist.Card_Street = sCardStreet
            sCustacchist.Card_zip = sCardZip
            sCustacchist.GroundPay_CountryCode = sGroundPay_CountryCode
            sCustacchist.Card_type = sCard_type

            If UpdateCardInfoForTrip(sCustacchist, sConnectString, tripID) > 0 Then
                ' The country code is saved only after the card update succeeds. A failed card
                ' update therefore leaves the trip's country code unchanged too.
                ResdetailExtensionService.UpdateGroundPayCountryCodeByTripID(sGroundPay_CountryCode, tripID, sConnectString)

                Dim sCustEventLog As CustEventLog
                ' Unlike the saved-card audit, these strings have no default flag, because trips
                ' carry none. Both sides start with the trip's existing account number, which this
                ' path never changes.
                Dim sOldData As String = sOldCustAcct.CustomerAcct
                sOldData += ";;; AccountName=" + sOldCustAcct.AcctName
                sOldData += ";;; ExpDate=" + Format(sOldCustAcct.Card_ExpDt, "MM/yyyy")
                sOldData += ";;; Street=" + sOldCustAcct.Card_Street
                sOldData += ";;; Zip/Postal CD=" + sOldCustAcct.Card_zip
                sOldData += ";;; Save As =" + sOldCustAcct.Card_type
                Dim sNewData As String = sOldCustAcct.CustomerAcct
                sNewData += ";;; AccountName=" + sCustacchist.AcctName
                sNewData += ";;; ExpDate=" + Format(sCustacchist.Card_ExpDt, "MM/yyyy")
                sNewData += ";;; Street=" + sCustacchist.Card_Street
                sNewData += ";;; Zip/Postal CD=" + sCustacchist.Card_zip
                sNewData += ";;; Save As =" + sCustacchist.Card_type
                sCustEventLog = New CustEventLog
                sCustEventLog.OperatorID = "GroundPay"
                sCustEventLog.DateTimeStamp = Functions.GetDateTimeStamp(sConnectString)
                sCustEventLog.CustomerID = sOldCustAcct.CustomerID
                sCustEventLog.Category = "GroundPay Charge Info"
                sCustEventLog.FromData = sOldData
                sCustEventLog.ToData = sNewData

                ' As in the other write paths, customer ID "-1" sends the event to the maintenance
                ' log with a Title.
                If sOldCustAcct.CustomerID <> "-1" Then
                    Functions.InsertCustEventLog(sCustEventLog, sConnectString)
                Else
                    sCustEventLog.Title = "GroundPay Charge Info"
                    Functions.InsertEventLogMaintenance(sCustEventLog, sConnectString)
                End If
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        Finally
            sCustacchist = Nothing
        End Try
    End Sub

End Class
