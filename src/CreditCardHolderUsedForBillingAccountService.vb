' Saves, reads and updates rows of CreditCardHolderUsedForBillingAccount. Every statement that
' touches EncryptedccData runs in one batch that opens the symmetric key, uses it, and closes it.
' AddCreditCardHolderUsedForBillingAccount builds a CustAcctHist from its arguments and hands it
' to InsertCreditCardHolderUsedForBillingAccount. Only when a row is written does it record an
' event and, for non-manual calls, copy the card onto AccountGroup.
' UpdateCreditCardHolderUsedForBillingAccount reads the current row first, writes through
' UpdateCreditCardHolderUsedForBillingAccountData, and then logs old and new values. Every method
' catches its own exceptions, logs them and returns 0, Nothing or False instead of throwing.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Imports Newtonsoft.Json

Imports System.Reflection
Imports log4net


Public Class CreditCardHolderUsedForBillingAccountService


    ''' <summary>
    ''' Logger named after this class; every catch block in the class writes the exception text
    ''' here.
    ''' </summary>
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Returns the row count from ExecuteNonQuery. Callers test it for a value above 0 before
    ''' logging anything. Any exception in the key open or the insert is logged and swallowed, so
    ''' the caller only sees 0.
    ''' </summary>
    Shared Function InsertCreditCardHolderUsedForBillingAccount(ByVal custacchist As CustAcctHist, _
                                  ByVal sConnectString As String) As Integer

        ' Stays 0 if the connection, key open or insert throws.
        Dim iResult As Integer = 0

        'insert a GroundPaySubmittedTimestamp column if it doesn't exist already
        AutoApplyGroundPayDateSubmittedTimestamp(sConnectString)

        Try


            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                ' EncryptByKey works only with a key opened in the same session, so the open, the
                ' insert and the close run as one batch on this connection. Several parameter
                ' names differ from their columns: @CustomerAcct goes into CardNumber, @AcctName
                ' into CardName and @Card_type into saveas. GroundPaySubmittedTimestamp takes the
                ' server clock through getdate(), which is why
                ' AutoApplyGroundPayDateSubmittedTimestamp must have run first.
                Dim sSQL As String = "open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer; " & _
                                     "INSERT INTO CreditCardHolderUsedForBillingAccount (Entity_ID, CardNumber, PayMethod, CardName, CardExpDt, CardStreet, " & _
                                        "Cardzip, saveas,  Lastuseddate, EncryptedccData,GroundPay_Email,GroundPay_CountryCode,GroundPaySubmittedTimestamp) " & _
                                 "VALUES (@Entity_ID, @CustomerAcct, @PayMethod, @AcctName, @Card_ExpDt, @Card_Street, @Card_zip,@Card_type, " & _
                                        " @Lastuseddate, EncryptByKey(Key_GUID('CCENDE_KEY_01'), @EncryptedccData),@GroundPay_Email,@GroundPay_CountryCode,getdate()) ; CLOSE SYMMETRIC KEY CCENDE_KEY_01"


                Using command As New SqlCommand(sSQL, connection)
                    command.Parameters.AddWithValue("@Entity_ID", custacchist.EntityID)
                    command.Parameters.AddWithValue("@CustomerAcct", custacchist.CustomerAcct)
                    command.Parameters.AddWithValue("@PayMethod", custacchist.PayMethod)
                    command.Parameters.AddWithValue("@AcctName", custacchist.AcctName)
                    command.Parameters.AddWithValue("@Card_ExpDt", custacchist.Card_ExpDt)
                    command.Parameters.AddWithValue("@Card_Street", custacchist.Card_Street)
                    command.Parameters.AddWithValue("@Card_zip", custacchist.Card_zip)
                    command.Parameters.AddWithValue("@Card_type", custacchist.Card_type)
                    command.Parameters.AddWithValue("@Lastuseddate", custacchist.Lastuseddate)
                    ' If() swaps a Nothing token for an empty string, because a parameter whose
                    ' Value is Nothing is sent as not supplied and the whole batch would fail. The
                    ' explicit varchar(8000) type fixes what EncryptByKey receives.
                    command.Parameters.Add("@EncryptedccData", SqlDbType.VarChar, 8000).Value = If(custacchist.EncryptedccData, "")
                    command.Parameters.AddWithValue("@GroundPay_Email", custacchist.GroundPay_Email)
                    command.Parameters.AddWithValue("@GroundPay_CountryCode", custacchist.GroundPay_CountryCode)

                    iResult = command.ExecuteNonQuery()
                End Using

            End Using

        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Writes the card holder name and card value onto one AccountGroup row. The row is found by
    ''' matching AccountGroup.CustomerAcct against custacchist.EntityID and AccountGroup against
    ''' sAccountGroup.
    ''' </summary>
    Shared Sub UpdateDataAccountGroup(ByVal custacchist As CustAcctHist, ByVal sConnectString As String, Optional ByVal sAccountGroup As String = "")
        Try

            ' An empty or all-space group name ends the call before any connection is opened.
            If sAccountGroup.Trim = "" Then Exit Sub

            Using connection As New SqlConnection(sConnectString)
                Dim query As String = "UPDATE AccountGroup SET CreditCardName = @CreditCardName, CreditCardNumber = @CreditCardNumber "
                ' The AccountGroup > '' condition also keeps rows with an empty group from ever
                ' matching.
                query = query + " WHERE CustomerAcct = @CustomerAcct and AccountGroup = @AccountGroup and AccountGroup > '' "
                connection.Open()
                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@CustomerAcct", custacchist.EntityID)
                    command.Parameters.AddWithValue("@CreditCardName", custacchist.AcctName)
                    ' Strips every X or x from the stored card value, so "XXXXXXXXXXXX1234" is
                    ' written as "1234".
                    command.Parameters.AddWithValue("@CreditCardNumber", custacchist.CustomerAcct.Replace("X", "").Replace("x", ""))
                    command.Parameters.AddWithValue("@AccountGroup", sAccountGroup)
                    command.ExecuteNonQuery()
                End Using

            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Builds the record from its arguments and inserts it. The card number is stored after
    ''' Functions.FormatCreditCardNumber, sCustomerAcctEN is the value to encrypt, and PickUpDate
    ''' becomes Lastuseddate. The GroundPay email is looked up from sInvoiceNumReq. With the default
    ''' iManual of 1, AccountGroup is left untouched.
    ''' </summary>
    Shared Sub AddCreditCardHolderUsedForBillingAccount(ByVal sEntityID As String, _
                                                        ByVal sConnectString As String, _
                                                        ByVal sAcctName As String, _
                                                        ByVal sCustomerAcct As String, _
                                                        ByVal card_ExpDt As Date, _
                                                        ByVal sCardStreet As String, _
                                                        ByVal sCardZip As String, _
                                                        ByVal iPaymentMethod As Integer, _
                                                        ByVal sCustomerAcctEN As String, _
                                                        ByVal PickUpDate As Date, _
                                                        ByVal sInvoiceNumReq As String, _
                                                        ByVal sGroundPay_CountryCode As String, _
                                                        Optional ByVal sCardType As String = "", _
                                                        Optional ByVal iManual As Integer = 1, _
                                                        Optional ByVal sAccountGroup As String = "")
        Dim custacchist As CustAcctHist = Nothing
        Try

            custacchist = New CustAcctHist()
            custacchist.EntityID = sEntityID
            custacchist.CustomerAcct = Functions.FormatCreditCardNumber(sCustomerAcct, iPaymentMethod, 0)
            custacchist.PayMethod = iPaymentMethod
            ' UsageCount and Card_cvv are set here, but the insert writes neither column.
            custacchist.UsageCount = 1
            custacchist.AcctName = sAcctName
            custacchist.Card_ExpDt = card_ExpDt
            custacchist.Card_Street = sCardStreet
            custacchist.Card_zip = sCardZip
            custacchist.Card_type = sCardType
            custacchist.Card_cvv = ""

            custacchist.Lastuseddate = PickUpDate
            custacchist.EncryptedccData = sCustomerAcctEN
            custacchist.GroundPay_Email = ResdetailExtensionService.GetGroundPayEmailByInvoidRequest(sInvoiceNumReq, sConnectString)
            custacchist.GroundPay_CountryCode = sGroundPay_CountryCode


            Dim iResult As Integer = InsertCreditCardHolderUsedForBillingAccount(custacchist, sConnectString)
            ' Nothing is logged or copied unless a row was inserted. A failed insert arrives here
            ' as 0, not as an exception.
            If iResult > 0 Then

                Dim eventLog As CustEventLog

                ' The stored CustomerAcct goes through FormatCreditCardNumber a second time and
                ' gets the "XXXXX" prefix. Fields are joined as key=value pairs separated by ";;;
                ' ", and Card_type is written under both SaveAs and Save As.
                Dim formatToValue As String = "AccountNumber=XXXXX" + Functions.FormatCreditCardNumber(custacchist.CustomerAcct, custacchist.PayMethod, 0)

                formatToValue = formatToValue + ";;; AccountName=" + custacchist.AcctName
                formatToValue = formatToValue + ";;; SaveAs=" + custacchist.Card_type
                formatToValue = formatToValue + ";;; ExpDate=" + Format(custacchist.Card_ExpDt, "MM/yyyy")
                formatToValue = formatToValue + ";;; Street=" + custacchist.Card_Street
                formatToValue = formatToValue + ";;; Zip/Postal CD=" + custacchist.Card_zip
                formatToValue = formatToValue + ";;; Save As=" + custacchist.Card_type

                eventLog = New CustEventLog()
                eventLog.OperatorID = "GroundPay"
                eventLog.DateTimeStamp = Functions.GetDateTimeStamp(sConnectString)
                eventLog.Category = "GroundPay Charge Info"
                eventLog.FromData = "Client Submitted Card"
                eventLog.Title = "Add Credit Card Holder"
                eventLog.ToData = formatToValue

                Functions.InsertEventLogMaintenance(eventLog, sconnectstring)

                ' Any iManual other than 1 also updates AccountGroup. With the default empty
                ' sAccountGroup, that call returns at once.
                If iManual <> 1 Then 'auto
                    UpdateDataAccountGroup(custacchist, sconnectstring, sAccountGroup)
                End If
            End If

        Catch ex As Exception
            log.Error(ex.ToString())
        Finally
            custacchist = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Finds a card by entity and token and returns its display fields. Returns Nothing when no row
    ''' matches or the query fails. The isnull wrappers keep every string field non-null and
    ''' PayMethod at 0 when missing.
    ''' </summary>
    Shared Function GetCreditCardHolderUsedForBillingAccount(ByVal sEntityID As String, ByVal sToken As String, _
                                                             ByVal sConnection As String) As CustAcctHist
        Dim custacchist As CustAcctHist = Nothing
        Try
            Dim query As String = " open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer;"
            query = String.Format("{0}  select  isnull(GroundPay_CountryCode,'') GroundPay_CountryCode,isnull(PayMethod,0) PayMethod,isnull(CardNumber,'') CustomerAcct, isnull(CardName,'') AcctName, CardExpDt as Card_ExpDt,isnull(CardStreet,'') Card_Street, isnull(Cardzip,'') Card_Zip ,  isnull(SaveAs,'') SaveAs ", query)
            ' The token is compared with the decrypted EncryptedccData, converted to varchar(50).
            ' When that decrypts to NULL, the comparison falls back to the plain CardNumber
            ' column. The same match is used by UpdateCreditCardHolderUsedForBillingAccountData,
            ' so both find the same rows.
            query = String.Format("{0}from CreditCardHolderUsedForBillingAccount where Entity_ID = @Entity_ID and isnull(convert(varchar(50), decryptbykey(encryptedccdata)), CardNumber) = @Token", query)
            query = String.Format("{0} ; CLOSE SYMMETRIC KEY CCENDE_KEY_01", query)
            Using connection As New SqlConnection(sConnection)
                connection.Open()
                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@Entity_ID", sEntityID)
                    command.Parameters.AddWithValue("@Token", sToken)
                    Using reader As SqlDataReader = command.ExecuteReader
                        ' Only the first matching row is read; any further matches are ignored.
                        If reader.Read Then
                            custacchist = New CustAcctHist()
                            custacchist.EntityID = sEntityID
                            custacchist.CustomerAcct = reader("CustomerAcct").ToString
                            custacchist.AcctName = reader("AcctName").ToString
                            custacchist.Card_ExpDt = reader("Card_ExpDt")
                            custacchist.Card_Street = reader("Card_Street").ToString
                            custacchist.Card_zip = reader("Card_Zip").ToString
                            custacchist.Card_type = reader("SaveAs").ToString
                            custacchist.PayMethod = CInt(reader("PayMethod"))
                            custacchist.GroundPay_CountryCode = reader("GroundPay_CountryCode").ToString
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            log.Error(ex.ToString())
        End Try

        Return custacchist
    End Function

    ''' <summary>
    ''' Changes the editable fields of a saved card found by entity and token, then logs the before
    ''' and after values. The card number itself is never changed.
    ''' </summary>
    Public Shared Sub UpdateCreditCardHolderUsedForBillingAccount(ByVal sEntityID As String, ByVal sConnectString As String, _
                                                                  ByVal sAcctName As String, ByVal card_ExpDt As Date, _
                                                                  ByVal sCardStreet As String, ByVal sCardZip As String, _
                                                                  ByVal sTokenID As String, ByVal sGroundPay_CountryCode As String, _
                                                                  Optional ByVal sCardType As String = "")
        Dim custacchist As CustAcctHist = Nothing
        Try
            'get old data for eventlog
            Dim custacchistOld As CustAcctHist = GetCreditCardHolderUsedForBillingAccount(sEntityID, sTokenID, sConnectString)

            custacchist = New CustAcctHist()
            custacchist.EntityID = sEntityID
            custacchist.AcctName = sAcctName
            custacchist.Card_ExpDt = card_ExpDt
            custacchist.Card_Street = sCardStreet
            custacchist.Card_zip = sCardZip
            custacchist.Card_type = sCardType
            ' The token is carried in EncryptedccData only as the match key. The update uses it as
            ' @Token and writes it to no column.
            custacchist.EncryptedccData = sTokenID
            custacchist.GroundPay_CountryCode = sGroundPay_CountryCode

            Dim iResult As Integer = UpdateCreditCardHolderUsedForBillingAccountData(custacchist, sConnectString)
            If iResult > 0 Then
                Dim eventLog As CustEventLog
                Dim fromValue As String = custacchistOld.CustomerAcct
                fromValue = fromValue + ";;; AccountName=" + custacchistOld.AcctName
                fromValue = fromValue + ";;; ExpDate=" + Format(custacchistOld.Card_ExpDt, "MM/yyyy")
                fromValue = fromValue + ";;; Street=" + custacchistOld.Card_Street
                fromValue = fromValue + ";;; Zip/Postal CD=" + custacchistOld.Card_zip
                fromValue = fromValue + ";;; Save As=" + custacchistOld.Card_type
                ' Both FromData and ToData start with the old CustomerAcct because the update
                ' leaves the card number as it was.
                Dim formatToValue As String = custacchistOld.CustomerAcct   'do not update customer account number for this CC

                formatToValue = formatToValue + ";;; AccountName=" + custacchist.AcctName
                formatToValue = formatToValue + ";;; ExpDate=" + Format(custacchist.Card_ExpDt, "MM/yyyy")
                formatToValue = formatToValue + ";;; Street=" + custacchist.Card_Street
                formatToValue = formatToValue + ";;; Zip/Postal CD=" + custacchist.Card_zip
                formatToValue = formatToValue + ";;; Save As=" + custacchist.Card_type
                eventLog = New CustEventLog()
                eventLog.OperatorID = "GroundPay"
                eventLog.DateTimeStamp = Functions.GetDateTimeStamp(sConnectString)
                eventLog.Category = "GroundPay Charge Info"
                eventLog.FromData = fromValue
                eventLog.ToData = formatToValue
                eventLog.Title = "Update Credit Card Holder"
                Functions.InsertEventLogMaintenance(eventLog, sconnectstring)
            End If

        Catch ex As Exception
            log.Error(ex.ToString())
        Finally
            custacchist = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Updates name, expiry, street, zip, country code and saveas on every row matching the entity
    ''' and token. Returns the affected count, or 0 when the statement throws. The match uses the
    ''' same decrypt-or-CardNumber rule as GetCreditCardHolderUsedForBillingAccount.
    ''' </summary>
    Shared Function UpdateCreditCardHolderUsedForBillingAccountData(ByVal custacchist As CustAcctHist, _
                                  ByVal sConnectString As String) As Integer

        Dim iResult As Integer = 0
        Try


            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                ' The key is opened so decryptbykey in the WHERE clause can decrypt. Without it,
                ' decryptbykey yields NULL and only the CardNumber fallback could match.
                Dim sSQL As String = " open symmetric key CCENDE_KEy_01 decryption by certificate SelleLorCer;  "
                sSQL = String.Format("{0} UPDATE CreditCardHolderUsedForBillingAccount SET  CardName = @AcctName, CardExpDt = @Card_ExpDt, CardStreet = @Card_Street, Cardzip = @Card_zip", sSQL)
                sSQL = String.Format("{0} , GroundPay_CountryCode = @GroundPay_CountryCode, saveas= @Card_type ", sSQL)
                sSQL = String.Format("{0} where Entity_ID = @Entity_ID and isnull(convert(varchar(50), decryptbykey(encryptedccdata)), CardNumber) = @Token", sSQL)
                sSQL = String.Format("{0}  ; CLOSE SYMMETRIC KEY CCENDE_KEY_01", sSQL)


                Using command As New SqlCommand(sSQL, connection)
                    command.Parameters.AddWithValue("@AcctHistKey", custacchist.AcctHistKey)
                    command.Parameters.AddWithValue("@AcctName", custacchist.AcctName)
                    command.Parameters.AddWithValue("@Card_ExpDt", custacchist.Card_ExpDt)
                    command.Parameters.AddWithValue("@Card_Street", custacchist.Card_Street)
                    command.Parameters.AddWithValue("@Card_zip", custacchist.Card_zip)
                    command.Parameters.AddWithValue("@Card_type", custacchist.Card_type)
                    command.Parameters.AddWithValue("@GroundPay_CountryCode", custacchist.GroundPay_CountryCode)
                    command.Parameters.AddWithValue("@Entity_ID", custacchist.EntityID)
                    command.Parameters.AddWithValue("@Token", custacchist.EncryptedccData)

                    iResult = command.ExecuteNonQuery

                End Using
            End Using

        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Adds the nullable DATETIME column GroundPaySubmittedTimestamp when it is absent. Returns
    ''' True whenever the batch ran, including when the column already existed, and False when it
    ''' threw. InsertCreditCardHolderUsedForBillingAccount calls it before every insert and ignores
    ''' the result.
    ''' </summary>
    Shared Function AutoApplyGroundPayDateSubmittedTimestamp(ByVal sConnectString As String) As Boolean
        Dim bResult As Boolean = False

        Try
            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                ' Object_ID with an unqualified table name resolves through the default schema of
                ' the connection's login.
                Dim sSQL As String = "IF NOT EXISTS (SELECT * FROM sys.columns WHERE Name = N'GroundPaySubmittedTimestamp' AND Object_ID = Object_ID(N'CreditCardHolderUsedForBillingAccount')) "
                sSQL += " BEGIN ALTER TABLE CreditCardHolderUsedForBillingAccount ADD GroundPaySubmittedTimestamp DATETIME null END"
                Using command As New SqlCommand(sSQL, connection)
                    command.ExecuteNonQuery()
                    bResult = True
                End Using
            End Using

        Catch ex As Exception
            log.Error(ex.ToString())
        End Try

        Return bResult
    End Function

End Class
