' Reads and updates payment-request and reservation-extension rows in SQL Server, keyed by invoice
' request number or by trip ID. Every method is Shared and self-contained: it opens its own
' connection from the caller's connection string, runs one parameterized command and disposes
' everything before returning. Calls therefore need no order and share only the logger. Any
' exception is caught and logged rather than thrown, so updates fail silently and reads fall back
' to a fixed default (empty string, 0 or 2). Reads look only at the first row returned.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports log4net
Public Class ResdetailExtensionService
    ''' <summary>
    ''' One logger for the class, named after the declaring type; every catch block writes its
    ''' exception here.
    ''' </summary>
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Sets iDataCustomer to 1 on every Groundpayrequest row with the given invoice request number
    ''' and stamps TimestampGet from dbo.getDBDate() on the database side. No matching row means no
    ''' change and no error.
    ''' </summary>
    Public Shared Sub UpdateiDataCustomer(sInvoiceNumReq As String, sConnectString As String)
        Try
            Dim sqlstr = "UPDATE Groundpayrequest SET iDataCustomer = @iDataCustomer,TimestampGet = dbo.getDBDate() WHERE InvoiceNumReq = @InvoiceNumReq"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    ' The flag is always written as 1 here; CheckiDataCustomerReq reads it back,
                    ' treating NULL as 0.
                    cmd.Parameters.AddWithValue("@iDataCustomer", 1)
                    cmd.Parameters.AddWithValue("@InvoiceNumReq", sInvoiceNumReq)
                    cmd.ExecuteNonQuery()
                End Using
                conn.Close()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a card token on the trip's ResdetailExtension row. It only updates and never inserts,
    ''' so a trip with no extension row is left unchanged. The parameters are named, so the order in
    ''' which the list adds them does not matter.
    ''' </summary>
    Public Shared Sub UpdateGroundPay_CCTokenByTripID(sTripID As String, sGroundPay_CCToken As String, sConnectString As String)
        Try
            Dim sqlstr = "Update ResdetailExtension Set GroundPay_CCToken = @GroundPay_CCToken where tripid = @TripID"
            Dim params As New List(Of KeyValuePair(Of String, Object))
            params.Add(New KeyValuePair(Of String, Object)("@TripID", sTripID))
            params.Add(New KeyValuePair(Of String, Object)("@GroundPay_CCToken", sGroundPay_CCToken))
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    For Each param In params
                        cmd.Parameters.AddWithValue(param.Key, param.Value)
                    Next
                    cmd.ExecuteNonQuery()
                End Using
                conn.Close()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Encrypts the card number inside SQL Server and saves it with the country code on the trip's
    ''' ResdetailExtension row. Opening the symmetric key, the update and closing the key run as one
    ''' batch in one command because an opened key belongs to that session. Splitting them into
    ''' separate commands or connections would leave EncryptByKey without an open key.
    ''' </summary>
    Public Shared Sub updateEncryptedCCDataResdetailExtensionbytripID(tripIdValue As String, CardNumber As String, sGroundPay_CountryCode As String, sConnectString As String)
        Try
            Dim sqlstr = "OPEN SYMMETRIC KEY CCENDE_KEY_01 DECRYPTION BY CERTIFICATE SelleLorCer; "
            sqlstr = $"{sqlstr} UPDATE ResdetailExtension SET EncryptedCCData = EncryptByKey(Key_GUID('CCENDE_KEY_01'), @CardNumber),GroundPay_CountryCode = @GroundPay_CountryCode WHERE TripID = @TripId "
            sqlstr = $"{sqlstr} ; CLOSE SYMMETRIC KEY CCENDE_KEY_01;"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    ' If(..., String.Empty) turns a Nothing argument into an empty string. A
                    ' parameter whose Value is Nothing counts as not supplied and makes the
                    ' command fail.
                    cmd.Parameters.Add("@CardNumber", SqlDbType.VarChar).Value = If(CardNumber, String.Empty)
                    cmd.Parameters.Add("@GroundPay_CountryCode", SqlDbType.VarChar).Value = If(sGroundPay_CountryCode, String.Empty)
                    cmd.Parameters.AddWithValue("@TripId", tripIdValue)
                    cmd.ExecuteNonQuery()
                End Using
                conn.Close()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns addcardfrommail for the trip as text, or an empty string when no row matches, the
    ''' column is NULL or the query fails.
    ''' </summary>
    Public Shared Function GetAddCardFromMailbyTripID(tripID As String, sConnectString As String) As String
        Dim addcardFrommail As String = String.Empty
        Try
            Dim sqlstr = "SELECT addcardfrommail FROM ResdetailExtension WHERE tripID = @tripID"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@tripID", tripID)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("addcardfrommail")) Then
                            addcardFrommail = reader("addcardfrommail").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return addcardFrommail
    End Function
    ''' <summary>
    ''' Combines the live and archived request tables through UNION ALL. Returns 2 when no row is
    ''' found, the stored flag (NULL read as 0) otherwise, and 4 whenever the row's TripID is
    ''' negative, overriding the flag. For example, iDataCustomer 1 with TripID -7 gives 4, and
    ''' iDataCustomer NULL with TripID 12 gives 0.
    ''' </summary>
    Public Shared Function CheckiDataCustomerReq(sInvoiceNumReq As String, sConnectString As String, Optional ByRef dtTimestampSent As Date = Nothing) As Integer
        Dim iData As Integer = 2
        Try
            Dim sqlstr = "select isnull(iDataCustomer,0) iDataCustomer, TripID,TimestampSent  from Groundpayrequest where InvoiceNumReq = @InvoiceNumReq"
            sqlstr = $"{sqlstr} UNION ALL select isnull(iDataCustomer,0) iDataCustomer, TripID,TimestampSent  from GroundPayRequestArchived where InvoiceNumReq = @InvoiceNumReq"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@InvoiceNumReq", sInvoiceNumReq)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        ' Because of isnull in the query, iDataCustomer is never DBNull here, so
                        ' this test in effect only checks that a row exists.
                        If reader.Read() AndAlso Not IsDBNull(reader("iDataCustomer")) Then
                            iData = Convert.ToInt32(reader("iDataCustomer"))
                            ' A NULL TripID makes Convert.ToInt32 throw. The catch then logs it,
                            ' and the method returns the flag already assigned above instead of 2,
                            ' leaving dtTimestampSent as passed in.
                            If Convert.ToInt32(reader("TripID")) < 0 Then
                                iData = 4
                            End If
                            ' The send time goes back through the optional ByRef argument, set
                            ' only when a row was read and its TripID converted.
                            dtTimestampSent = Utils.ObjectToDate(reader("TimestampSent"))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return iData
    End Function
    ''' <summary>
    ''' Returns the iManual flag from the live table only; 0 covers a missing row, a NULL column and
    ''' any failure.
    ''' </summary>
    Public Shared Function GetiManual(sInvoiceNumReq As String, sConnectString As String) As Integer
        Dim iManual As Integer = 0
        Try
            Dim sqlstr = "select ISNULL(iManual,0) iManual  from Groundpayrequest where InvoiceNumReq = @InvoiceNumReq"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@InvoiceNumReq", sInvoiceNumReq)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("iManual")) Then
                            iManual = Convert.ToInt32(reader("iManual"))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return iManual
    End Function

    ''' <summary>
    ''' Returns the account group for the invoice request, or an empty string when nothing is found
    ''' or the query fails.
    ''' </summary>
    Public Shared Function GetAccountGroup(sInvoiceNumReq As String, sConnectString As String) As String
        Dim AccountGroup As String = ""
        Try
            Dim sqlstr = "select ISNULL(AccountGroup,'') AccountGroup  from Groundpayrequest where InvoiceNumReq = @InvoiceNumReq"
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@InvoiceNumReq", sInvoiceNumReq)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("AccountGroup")) Then
                            AccountGroup = reader("AccountGroup").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return AccountGroup
    End Function
    ''' <summary>
    ''' Reads the payment e-mail stored on the trip's extension row; returns an empty string on no
    ''' row, NULL or error.
    ''' </summary>
    Public Shared Function GetGroundPayEmail(sTripID As String, sConnectString As String) As String
        Dim sEmail As String = String.Empty
        Try
            Dim sqlstr = "select isnull( GroundPay_Email,'') GroundPay_Email from ResdetailExtension where tripid= @TripID "
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@TripID", sTripID)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("GroundPay_Email")) Then
                            sEmail = reader("GroundPay_Email").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sEmail
    End Function
    ''' <summary>
    ''' Reads the e-mail from GroundPayRequest by invoice request instead of from the trip
    ''' extension, and does not search the archived table.
    ''' </summary>
    Public Shared Function GetGroundPayEmailByInvoidRequest(sInvoiceNumReq As String, sConnectString As String) As String
        Dim sEmail As String = String.Empty
        Try
            ' The email column is aliased GroundPay_Email, so the reader lookup below must use the
            ' alias.
            Dim sqlstr = "select isnull( email,'') GroundPay_Email from GroundPayRequest where InvoiceNumReq= @InvoiceNumReq "
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@InvoiceNumReq", sInvoiceNumReq)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("GroundPay_Email")) Then
                            sEmail = reader("GroundPay_Email").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sEmail
    End Function
    ''' <summary>
    ''' Returns the country code that the update methods write to the trip's extension row; returns
    ''' an empty string on no row, NULL or error.
    ''' </summary>
    Public Shared Function GetGroundPayCountryCodeByTripID(sTripID As String, sConnectString As String) As String
        Dim sGroundPayCountryCode As String = String.Empty
        Try
            Dim sqlstr = "select isnull( GroundPay_CountryCode,'') GroundPay_CountryCode from ResdetailExtension where tripid= @TripID "
            Using conn As New SqlClient.SqlConnection(sConnectString)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    cmd.Parameters.AddWithValue("@TripID", sTripID)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("GroundPay_CountryCode")) Then
                            sGroundPayCountryCode = reader("GroundPay_CountryCode").ToString()
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return sGroundPayCountryCode
    End Function

    ''' <summary>
    ''' Sets only the country code on the trip's extension row. Unlike the other trip methods, this
    ''' one takes the country code before the trip ID, so swapping the arguments still compiles but
    ''' targets the wrong row or none.
    ''' </summary>
    Public Shared Sub UpdateGroundPayCountryCodeByTripID(sGP_CountryCode As String, sTripID As String, sConnection As String)
        Try
            Dim sqlstr = "Update ResdetailExtension Set GroundPay_CountryCode = @GroundPay_CountryCode where tripid = @TripID"
            Dim params As New List(Of KeyValuePair(Of String, Object))
            params.Add(New KeyValuePair(Of String, Object)("@TripID", sTripID))
            params.Add(New KeyValuePair(Of String, Object)("@GroundPay_CountryCode", sGP_CountryCode))
            Using conn As New SqlClient.SqlConnection(sConnection)
                conn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, conn)
                    For Each param In params
                        cmd.Parameters.AddWithValue(param.Key, param.Value)
                    Next
                    cmd.ExecuteNonQuery()
                End Using
                conn.Close()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub
End Class
