Imports Microsoft.VisualBasic

Public Class Utils
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Get config key value from web.config
    ''' </summary>
    ''' <param name="settingName">setting name</param>
    ''' <param name="defaultValue">default value of setting</param>
    ''' <returns></returns>
    Public Shared Function GetConfigKey(ByVal settingName As String, ByVal defaultValue As String) As String
        Dim value As String = System.Configuration.ConfigurationManager.AppSettings(settingName)
        Try
            If String.IsNullOrEmpty(value) Then
                Return defaultValue
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Converts a value to an Integer. Avoids conversion errors, warnings and blank values.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Shared Function ObjectToInteger(ByVal value As Object) As Integer
        Dim ret As Integer = 0
        Utils.SafeToInteger(value, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Tests value and if numeric returns value as an integer.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="outValue"></param>
    ''' <returns></returns>
    Public Shared Function SafeToInteger(ByVal value As Object, ByRef outValue As Integer) As Boolean
        If ((value IsNot Nothing) AndAlso Not IsDBNull(value) AndAlso IsNumeric(value)) Then
            Return Integer.TryParse(value, outValue)
        End If
        Return False
    End Function
    Public Shared Function SafeToDec(ByVal value As Object, ByRef outValue As Decimal) As Boolean
        If ((value IsNot Nothing) AndAlso Not IsDBNull(value) AndAlso IsNumeric(value)) Then
            Return outValue.TryParse(value, outValue)
        End If
        Return False
    End Function
    Public Shared Function ObjectToDec(ByVal value As Object) As Decimal
        Dim ret As New Decimal
        Utils.SafeToDec(value, ret)
        Return ret
    End Function
    Public Shared Function Strings(ByVal numLoop As Integer, ByVal aValue As String) As String
        Return New String(aValue, numLoop)
    End Function
    Public Shared Function Left(ByVal value As String, ByVal length As Integer) As String
        Try
            If value.Length > length Then
                Return value.Substring(0, length)
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return value
    End Function
    Public Shared Function Right(ByVal value As String, ByVal length As Integer) As String
        Try
            If value.Length > length Then
                Return value.Substring(value.Length - length, length)
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return value
    End Function
    Public Shared Function GetPaymentMethodByCardType(ByVal cardType As Integer) As Integer
        Select Case cardType
            Case Enum_Payment_Type.Credit_Card    'amex
                Return Enum_Payment_Method.AmEx
            Case Enum_Payment_Type.Master_Card   'master
                Return Enum_Payment_Method.MasterCard
            Case Enum_Payment_Type.Credit_Visa   'visa
                Return Enum_Payment_Method.Visa
            Case Enum_Payment_Type.Discover_Card   'discover
                Return Enum_Payment_Method.Discover
            Case Else
                Return 0
        End Select
    End Function

    Public Shared Function GetCardNameByCardType(ByVal cardType As Integer) As String
        Select Case cardType
            Case 1
                Return "American Express"
            Case 2
                Return "MasterCard"
            Case 3
                Return "Visa"
            Case 6
                Return "Discover"
            Case 10
                Return "Diners"
            Case 12
                Return "JCB"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Mask Credit Card Number
    ''' </summary>
    ''' <param name="cardNumber">Credit Card Number</param>
    ''' <param name="iPayMethod">Pay Method Key suppose it is intial call it so i dont refer web service call b'coz it is CPU cumbersome</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HideCardNumber(ByVal cardNumber As String, Optional iPaymethod As Integer = -1) As String
        Dim maskvalue As String = ""
        Try
            maskvalue = HideCardNumberForLiveryCoachCer(cardNumber, iPaymethod)
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return maskvalue
    End Function

    ''' <summary>
    ''' Mask Credit Card Number for Livery coach Cerberus
    ''' </summary>
    ''' <param name="cardNumber">Crdedit Card Number</param>
    ''' <param name="payMethod">Pay Method Key suppose it is intial call it so i dont refer web service call b'coz it is CPU cumbersome</param>
    ''' <returns></returns>
    Public Shared Function HideCardNumberForLiveryCoachCer(ByVal cardNumber As String, ByVal payMethod As Integer) As String
        ''''When paymethod is cash, invoice or corporate then do not mask the credit card number
        Dim maskvalue As String = ""
        Try
            maskvalue = cardNumber
            If Not payMethod = Enum_Payment_Method.Cash And Not payMethod = Enum_Payment_Method.Invoice And Not payMethod = Enum_Payment_Method.Corporate Then
                maskvalue = Utils.Left(cardNumber, 4)
                For i As Integer = 4 To cardNumber.Length - 5
                    maskvalue = String.Format("{0}X", maskvalue)
                Next
                maskvalue = String.Format("{0}{1}", maskvalue, Utils.Right(cardNumber, 4))
            End If
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return maskvalue
    End Function

    ''' <summary>
    ''' Removes single quote from a string and replaces it with two single quotes.
    ''' </summary>
    ''' <param name="s">String in question</param>
    ''' <returns></returns>
    Shared Function EscQuote(ByVal s As String) As String

        If IsBlank(s) = False Then
            s = s.Replace("'", "''")
        End If
        Return s

    End Function

    ''' <summary>
    ''' Converts an Object to a string. Avoids conversion errors, warnings and blank values.
    ''' </summary>
    ''' <param name="argOrg">Original String</param>
    ''' <returns>String</returns>
    Public Shared Function ObjectToString(ByVal argOrg As Object) As String
        Dim ret As String = ""
        If Utils.IsNull(argOrg) = True Then
            ret = ""
        Else
            ret = argOrg.ToString()
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Converts an Object to a Date. Avoids conversion errors, warnings and blank values.
    ''' </summary>
    ''' <param name="argOrg">Original Date</param>
    ''' <returns>Date</returns>
    Public Shared Function ObjectToDate(ByVal argOrg As Object) As DateTime

        Try
            Dim formats() As String = New String(8) {}
            formats(0) = "MM/dd/yyyy"
            formats(1) = "MM/dd/yy"
            formats(2) = "ddMMMyyyy"
            formats(3) = "dMMMyyyy"
            formats(4) = "yyyy-MM-dd HH:mm tt"
            formats(5) = "yyyy/MM/dd HH:mm tt"
            formats(6) = "MM/dd/yyyy hh:mm tt"
            formats(7) = "MM/dd/yyyy HH:mm"
            formats(8) = "M/dd/yyyy hh:mm:ss tt"
            If Utils.IsNull(argOrg) = False Then
                If IsDate(argOrg) Then Return CDate(argOrg)
                Return DateTime.ParseExact(argOrg.ToString(), formats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            End If
        Catch ex As Exception
            Return DateTime.MinValue
        End Try

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Checks whether any String, Object, Date, etc. is null, DBNull, blank or the minimum date.
    ''' </summary>
    ''' <param name="argObject">argObject</param>
    ''' <returns></returns>
    Public Shared Function IsNull(ByVal argObject As Object) As Boolean

        If IsNothing(argObject) = True Then
            Return True
        ElseIf argObject Is Nothing Then
            Return True
        ElseIf TypeOf argObject Is DateTime Then
            If CType(argObject, DateTime) = DateTime.MinValue Then
                Return True
            End If
        ElseIf IsDBNull(argObject) = True Then
            Return True
        ElseIf TypeOf argObject Is String Then
            Return IsBlank(argObject.ToString())
        End If

        Return False
    End Function

    ''' <summary>
    ''' Is string null or blank
    ''' </summary>
    ''' <param name="s">string to be check</param>
    ''' <returns>true / false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsBlank(ByVal s As String) As Boolean

        If IsNothing(s) = True OrElse s.Trim() = "" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Get GroundPay action key from config.
    ''' </summary>
    '''<returns> Integer </returns>
    ''' <remarks></remarks>
    Public Shared Function GetActionKey() As Integer
        Dim actionKey As Integer = Utils.GetConfigKey("GroundPayActionKey", "2")
        Return actionKey
    End Function

    ''' <summary>
    ''' Format the Date into string.
    ''' </summary>
    '''<returns> String </returns>
    ''' <remarks></remarks>
    Public Shared Function FormatDate(ByVal inputDate As Date, ByVal format As String) As String
        Dim newDate As String = inputDate.ToString(format, System.Globalization.CultureInfo.InvariantCulture)
        Return newDate
    End Function

    ''' <summary>
    ''' Get Data Site KEy from config.
    ''' </summary>
    '''<returns> String </returns>
    ''' <remarks></remarks>
    Public Shared Function GetDataSiteKey() As String
        Dim dataSiteKey As String = Utils.GetConfigKey("DataSiteKey", "YOUR_RECAPTCHA_SITE_KEY")
        Return dataSiteKey
    End Function

    ''' <summary>
    ''' Get Captcha Enabled flag from config.
    ''' </summary>
    '''<returns> Boolean </returns>
    ''' <remarks></remarks>
    Public Shared Function IsCaptchaEnabled() As Boolean
        Dim captchaEnabled As String = Utils.GetConfigKey("EnableCaptcha", "true")
        Try
            If (Not String.IsNullOrEmpty(captchaEnabled)) Then
                Return Boolean.Parse(captchaEnabled)
            End If
        Catch ex As Exception
        End Try
        ' Numbers convert as before; any other word that is not a boolean keeps the default, True.
        Return Not IsNumeric(captchaEnabled) OrElse CBool(captchaEnabled)
    End Function

    ''' <summary>
    ''' Get string by separator i.e. index
    ''' </summary>
    ''' <param name="inputString"></param>
    ''' <param name="separator"></param>
    ''' <param name="index"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SplitStringBySeparator(inputString As String, separator As String, index As Integer, Optional defaultValue As String = "") As String
        Try
            If String.IsNullOrEmpty(inputString) Then
                Return defaultValue
            End If

            If String.IsNullOrEmpty(separator) Then
                If index = 0 Then
                    Return inputString
                End If
                Return defaultValue
            End If

            Dim arraySegments As String() = inputString.Split(New String() {separator}, StringSplitOptions.None)
            If index >= 0 AndAlso index < arraySegments.Length Then
                Return arraySegments(index)
            End If
            Return defaultValue
        Catch
            Return defaultValue
        End Try
    End Function
    Public Shared Function GetCardInfo(ByVal sData As String) As CustAcctHist
        Dim oHist As CustAcctHist = Nothing
        Try
            Dim arr As String() = Split(sData, "[[!]]")

            oHist = New CustAcctHist
            oHist.AcctHistKey = -1
            oHist.CustomerAcct = arr(3).Substring(0, 4) + "XXX" + arr(3).Substring(arr(3).Length - 4)

            oHist.AcctName = arr(4)
            oHist.PayMethod = ObjectToInteger(arr(5))
            oHist.Card_ExpDt = arr(6)
            oHist.Card_Street = arr(7)
            oHist.Card_zip = arr(8)
            oHist.GroundPay_CountryCode = arr(9)
        Catch ex As Exception
            log.Error(ex.ToString())
            oHist = Nothing
        End Try
        Return oHist
    End Function
    Public Shared Function GetCardInfoFromWebDefaultBooking(ByVal scustomerID As String, sConnection As String) As CustAcctHist
        Dim oHist As New CustAcctHist
        Try
            Dim sBookingInfo As String = ""
            sBookingInfo = GetStringCardInfoFromWebDefaultBooking(scustomerID, sConnection)
            Dim arr As String() = sBookingInfo.Split(New String() {"[!]"}, StringSplitOptions.None)
            Dim sPaymethodName As String = "", sCustomerAcct As String = ""
            Dim sCardType As String = "", sAcctName As String = "", sCardExpiry As String = ""
            Dim sHouseNumber As String = "", sZip As String = "", iLength As Integer
            Dim sCountryCode As String = ""

            If arr.Length > 11 Then
                If arr.Length > 2 Then sPaymethodName = arr(2)
                If arr.Length > 3 Then sAcctName = arr(3)
                If arr.Length > 4 Then sCustomerAcct = arr(4)
                If arr.Length > 13 Then sCardType = arr(13)
                If arr.Length > 7 Then sCardExpiry = arr(7)
                If arr.Length > 8 Then sHouseNumber = arr(8)
                If arr.Length > 9 Then sZip = arr(9)

                If Not String.IsNullOrEmpty(sCustomerAcct) AndAlso sCustomerAcct.Length > 8 Then


                    iLength = sCustomerAcct.Length - 8
                    sCustomerAcct = sCustomerAcct.Substring(0, 4) + New String("X"c, iLength) + sCustomerAcct.Substring(sCustomerAcct.Length - 4)

                    If iLength > 9 Then
                        sCustomerAcct = sCustomerAcct.Substring(0, 4) + "XXX" + sCustomerAcct.Substring(sCustomerAcct.Length - 4)
                    End If
                End If

                If arr.Length > 15 Then sCountryCode = arr(15)
                oHist.AcctName = sAcctName
                oHist.PayMethod = sPaymethodName
                oHist.CustomerAcct = sCustomerAcct
                oHist.Card_type = sCardType
                oHist.Card_ExpDt = sCardExpiry
                oHist.Card_Street = sHouseNumber
                oHist.Card_zip = sZip
                oHist.GroundPay_CountryCode = sCountryCode
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return oHist
    End Function
    Public Shared Function HashData(ByVal sCode As String, ByVal sValue As String) As String
        'apply hashing againts data
        Dim sTempData As String = ""
        For i As Integer = 1 To Len(sValue)
            sTempData = sTempData & Chr(Asc(Mid(sValue, i, 1)) + 96 - Asc(UCase(Mid(sCode, 1, 1))))
        Next
        Return Replace(sTempData, "'", "[[!]]")

    End Function

    Public Shared Function UnHashData(ByVal sCode As String, ByVal sValue As String) As String
        'unhash data card information
        Dim sTempData As String = ""
        sValue = Replace(sValue, "[[!]]", "'")
        For i As Integer = 1 To Len(sValue)
            sTempData = sTempData & Chr(Asc(Mid(sValue, i, 1)) - 96 + Asc(UCase(Mid(sCode, 1, 1))))
        Next
        Return sTempData

    End Function
    Friend Shared Function getCardTypeByPayMethod(sConnection As String, sPaymethod As String) As String
        Dim sPaymentName As String = ""
        Try
            Dim sSQL As String = "Select PaymentName from PaymentMethodELROLIA where ID = @Paymethod"
            Using con As New SqlClient.SqlConnection(sConnection)
                con.Open()
                Using cmd As New SqlClient.SqlCommand(sSQL, con)
                    cmd.Parameters.AddWithValue("@Paymethod", sPaymethod)
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        Do While reader.Read()
                            If (Not reader.IsDBNull(reader.GetOrdinal("PaymentName"))) Then
                                sPaymentName = reader("PaymentName")
                            End If
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sPaymentName
    End Function
    ''' <summary>
    ''' Retrieves Customer Default Booking Info from the Customer table
    ''' </summary>
    ''' <returns>string customer default booking info</returns>
    Public Shared Function GetStringCardInfoFromWebDefaultBooking(ByVal scustomerID As String, sConnection As String) As String
        Dim sdefaultCardInfo As String = ""
        Try
            Dim sSQL As String = "SELECT DefaultWebBookingInfo FROM Customer WHERE customerID = @CustomerID"
            Using con As New SqlClient.SqlConnection(sConnection)
                con.Open()
                Using cmd As New SqlClient.SqlCommand(sSQL, con)
                    cmd.Parameters.AddWithValue("@CustomerID", scustomerID)
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        Do While reader.Read()
                            If (Not reader.IsDBNull(reader.GetOrdinal("DefaultWebBookingInfo"))) Then
                                sdefaultCardInfo = reader("DefaultWebBookingInfo")
                            End If
                        Loop
                    End Using
                End Using
            End Using
            If sdefaultCardInfo > "" Then
                sdefaultCardInfo = UnHashData(scustomerID, sdefaultCardInfo)
            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return sdefaultCardInfo
    End Function

    Public Shared Function HasColumn(ByVal dr As SqlClient.SqlDataReader, ByVal columnName As String) As Boolean
        For i As Integer = 0 To dr.FieldCount - 1
            If String.Equals(dr.GetName(i), columnName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
