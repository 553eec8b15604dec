' Shared static helpers for the payment pages, all built on short-lived SqlClient connections.
' GetConnectStringByCustCode looks up a customer's database in the central database named by the
' "sqlConnectionStringELROLIA" config entry and returns the first server that answers, and that string
' is then passed to every other method. GetGroundPayInfo combines lcOption settings with the
' VeriSignList record to get gateway credentials and the host, which SendRequestHTTPPost uses to
' POST JSON. Most methods catch their own exceptions, log through the shared log4net logger and
' return a default value, so callers must treat "", "0" or 0 as "not found or failed". The web
' request methods are the exception: their errors reach the caller.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Net
Imports log4net

Public Class Functions
    ''' <summary>
    ''' One log4net logger for the whole class, named after the declaring type, shared by every
    ''' method's error and info logging.
    ''' </summary>
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Returns a ready connection string for the customer's own database, or "" when there is no
    ''' customerGDSInfo row, every candidate server fails the probe, or any error occurs. It tries
    ''' up to three servers in order: DatabaseIP, then DatabaseIPPrimary, then DatabaseIPSecondary.
    ''' Each candidate is checked with CheckDatabaseConnection before it is returned.
    ''' </summary>
    Public Shared Function GetConnectStringByCustCode(ByVal sCustCode As String) As String
        Dim sConnectString = ""

        Try
            Dim sCSDatabase As String
            Dim sGDSIP As String = ""
            Dim sGDSIPPrimary As String = ""
            Dim sGDSIPSecondary As String = ""

            ' Default catalog, used unless the customerGDSInfo row gives a non-empty DatabaseName.
            sCSDatabase = "lcmain"

            Dim sConnectDBNameGDSIPPrimary = "lcmain"
            Dim sConnectDBNameGDSIPSecondary = "lcmain"

            Dim sDBName As String = ""
            ' Placeholders are filled in two stages: credentials once per row, then server and
            ' catalog once per candidate server, so one template serves all three attempts.
            Dim sConnectStringTemplate As String = "Data Source=[DatabaseIP];Initial Catalog=[Catalog];User ID=[UserID];Password=[Password];"

            Dim sSQL = "select CustomerCode, isNull(DatabaseIP,'') DatabaseIP, isNull(DatabasePort,'') DatabasePort, isNull(UserID,'') UserID, isNull(Password,'') Password, "
            sSQL += " isNull(DatabaseIPPrimary,'') DatabaseIPPrimary, isNull(DatabasePortPrimary,'') DatabasePortPrimary, "
            sSQL += " isNull(DatabaseIPSecondary,'') DatabaseIPSecondary, isNull(DatabasePortSecondary,'') DatabasePortSecondary, isnull(DatabaseName,'lcmain') DatabaseName "
            sSQL += " FROM customerGDSInfo WHERE customercode = @CustCode"

            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("sqlConnectionStringELROLIA").ConnectionString)
                connection.Open()

                Dim command As New SqlCommand(sSQL, connection)
                ' A Nothing customer code becomes "" so the parameter always has a value; it then
                ' simply matches no row.
                command.Parameters.AddWithValue("@CustCode", If(sCustCode, ""))
                Dim reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()

                    ' The SQL ISNULL already maps NULL to the default catalog, but a stored empty
                    ' string comes back as "" and the check below keeps the default in that case
                    ' too.
                    sDBName = reader("DatabaseName")
                    If sDBName > "" Then
                        sCSDatabase = sDBName
                        sConnectDBNameGDSIPPrimary = sDBName
                        sConnectDBNameGDSIPSecondary = sDBName
                    End If

                    sConnectStringTemplate = sConnectStringTemplate.Replace("[UserID]", reader("UserID"))
                    sConnectStringTemplate = sConnectStringTemplate.Replace("[Password]", reader("Password"))

                    sGDSIP = reader("DatabaseIP")
                    ' A port is appended only when it is non-empty, not the standard 1433, and the
                    ' server field is non-empty. For example, server "dbhost" with port "1500"
                    ' becomes "dbhost,1500", while port "1433" or "" leaves plain "dbhost".
                    If reader("DatabasePort") & "" <> "1433" And reader("DatabasePort") & "" <> "" And sGDSIP > "" Then
                        sGDSIP &= "," & reader("DatabasePort")
                    End If
                    sGDSIPPrimary = reader("DatabaseIPPrimary")
                    If reader("DatabasePortPrimary") & "" <> "1433" And reader("DatabasePortPrimary") & "" <> "" And sGDSIPPrimary > "" Then
                        sGDSIPPrimary &= "," & reader("DatabasePortPrimary")
                    End If

                    sGDSIPSecondary = reader("DatabaseIPSecondary")
                    If reader("DatabasePortSecondary") & "" <> "1433" And reader("DatabasePortSecondary") & "" <> "" And sGDSIPSecondary > "" Then
                        sGDSIPSecondary &= "," & reader("DatabasePortSecondary")
                    End If

                    sConnectString = sConnectStringTemplate.Replace("[DatabaseIP]", sGDSIP).Replace("[Catalog]", sCSDatabase)
                    ' First attempt: the main server with the main catalog.
                    If CheckDatabaseConnection(sConnectString) Then
                        Return sConnectString
                    Else
                        log.Info("Unable to connect " & sGDSIP)
                        ' The primary is tried only if it differs from the main server string; an
                        ' identical value would just repeat a probe that has already failed.
                        If sGDSIPPrimary <> sGDSIP Then
                            sConnectString = sConnectStringTemplate.Replace("[DatabaseIP]", sGDSIPPrimary).Replace("[Catalog]", sConnectDBNameGDSIPPrimary)
                            If CheckDatabaseConnection(sConnectString) Then
                                Return sConnectString
                            End If
                        End If
                        ' The secondary is compared with the primary, not with the main server;
                        ' it is also tried when the primary was skipped as equal to the main one.
                        If sGDSIPSecondary <> sGDSIPPrimary Then
                            sConnectString = sConnectStringTemplate.Replace("[DatabaseIP]", sGDSIPSecondary).Replace("[Catalog]", sConnectDBNameGDSIPSecondary)
                            If CheckDatabaseConnection(sConnectString) Then
                                Return sConnectString
                            End If
                        End If
                    End If

                End While

                reader.Dispose()
                connection.Close()

            End Using

        Catch ex As Exception
            log.Error(ex)
        End Try

        ' Reached when no row exists, all probes fail, or an exception is logged; callers get an
        ' empty string rather than an exception.
        Return ""

    End Function

    ''' <summary>
    ''' Probes a connection string by opening it and reading server time. It returns True only if
    ''' the open and the query both succeed; any exception, including timeout or bad credentials,
    ''' gives False without logging.
    ''' </summary>
    Public Shared Function CheckDatabaseConnection(strConnect As String) As Boolean

        Try
            Dim sSQL As String = "Select getDate()"

            ' The appended timeout bounds each probe at 10 seconds. This relies on the string
            ' passed in ending with ";", as the template in GetConnectStringByCustCode does.
            Using conn As New SqlClient.SqlConnection(strConnect & "Connection Timeout=10;")
                Dim cmd As New SqlClient.SqlCommand(sSQL, conn)
                conn.Open()
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    ' Returning inside the Using blocks still disposes the reader and the
                    ' connection, so a successful probe leaves no open connection.
                    Return True
                End Using
            End Using

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills the ByRef outputs with gateway username, password, merchant and host for an owner.
    ''' Decrypted "System" options from lcOption take priority for username and password. The
    ''' owner's VeriSignList record supplies the host, the merchant, and the credentials only where
    ''' the options gave nothing. Errors are logged and swallowed, so outputs can stay at the values
    ''' the caller passed in.
    ''' </summary>
    Public Shared Sub GetGroundPayInfo(sConnection As String, sOwner As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sMerchant As String, ByRef sGroundPayHost As String)

        Try
            Dim sGroundPayUserName = LCDecrypt.Decrypt(GetlcOptionValue("defaultconfigs", "DefaultValue_GroundPayUserNameSystem", sConnection))
            Dim sGroundPayPassword = LCDecrypt.Decrypt(GetlcOptionValue("defaultconfigs", "DefaultValue_GroundPayPasswordSystem", sConnection))

            ' Only non-empty decrypted values replace the caller's inputs; an empty option leaves
            ' the output for the VeriSignList fallback below.
            If sGroundPayUserName > "" Then sUsername = sGroundPayUserName
            If sGroundPayPassword > "" Then sPassword = sGroundPayPassword

            Dim sVeriSignList As String = getVeriSignListInfo(sConnection, sOwner)

            If Not String.IsNullOrEmpty(sVeriSignList) Then
                ' The VeriSignList value is one string of fields separated by the literal "[!]".
                ' Fields 19 to 22 (zero-based) are host, username, password and merchant in that
                ' order.
                Dim arrData() As String = sVeriSignList.Split(New String() {"[!]"}, StringSplitOptions.None)
                ' Records with fewer fields are ignored completely, leaving host and merchant
                ' unset.
                If arrData.Length >= 24 Then
                    sGroundPayHost = arrData(19)

                    'If not found in database Default_Value then use info in VeriSignList
                    If sUsername = "" Then sUsername = arrData(20)
                    If sPassword = "" Then sPassword = arrData(21)

                    sMerchant = arrData(22)
                    Dim sMerchantPartnerID = arrData(23)
                    Dim sMerchantPartnerPassword = arrData(24)
                End If
            End If


        Catch ex As Exception
            log.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the raw NameValue of the VeriSignList option for an owner, or "" when there is no
    ''' row or on a logged error. Owner "0" or "" reads the option named "VeriSignList"; any other owner,
    ''' for example "5", reads "VeriSignList5". If several rows match, the last one read wins.
    ''' </summary>
    Public Shared Function getVeriSignListInfo(sConnection As String, sOwner As String) As String
        Dim verisignListInfo As String = ""
        Try

            Using connection As New SqlConnection(sConnection)
                connection.Open()
                Dim strSQL As String = "SELECT Name, NameOption, NameValue, OwnerID, description FROM LcOption WHERE Name = 'defaultconfigs' and NameOption = 'VeriSignList" & IIf(Val(sOwner) <> 0, sOwner, "") & "'"
                Using cmd As New SqlCommand(strSQL, connection)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            verisignListInfo = dr("NameValue").ToString()
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return verisignListInfo
    End Function

    ''' <summary>
    ''' Returns the OwnerID of the first resdetailline row for the trip. Returns "0" when the trip
    ''' has no rows or the query fails, which getVeriSignListInfo then treats as the default,
    ''' unsuffixed list.
    ''' </summary>
    Public Shared Function GetOwnerIDByTripID(sConnection As String, tripID As Integer) As String
        Dim ownerID As String = "0"
        Try
            Using connection As New SqlConnection(sConnection)
                connection.Open()

                Dim strSQL As String = "SELECT TOP 1 OwnerID FROM resdetailline WHERE TripID = @TripID"

                Using cmd As New SqlCommand(strSQL, connection)
                    cmd.Parameters.AddWithValue("@TripID", tripID)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            ownerID = dr("OwnerID").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return ownerID
    End Function

    ''' <summary>
    ''' POSTs a JSON body with the given extra headers and returns the raw response. It has no error
    ''' handling, so network errors and WebException from error status codes reach the caller. The
    ''' caller must also dispose the returned response.
    ''' </summary>
    Public Shared Function CreateWebRequest(url As String, headers As Dictionary(Of String, String), postData As String) As WebResponse
        Dim request As WebRequest = WebRequest.Create(url)
        request.Method = "POST"
        request.ContentType = "application/json"

        ' Add headers to the request
        For Each header In headers
            request.Headers.Add(header.Key, header.Value)
        Next

        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
        ' ContentLength must be set from the UTF-8 byte count, not the character count, before the
        ' request stream is opened; non-ASCII text makes the two differ.
        request.ContentLength = byteArray.Length

        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using

        Return request.GetResponse()
    End Function


    ''' <summary>
    ''' Gateway POST. It looks up the owner's credentials and host via GetGroundPayInfo, prefixes
    ''' the host to the relative url, and sends the credentials as request headers with a JSON body.
    ''' Like CreateWebRequest it does not catch exceptions, and the caller owns the returned
    ''' response.
    ''' </summary>
    Public Shared Function SendRequestHTTPPost(url As String, postData As String, sConnection As String, ownerID As String) As WebResponse
        Dim sUsername As String = ""
        Dim sPassword As String = ""
        Dim sMerchant As String = ""
        Dim sGroundHost As String = ""

        GetGroundPayInfo(sConnection, ownerID, sUsername, sPassword, sMerchant, sGroundHost)
        ' The host and path are joined with "/". Whatever slashes the host value and the path
        ' already carry are kept as they are.
        url = $"{sGroundHost}/{url}"

        ' Create a new HttpWebRequest object.
        Dim request As WebRequest = WebRequest.Create(url)

        ' Set the request method to POST
        request.Method = "POST"
        request.ContentType = "application/json"

        ' Set headers if needed
        Dim useHeaders As Boolean = True
        ' Credentials travel only in these headers; the body carries only postData. If
        ' GetGroundPayInfo failed, the header values are empty strings.
        Dim headers As New Dictionary(Of String, String)

        headers.Add("Username", sUsername)
        headers.Add("Password", sPassword)
        headers.Add("Merchant", sMerchant)
        headers.Add("Language-Preference-Tag", "en-US")
        headers.Add("Language-Preference-Tag-Merchant", "en-US")

        If useHeaders Then
            For Each header As KeyValuePair(Of String, String) In headers
                request.Headers.Add(header.Key, header.Value)
            Next
        End If

        'Writing data to the POST request steam.
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
        request.ContentLength = byteArray.Length
        Using dataStream As Stream = request.GetRequestStream()
            ' Write the data to the request stream.
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using

        Dim response As WebResponse = request.GetResponse()
        Return response

    End Function

    ''' <summary>
    ''' Returns the database server's current time as text, or "" on a logged failure. The text
    ''' format comes from ToString on the returned value, so it follows the current culture rather
    ''' than a fixed pattern.
    ''' </summary>
    Public Shared Function GetDateTimeStamp(sConnectString As String) As String
        Dim sDateTimeStamp As String = ""

        Try
            Dim sSQL As String = "SELECT GETDATE() AS DateTimeStamp"

            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()

                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSQL, conn)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        If dr.Read() Then
                            sDateTimeStamp = dr("DateTimeStamp").ToString()
                        End If

                    End Using
                End Using
            End Using

        Catch ex As Exception
            log.Error(ex)
        End Try

        Return sDateTimeStamp

    End Function

    ''' <summary>
    ''' Masks a card number for display, but only for pay methods 1, 2, 3, 6, 10 and 12. Any other
    ''' method, or an empty value, gets the trimmed input back unchanged. iNumberOfX chooses the
    ''' layout: -1 keeps the last five characters behind a length-based X prefix, 0 keeps the first
    ''' four and last four with three X between them, and any other value keeps the last five behind
    ''' that many X.
    ''' </summary>
    Public Shared Function FormatCreditCardNumber(ByVal sValue As String, ByVal iPaymethod As Integer, Optional ByVal iNumberOfX As Integer = 0) As String
        Dim sResult As String
        Dim sTemp As String
        sTemp = Trim(sValue)
        sResult = sTemp
        If sResult > "" And (iPaymethod = 1 Or iPaymethod = 2 Or iPaymethod = 3 Or iPaymethod = 6 Or iPaymethod = 10 Or iPaymethod = 12) Then
            Select Case iNumberOfX
                Case -1
                    ' The prefix length is the trimmed length minus five. For a 16-character
                    ' number, 11 X characters are requested and the last 5 digits are kept.
                    sResult = String.Format("{0}{1}", Utils.Strings(Len(sTemp) - 5, "X"), Microsoft.VisualBasic.Strings.Right(sTemp, 5))
                Case 0
                    ' For a 16-digit number this keeps 4 + 4 digits and shows 3 X, so the result
                    ' is 11 characters long whatever the input length.
                    sResult = String.Format("{0}{1}{2}", Utils.Left(sTemp, 4), Utils.Strings(3, "X"), Utils.Right(sTemp, 4))
                Case Else
                    sResult = String.Format("{0}{1}", Utils.Strings(iNumberOfX, "X"), Microsoft.VisualBasic.Strings.Right(sTemp, 5))
            End Select
        End If
        FormatCreditCardNumber = sResult
    End Function

    ''' <summary>
    ''' Inserts one CustEventLog row stamped with the database server's time, not the web server's
    ''' clock. It returns the rows affected (1 on success) or 0 when the insert fails and is logged.
    ''' </summary>
    Public Shared Function InsertCustEventLog(cusLog As CustEventLog, sConnectString As String) As Integer

        Dim iResult As Integer = 0

        Try
            Using connection As New SqlConnection(sConnectString)
                connection.Open()

                ' Prepare the SQL statement
                Dim sqlStatement As String = "INSERT INTO CustEventLog (OperatorID, DateTimeStamp, CustomerID, Category, FromData, ToData) VALUES (@OperatorID, GetDate(), @CustomerID, @Category, @FromData, @ToData)"

                ' Create a SqlCommand object
                Using command As New SqlCommand(sqlStatement, connection)

                    ' Map the model properties to the SQL parameters
                    command.Parameters.AddWithValue("@OperatorID", cusLog.OperatorID)
                    command.Parameters.AddWithValue("@CustomerID", cusLog.CustomerID)
                    command.Parameters.AddWithValue("@Category", cusLog.Category)
                    command.Parameters.AddWithValue("@FromData", cusLog.FromData)
                    command.Parameters.AddWithValue("@ToData", cusLog.ToData)

                    ' Execute the SQL statement
                    iResult = command.ExecuteNonQuery()

                End Using
            End Using
        Catch ex As Exception
            ' Handle exceptions
            log.Error(ex.ToString)
        End Try

        Return iResult
    End Function

    ''' <summary>
    ''' Runs arbitrary SQL text and returns the first column of the first row as a string. Any
    ''' failure, including the connection or the conversion, is logged and leaves the "" default.
    ''' The SQL is executed as given, with no parameters.
    ''' </summary>
    Public Shared Function ExecuteScalarQuery(ByVal sSQL As String, ByVal sConnectString As String) As String
        Dim sResult As String = ""

        Try
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand(sSQL, conn)
                    sResult = CStr(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try
        Return sResult
    End Function


    ''' <summary>
    ''' Builds an order ID from the trip ID, the letter "Z" and a 12-digit yyMMddHHmmss timestamp,
    ''' then pads it with random characters up to iLength. For example, trip "123" gives 16
    ''' characters before padding, so iLength 20 adds 4 random characters. If the base is already
    ''' iLength or longer, the loop does not run and nothing is cut.
    ''' </summary>
    Public Shared Function GenerateOrderID(iLength As Integer, sTripID As String) As String
        GenerateOrderID = ""
        Try
            ' Reseeds the VB random generator from the system timer so successive calls do not
            ' repeat the same padding sequence.
            Randomize()
            Dim i As Integer
            Dim sOrderID As String = ""
            Dim sTimestamp As String = ""
            sTimestamp = String.Format("{0:yyMMddHHmmss}", Now())
            sOrderID = sTripID + "Z" + sTimestamp

            For i = 1 To iLength - Len(sOrderID)
                ' Rnd returns a value in [0, 1), so the index falls in 1 to 36 and every character
                ' comes from the 36-symbol digit-and-uppercase set.
                sOrderID = sOrderID + Mid("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Int(Rnd(1) * Len("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ")) + 1, 1)
            Next
            GenerateOrderID = sOrderID
            log.Info("GenerateOrderID: " + GenerateOrderID)
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try

        Return GenerateOrderID
    End Function

    ''' <summary>
    ''' Reads one lcOption value by Name and NameOption. It returns sDefaultValue when there is no
    ''' row or on a logged error; if several rows match, the last one read wins.
    ''' </summary>
    Public Shared Function GetUserPreference(sName As String, sNameOption As String, sConnectString As String, Optional sDefaultValue As String = "") As String
        Dim sResult As String
        sResult = sDefaultValue

        Try
            Dim sSQL As String = "select isnull(Namevalue,'') Namevalue from lcOption where Name = @Name and NameOption = @NameOption"

            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand(sSQL, conn)
                    cmd.Parameters.AddWithValue("@Name", sName)
                    cmd.Parameters.AddWithValue("@NameOption", sNameOption)

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        While dr.Read()
                            sResult = dr.Item("Namevalue")
                        End While

                    End Using

                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Maps a gateway operation name to its URL path. ClearTextToken and Charge come from lcOption
    ''' settings; the other operations are fixed paths. An unknown sType returns "".
    ''' </summary>
    Public Shared Function GetURLGroundPay(ByVal sType As String, sConnectString As String, Optional sTokenID As String = "") As String
        Dim sUrl As String = ""

        Try
            Select Case sType
                Case Is = "ClearTextToken"
                    sUrl = GetUserPreference("DefaultSystem!!!GroundPayInfo", "URLToken", sConnectString)
                Case Is = "Charge"
                    sUrl = GetUserPreference("DefaultSystem!!!GroundPayInfo", "URLTransactioncharge", sConnectString)
                Case Is = "Token"
                    sUrl = "/api/token/card/hostedPaymentsAccountId/create"
                Case Is = "GetAuthenKey"
                    sUrl = "/api/authenticationKey/hostedPaymentsAccountId/create"
                Case Is = "authorize"
                    sUrl = "/api/transaction/card/hostedPaymentsAccountId/authorize"
                Case "UpdateToken"
                    ' Drops the first 4 and last 4 characters of the token, so a 20-character
                    ' token gives its middle 12. A token shorter than 8 characters, including the
                    ' default "", throws inside Substring; that error is logged and "" is
                    ' returned.
                    sUrl = String.Format("/api/token/{0}/update", sTokenID.Trim().Substring(4, sTokenID.Trim().Length - 8))
            End Select
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try

        Return sUrl
    End Function

    ''' <summary>
    ''' Reads the customer's iLiveryWebServiceURL from the Customer table on the supplied
    ''' connection. Returns String.Empty when the row is missing or on a logged error.
    ''' </summary>
    Public Shared Function GetILiveryWebServiceURL(ByVal sCustCode As String, ByVal strConnection As String) As String
        Dim url As String = String.Empty
        Dim sSql As String = "SELECT iLiveryWebServiceURL FROM Customer WHERE CustCode = @CustCode"

        Try
            Using conn As New SqlClient.SqlConnection(strConnection)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand(sSql, conn)
                    cmd.Parameters.AddWithValue("@CustCode", sCustCode)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            url = dr("iLiveryWebServiceURL").ToString()
                        End If

                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error("Error in GetILiveryWebServiceURL: " & ex.Message, ex)
        End Try

        Return url
    End Function

    ''' <summary>
    ''' Same pattern as InsertCustEventLog, but writes to EventLogMaintenance with a Title and no
    ''' CustomerID. It returns rows affected, or 0 on a logged failure.
    ''' </summary>
    Public Shared Function InsertEventLogMaintenance(cusLog As CustEventLog, sConnectString As String) As Integer

        Dim iResult As Integer = 0

        Try
            Using connection As New SqlConnection(sConnectString)
                connection.Open()

                ' Prepare the SQL statement
                Dim sqlStatement As String = "INSERT INTO EventLogMaintenance (OperatorID, DateTimeStamp, Category, FromData, ToData,Title) VALUES (@OperatorID, GetDate(),  @Category, @FromData, @ToData,@Title)"

                ' Create a SqlCommand object
                Using command As New SqlCommand(sqlStatement, connection)

                    ' Map the model properties to the SQL parameters
                    command.Parameters.AddWithValue("@OperatorID", cusLog.OperatorID)
                    command.Parameters.AddWithValue("@Category", cusLog.Category)
                    command.Parameters.AddWithValue("@FromData", cusLog.FromData)
                    command.Parameters.AddWithValue("@ToData", cusLog.ToData)
                    command.Parameters.AddWithValue("@Title", cusLog.Title)

                    ' Execute the SQL statement
                    iResult = command.ExecuteNonQuery()

                End Using
            End Using
        Catch ex As Exception
            ' Handle exceptions
            log.Error(ex.ToString)
        End Try

        Return iResult
    End Function
    ''' <summary>
    ''' Returns how many hours a payment link stays valid: the lcOption value if present, otherwise
    ''' 24.
    ''' </summary>
    Public Shared Function GetExprireInHour(sConnectString As String) As Integer

        Dim iHour As Integer = 24
        ' When the devtest config key equals 1, the method returns 1000 hours at once and skips
        ' the database read entirely.
        If Utils.GetConfigKey("devtest", "0") = 1 Then
            Return 1000
        End If
        Try
            Dim sSQL As String = "select NameValue from lcOption where Name ='DefaultSystem!!!GroundPayInfo' and NameOption ='ThelinkwillexpireinXhours'"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(sSQL, conn)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            ' A non-numeric value makes Convert.ToInt32 throw before the
                            ' assignment, so the 24-hour default survives and the error is logged.
                            iHour = Convert.ToInt32(dr("NameValue"))
                        End If

                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try

        Return iHour
    End Function

    ''' <summary>
    ''' Fills a dropdown with countries that have a non-empty GroundPayCountry code, sorted by name.
    ''' Each item shows the name as text and holds the code as value. The item whose text (iType 0)
    ''' or value (iType 1) equals sCountryCodeSelected is then selected.
    ''' </summary>
    Public Shared Sub LoadCountryList(sConnection As String, ByRef ddlCountry As DropDownList, ByVal sCountryCodeSelected As String, Optional iType As Integer = 0)
        Try
            ' Cleared first so repeated calls on postback do not duplicate items.
            ddlCountry.Items.Clear()
            Dim strSQL As String = "select Name,GroundPayCountry  from Country where ISNULL(GroundPayCountry,'') > '' order by Name"
            Using conn As New SqlClient.SqlConnection(sConnection)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, conn)

                    Dim dr As SqlDataReader

                    dr = cmd.ExecuteReader

                    If (dr.HasRows) Then

                        While dr.Read()
                            Dim sName As String = dr("Name").ToString
                            Dim sCode As String = dr("GroundPayCountry").ToString
                            If Not String.IsNullOrEmpty(sName) AndAlso Not String.IsNullOrEmpty(sCode) Then
                                Dim item = New System.Web.UI.WebControls.ListItem(sName, sCode)
                                ddlCountry.Items.Add(item)
                            End If

                        End While
                    End If
                End Using
            End Using
            ' A blank selection falls back to the United States: its code "US" for iType 1, its
            ' display name for iType 0, which compares display names.
            If sCountryCodeSelected = "" Then sCountryCodeSelected = IIf(iType = 1, "US", "United States")
            If sCountryCodeSelected > "" Then
                For Each it As ListItem In ddlCountry.Items
                    Dim strCountry = it.Text
                    If iType = 1 Then
                        strCountry = it.Value
                    End If
                    If strCountry = sCountryCodeSelected Then
                        it.Selected = True
                        ' Stopping at the first match keeps a single item selected, which a
                        ' DropDownList requires when it renders.
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the "save as" dropdown from the pipe-delimited DefaultValue_CreditCardSaveAsOwner
    ''' option. A leading blank item is added when the option has a value, then one item per
    ''' segment. For example, "A|B" gives "", "A", "B". A missing option still yields one blank
    ''' item, because splitting "" returns a single empty element.
    ''' </summary>
    Public Shared Sub GetCardTypeSaveAs(sConnection As String, ByRef ddlSaveAs As DropDownList, Optional selectedValue As String = "")

        Try
            Dim strValue As String = ""

            Dim strSQL As String = String.Format("select * from lcOption where  name = 'defaultconfigs' and nameoption like 'DefaultValue_CreditCardSaveAsOwner'")
            Using connection As New SqlConnection(sConnection)
                connection.Open()

                Dim cmd As New SqlCommand(strSQL, connection)
                Using dr As SqlDataReader = cmd.ExecuteReader
                    If dr.Read() Then

                        strValue = dr("NameValue")

                    End If
                End Using
                cmd.Dispose()
            End Using

            ddlSaveAs.Items.Clear()


            Dim data As String = strValue
            Dim saveASListItem As New System.Web.UI.WebControls.ListItem()

            If Not data.Equals("") Then
                saveASListItem.Text = ""
                saveASListItem.Value = ""
                ddlSaveAs.Items.Add(saveASListItem)

            End If

            Dim arrSaveAs As String() = data.Split(New [Char]() {"|"c})

            Dim i As Integer

            For i = 0 To arrSaveAs.Length - 1

                saveASListItem = New System.Web.UI.WebControls.ListItem()

                saveASListItem.Text = arrSaveAs(i)
                saveASListItem.Value = arrSaveAs(i)
                ddlSaveAs.Items.Add(saveASListItem)

            Next i

            ' Selection matches on item text, and only the first matching item is selected, for
            ' the same single-selection rule as the country list.
            If selectedValue > "" Then
                For Each item As ListItem In ddlSaveAs.Items
                    Dim strItem = item.Text
                    If strItem = selectedValue Then
                        item.Selected = True
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the sDefaultcountry option. The "USA" default survives only if the lookup throws;
    ''' otherwise the returned string replaces it.
    ''' </summary>
    Public Shared Function GetDefaultCountry(sConnection As String) As String
        Dim sCountry As String = "USA"
        Try

            Dim strSQL As String = "select NameValue from lcOption where NameOption = 'sDefaultcountry'"
            sCountry = Utils.ObjectToString(Functions.ExecuteScalarQuery(strSQL, sConnection))

        Catch ex As Exception
            log.Error(ex)
        End Try

        Return sCountry
    End Function

    ''' <summary>
    ''' Returns the HideGroundPayCaptCha option, mapping an empty result to "1". Both a missing row
    ''' and a failed query therefore end up as "1".
    ''' </summary>
    Public Shared Function GetHideCaptcha(sConnection As String) As String
        Dim sHideCaptcha As String = "1"
        Try

            Dim strSQL As String = "select top 1 NameValue from lcOption where NameOption = 'HideGroundPayCaptCha' and Name = 'DefaultSystem!!!GroundPayInfo'"
            sHideCaptcha = Utils.ObjectToString(Functions.ExecuteScalarQuery(strSQL, sConnection))
            If sHideCaptcha = "" Then sHideCaptcha = "1"

        Catch ex As Exception
            log.Error(ex)
        End Try

        Return sHideCaptcha
    End Function

    ''' <summary>
    ''' Inserts one EventLog row for a trip, using the database server's time. No result is
    ''' returned, so the caller cannot tell a failed insert, which is only logged, from a successful
    ''' one.
    ''' </summary>
    Public Shared Sub InsertEventLog(eventLog As EventLog, sConnectString As String)

        Try

            'lets insert a new record

            Dim sqlStatement As String = "INSERT INTO EventLog (DateTimeStamp, OperatorID, TripID, Category, FromData, ToData) VALUES (GETDATE(), @OperatorID, @TripID, @Category, @FromData, @ToData)"

            Using connection As New SqlClient.SqlConnection(sConnectString)
                connection.Open()

                Using sqlCommand As New SqlClient.SqlCommand(sqlStatement, connection)

                    ' Map the model properties to the SQL parameters
                    sqlCommand.Parameters.AddWithValue("@OperatorID", eventLog.OperatorID)
                    sqlCommand.Parameters.AddWithValue("@TripID", eventLog.TripID)
                    sqlCommand.Parameters.AddWithValue("@Category", eventLog.Category)
                    sqlCommand.Parameters.AddWithValue("@FromData", eventLog.FromData)
                    sqlCommand.Parameters.AddWithValue("@ToData", eventLog.ToData)


                    ' Execute the SQL statement
                    sqlCommand.ExecuteNonQuery()

                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 when the first DefaultConfigs row has a non-zero MilitaryTime value, and 0
    ''' otherwise. It also returns 0 when the table is empty, the value is NULL (mapped to 0 in
    ''' SQL), or the query fails.
    ''' </summary>
    Public Shared Function IsMilitaryTime(sConnectString As String) As Integer
        Dim sResult = 0
        Try
            Dim sSQL As String = "select isNull(MilitaryTime,0) from DefaultConfigs "

            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()

                Dim cmd As New SqlClient.SqlCommand(sSQL, conn)

                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() AndAlso dr.GetValue(0) <> 0 Then
                        sResult = 1
                    End If
                    dr.Close()
                End Using
                cmd.Dispose()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Same lookup as GetUserPreference with a fixed "" default. GetGroundPayInfo uses it to read
    ''' the encrypted credential options.
    ''' </summary>
    Public Shared Function GetlcOptionValue(sName As String, sNameOption As String, sConnectString As String) As String
        Dim sResult As String
        sResult = ""

        Try
            Dim sSQL As String = "select isnull(Namevalue,'') Namevalue from lcOption where Name = @Name and NameOption = @NameOption"

            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand(sSQL, conn)
                    cmd.Parameters.AddWithValue("@Name", sName)
                    cmd.Parameters.AddWithValue("@NameOption", sNameOption)

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        While dr.Read()
                            sResult = dr.Item("Namevalue")
                        End While

                    End Using

                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Fills the month dropdown with a "Select" placeholder (value "0") followed by "01" to "12" as
    ''' both text and value. Returns False only if populating fails and is logged.
    ''' </summary>
    Public Shared Function LoadDataExpirationMonth(ByRef ddlMonth As DropDownList) As Boolean

        Try

            ddlMonth.Items.Clear()
            ddlMonth.Items.Add(New ListItem("Select", "0"))

            For month As Integer = 1 To 12
                ddlMonth.Items.Add(New ListItem(month.ToString("00"), month.ToString("00")))

            Next
            Return True
        Catch ex As Exception
            log.Error(ex)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Fills the year dropdown with a "Select" placeholder (value "0") and the current year through
    ''' 30 years ahead, inclusive: 31 years, 32 items in total.
    ''' </summary>
    Public Shared Sub LoadDataExpirationYear(ByRef ddlYear As DropDownList)

        Try

            ddlYear.Items.Clear()
            ddlYear.Items.Add(New ListItem("Select", "0"))

            For i As Integer = DateTime.Now.Year To (DateTime.Now.Year) + 30
                ddlYear.Items.Add(New ListItem(i.ToString, i.ToString))
            Next

        Catch ex As Exception
            log.Error(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Removes only space characters; dashes and other separators are kept. A Nothing input throws,
    ''' because Replace is called on it.
    ''' </summary>
    Public Shared Function RemoveCardSpaces(cardNumber As String) As String
        Return cardNumber.Replace(" ", "")
    End Function

    ''' <summary>
    ''' Styles the label inline and shows BuildInfo.SiteVersion as plain text, so the value is
    ''' HTML-encoded rather than rendered as markup.
    ''' </summary>
    Public Shared Sub SetVersionLable(ByRef lbVersion As HtmlGenericControl)
        Try
            lbVersion.Style.Add("width", "100%")
            lbVersion.Style.Add("text-align", "center")
            lbVersion.Style.Add("margin-top", "30px")
            lbVersion.Style.Add("font-size", "13px")
            lbVersion.InnerText = BuildInfo.SiteVersion
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub


    ''' <summary>
    ''' True only when VeriSignBindStreetZip returns exactly "1"; any other value, including the "0"
    ''' default, gives False.
    ''' </summary>
    Public Shared Function GetEnforceEnteringStreetAddressAndZIP(sConnection As String) As Boolean
        Dim bresult As Boolean = False
        Try
            Dim strValue = VeriSignBindStreetZip(sConnection)
            If strValue = "1" Then
                Return True
            End If
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try

        Return bresult
    End Function

    ''' <summary>
    ''' Reads one flag character from the defaultconfigs DefaultValue string: SQL SUBSTRING is
    ''' 1-based, so position 19 is the 19th character. Returns "0" when there is no row or the query
    ''' fails and is logged.
    ''' </summary>
    Public Shared Function VeriSignBindStreetZip(sConnectString As String) As String
        Dim sValue As String = "0"
        Try
            Dim sSQL As String = "select substring(namevalue,19,1) Namevalue from lcoption where name = 'defaultconfigs' and nameoption = 'DefaultValue'"

            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand(sSQL, conn)

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        While dr.Read()
                            sValue = dr.Item("Namevalue")

                        End While

                    End Using

                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' True when the default country is "canada" in any letter case, otherwise False. The initial
    ''' True remains only if the comparison throws, and that error is logged.
    ''' </summary>
    Public Shared Function IsFullSteamCA(sConnectString As String) As Boolean
        IsFullSteamCA = True
        Try
            Dim sDefaultCountry As String = GetDefaultCountry(sConnectString)
            If sDefaultCountry.ToLower() = "canada" Then
                IsFullSteamCA = True
            Else
                IsFullSteamCA = False
            End If
        Catch ex As Exception
            log.Error(ex.ToString)
        End Try
        Return IsFullSteamCA
    End Function
    ''' <summary>
    ''' Reads the customer's display name from the central database named by the
    ''' "sqlConnectionStringELROLIA" config entry, not from the customer database. PublicName is used
    ''' unless it is NULL or blank, in which case Name is used.
    ''' </summary>
    Public Shared Function GetCompanyName(sCustCode As String) As String
        Dim sCompanyName As String = ""

        Try
            Dim sConnectCS As String = ConfigurationManager.ConnectionStrings("sqlConnectionStringELROLIA").ConnectionString
            If sConnectCS > "" Then
                Dim sSQL As String = "SELECT CASE WHEN PublicName IS NULL OR PublicName = '' THEN Name  ELSE PublicName END FROM Customer WHERE CustCode = @CustCode"
                Using conn As New SqlClient.SqlConnection(sConnectCS)
                    conn.Open()

                    Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSQL, conn)
                        cmd.Parameters.AddWithValue("@CustCode", If(sCustCode, ""))
                        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                            If dr.Read() Then
                                sCompanyName = dr(0).ToString()
                            End If
                        End Using
                    End Using
                End Using


            End If
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try

        Return sCompanyName
    End Function

    ''' <summary>
    ''' Returns the customer's OwnerID as text. NULL becomes 0 in SQL, and "0" is also returned when
    ''' the customer is missing or the query fails. GetCompanyInfo and GetCompanyPolicy build
    ''' lcOption names from this value.
    ''' </summary>
    Public Shared Function GetOwnerIDByCustomerID(sConnection As String, customerid As Integer) As String
        Dim ownerID As String = "0"
        Try
            Using connection As New SqlConnection(sConnection)
                connection.Open()

                Dim strSQL As String = "SELECT isnull(ownerid,0) OwnerID FROM Customer WHERE customerid = @CustomerID"

                Using cmd As New SqlCommand(strSQL, connection)
                    cmd.Parameters.AddWithValue("@CustomerID", customerid)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            ownerID = dr("OwnerID").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return ownerID
    End Function

    ''' <summary>
    ''' Returns the customer's Company column, "" when it is NULL, missing, or the query fails.
    ''' </summary>
    Public Shared Function GetCompanyNameByCustomerID(sConnection As String, customerid As Integer) As String
        Dim sCompany As String = ""
        Try
            Using connection As New SqlConnection(sConnection)
                connection.Open()

                Dim strSQL As String = "SELECT isnull(Company,'') Company FROM Customer WHERE customerid = @CustomerID"

                Using cmd As New SqlCommand(strSQL, connection)
                    cmd.Parameters.AddWithValue("@CustomerID", customerid)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            sCompany = dr("Company").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sCompany
    End Function
    ''' <summary>
    ''' Collects the owner's company details into a dictionary keyed by suffix (Address, Phone and
    ''' so on), reading the text from the nameOption column. The customerid string is converted to
    ''' Integer when passed on; a non-numeric value throws and the dictionary comes back empty.
    ''' </summary>
    Public Shared Function GetCompanyInfo(customerid As String, sConnection As String, slanguage As String) As Dictionary(Of String, String)
        Dim dctCompanyInfo As New Dictionary(Of String, String)
        Try

            Dim ownerID = GetOwnerIDByCustomerID(sConnection, customerid)
            Dim sCompany = GetCompanyNameByCustomerID(sConnection, customerid)
            ' The LIKE prefix also matches longer owner IDs; for example, owner 1 also matches
            ' "MyCompany12…". The exact Case labels below discard those rows.
            Dim sSql As String = "select * from lcoption where name like 'MyCompany" & ownerID & "%'"

            Using connection As New SqlConnection(sConnection)
                Using cmd As New SqlCommand(sSql, connection)
                    connection.Open()
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            Do While dr.Read()
                                Select Case dr("Name")
                                    Case "MyCompany" & ownerID & "Address"
                                        ' Dictionary.Add throws on a duplicate key. A second row
                                        ' with the same Name ends the loop, and the outer handler
                                        ' returns the entries collected so far.
                                        dctCompanyInfo.Add("Address", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "CityStateZipCode"
                                        dctCompanyInfo.Add("CityStateZipCode", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "Email"
                                        dctCompanyInfo.Add("Email", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "Fax"
                                        dctCompanyInfo.Add("Fax", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "Phone"
                                        dctCompanyInfo.Add("Phone", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "License"
                                        dctCompanyInfo.Add("License", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "FullTitle"
                                        dctCompanyInfo.Add("FullTitle", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "TollFree"
                                        dctCompanyInfo.Add("TollFree", dr("nameOption"))
                                    Case "MyCompany" & ownerID & "ShortTitle"
                                        dctCompanyInfo.Add("ShortTitle", dr("nameOption"))
                                    Case Else

                                End Select

                            Loop
                        End If
                    End Using
                    cmd.Dispose()
                    connection.Close()
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return dctCompanyInfo
    End Function


    ''' <summary>
    ''' Joins the owner's numbered policy lines into one string. It reads rows named
    ''' MyCompany{owner}Policy{n}, orders them by n, trims each value from the NameOption column,
    ''' and joins them with single spaces. Any error is swallowed without logging and gives "".
    ''' </summary>
    Public Shared Function GetCompanyPolicy(customerid As String, sConnection As String) As String
        Dim PolicyInfo As String = ""
        Try
            Dim ownerID = GetOwnerIDByCustomerID(sConnection, customerid)

            Dim sSql As String = "select * from lcoption where name like 'MyCompany" & ownerID & "Policy%'"
            ' Sorted by integer, so Policy2 comes before Policy10, which a string sort would not
            ' do. For example, Policy1 "A ", Policy10 "C" and Policy2 "B" give "A B C".
            Dim dctCompanyPolicy As New SortedDictionary(Of Integer, String)

            Dim policiesText As New Text.StringBuilder()
            Using connection As New SqlConnection(sConnection)
                Using cmd As New SqlCommand(sSql, connection)

                    connection.Open()
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            Dim key As Integer
                            Dim sName As String
                            Dim val As String
                            Do While dr.Read()
                                sName = dr.Item("Name").ToString
                                ' The text after the last "Policy" is converted to Integer. A
                                ' non-numeric suffix throws, is logged, and the method returns ""
                                ' because PolicyInfo is set only after the loop finishes.
                                key = sName.Substring(sName.LastIndexOf("Policy") + 6)
                                ' Item assignment overwrites on a repeated number, so with
                                ' duplicates the last row read is the one kept.
                                dctCompanyPolicy.Item(key) = dr("NameOption").ToString
                            Loop

                            For Each policy As KeyValuePair(Of Integer, String) In dctCompanyPolicy
                                val = policy.Value.Trim()
                                If (policiesText.Length > 0) Then
                                    policiesText.Append(" ")
                                End If
                                policiesText.Append(val)

                            Next

                        End If
                    End Using
                    cmd.Dispose()
                    connection.Close()
                End Using
            End Using
            PolicyInfo = policiesText.ToString

        Catch ex As Exception
            log.Error(ex)
        End Try
        Return PolicyInfo
    End Function

End Class
