' Loads one trip's reservation row into a ResDetailLine and writes card and down-payment details
' back by trip ID. GetTripByID opens a connection, runs one parameterized query and passes the
' reader, already positioned on the first row, to CreateResDetailLineFromReader, which copies each
' non-null column into the object. UpdateCCInfo and UpdateDownPaymentInfo each open their own
' connection and run a single UPDATE keyed on the trip ID. The methods keep no state between calls
' except the shared logger. The read path and UpdateCCInfo log and rethrow errors, while
' UpdateDownPaymentInfo logs them and returns 0.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json


''' <summary>
''' All members are Shared, so callers use the class without creating an instance. Each method
''' receives its connection string as an argument rather than reading configuration.
''' </summary>
Public Class ResdetaillineService
    ''' <summary>
    ''' The logger is named after the declaring type found through reflection, so every log entry
    ''' from these methods carries this class's name.
    ''' </summary>
    Private Shared ReadOnly log As log4net.ILog = _
        log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Returns Nothing when no row matches the trip ID; otherwise it returns an object built from
    ''' the first row only. Errors from the connection, the query or the mapping are logged and then
    ''' passed on to the caller. A mapping failure is logged twice, once in
    ''' CreateResDetailLineFromReader and once here.
    ''' </summary>
    Public Shared Function GetTripByID(tripID As Integer, sConnectString As String, Optional ByRef iType As Integer = 0) As ResDetailLine
        Dim reSDetail As ResDetailLine = Nothing

        Try

            Dim sSQLRequest As String = "SELECT * FROM reservations WHERE [TripID] = @TripID"

            Using SQLConnection As New System.Data.SqlClient.SqlConnection(sConnectString)
                SQLConnection.Open()
                Dim cmd As New SqlClient.SqlCommand(sSQLRequest, SQLConnection)
                ' The ID is sent as text, so AddWithValue makes it an nvarchar parameter, and SQL
                ' Server converts it for the comparison; for example, 42 is sent as "42".
                cmd.Parameters.AddWithValue("@TripID", tripID.ToString)
                Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()

                    ' A single Read call means that if several rows share the trip ID, only the
                    ' first one the server returns is used.
                    If (reader.Read()) Then
                        iType = 0
                        If Not (reader.IsDBNull(reader.GetOrdinal("TripStage"))) Then iType = DirectCast(reader("TripStage"), Integer)


                        ' The mapper reads the reader's current row and does not advance it, so
                        ' Read must already have returned True before this call.
                        reSDetail = CreateResDetailLineFromReader(reader)

                    End If

                    reader.Close()


                End Using
                cmd.Dispose()

            End Using

        Catch ex As Exception
            ' Only the message text is logged here, and the exception still reaches the caller.
            log.Error(ex.Message)
            Throw (ex)
        End Try
        Return reSDetail
    End Function
    ''' <summary>
    ''' Overwrites the card name, account, expiry, street, zip, payment method and card type on the
    ''' row with this trip ID. When sCardType is omitted, the column is set to an empty string
    ''' rather than left as it was. The method returns nothing; any failure is logged and rethrown
    ''' to the caller.
    ''' </summary>
    Public Shared Sub UpdateCCInfo(sTripID As String, sAcctName As String, sCustomerAcct As String, card_ExpDt As Date, sCardStreet As String, sCardZip As String, iPaymentMethod As Integer, sConnectString As String, Optional sCardType As String = "")
        Try
            Dim query As String = "Update Resdetailline Set AcctName = @AcctName, CustomerAcct = @CustomerAcct, Card_ExpDt = @Card_ExpDt, card_street = @card_street ,card_zip = @card_zip, PayMethod = @PayMethod, card_type = @card_type  where tripid = @TripID"
            ' SqlClient binds parameters by name, so the order of this list need not match the
            ' order of the names in the SQL text.
            Dim params As New List(Of KeyValuePair(Of String, Object))
            params.Add(New KeyValuePair(Of String, Object)("@TripID", sTripID))
            params.Add(New KeyValuePair(Of String, Object)("@AcctName", sAcctName))
            params.Add(New KeyValuePair(Of String, Object)("@CustomerAcct", sCustomerAcct))
            ' The expiry date is stored exactly as passed. UpdateDownPaymentInfo instead builds
            ' its expiry from a year and month and sets the day to the last day of that month.
            params.Add(New KeyValuePair(Of String, Object)("@Card_ExpDt", card_ExpDt))
            params.Add(New KeyValuePair(Of String, Object)("@card_street", sCardStreet))
            params.Add(New KeyValuePair(Of String, Object)("@card_zip", sCardZip))
            params.Add(New KeyValuePair(Of String, Object)("@card_type", sCardType))
            params.Add(New KeyValuePair(Of String, Object)("@PayMethod", iPaymentMethod))

            Using connection As New SqlConnection(sConnectString)
                Dim command As New SqlCommand(query, connection)

                connection.Open()
                ' Add parameters to the command
                For Each param As KeyValuePair(Of String, Object) In params
                    ' AddWithValue infers each SQL type from the .NET value: a String becomes
                    ' nvarchar, a Date becomes datetime and an Integer becomes int. A string
                    ' argument that is Nothing gives a parameter with no value, which SQL Server
                    ' rejects as not supplied; that error is logged and rethrown below.
                    command.Parameters.AddWithValue(param.Key, param.Value)
                Next
                ' The affected-row count is discarded, so a trip ID that matches no row completes
                ' quietly without any change.
                command.ExecuteNonQuery()
                connection.Close()
            End Using
        Catch ex As Exception
            ' The whole exception object is logged, unlike the read path, which logs only the
            ' message.
            log.Error(ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Copies the reader's current row into a new ResDetailLine. A NULL column leaves the matching
    ''' property at whatever default ResDetailLine gives it. GetOrdinal throws if a named column is
    ''' missing, so the result set must contain every column listed here. DirectCast needs the exact
    ''' runtime type: an Integer property needs an int column, and a bigint column arrives as Int64
    ''' and raises InvalidCastException. Errors are logged and rethrown to the caller.
    ''' </summary>
    Public Shared Function CreateResDetailLineFromReader(reader As SqlDataReader) As ResDetailLine
        Dim reSDetail As New ResDetailLine()
        Try
            If Not (reader.IsDBNull(reader.GetOrdinal("CustomerAcct"))) Then reSDetail.CustomerAcct = DirectCast(reader("CustomerAcct"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Account_Group"))) Then reSDetail.AccountGroup = DirectCast(reader("Account_Group"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("TripID"))) Then reSDetail.TripID = DirectCast(reader("TripID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("GroupID"))) Then reSDetail.GroupID = DirectCast(reader("GroupID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("GroupName"))) Then reSDetail.GroupName = DirectCast(reader("GroupName"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("ProviderID"))) Then reSDetail.ProviderID = DirectCast(reader("ProviderID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("ProviderResID"))) Then reSDetail.ProviderResID = DirectCast(reader("ProviderResID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("LocationID"))) Then reSDetail.LocationID = DirectCast(reader("LocationID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("CustomerID"))) Then reSDetail.CustomerID = DirectCast(reader("CustomerID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("DriverID"))) Then reSDetail.DriverID = DirectCast(reader("DriverID"), String)
            ' CInt converts rather than casts, so this line accepts smallint, tinyint, Boolean or
            ' decimal values; a decimal 2.5 becomes 2 under VB's round-half-to-even rule.
            If Not (reader.IsDBNull(reader.GetOrdinal("DriverPreferred"))) Then reSDetail.DriverPreferred = CInt(reader("DriverPreferred"))
            If Not (reader.IsDBNull(reader.GetOrdinal("VehicleID"))) Then reSDetail.VehicleID = DirectCast(reader("VehicleID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("PickUpDate"))) Then reSDetail.PickUpDate = DirectCast(reader("PickUpDate"), Date)
            If Not (reader.IsDBNull(reader.GetOrdinal("DropOffDate"))) Then reSDetail.DropOffDate = DirectCast(reader("DropOffDate"), Date)
            If Not (reader.IsDBNull(reader.GetOrdinal("BookedDate"))) Then reSDetail.BookedDate = DirectCast(reader("BookedDate"), Date)
            If Not (reader.IsDBNull(reader.GetOrdinal("StatusKey"))) Then reSDetail.StatusKey = DirectCast(reader("StatusKey"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("PickUpZone"))) Then reSDetail.PickUpZone = DirectCast(reader("PickUpZone"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("DropOffZone"))) Then reSDetail.DropOffZone = DirectCast(reader("DropOffZone"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("ResNotes1"))) Then reSDetail.ResNotes1 = DirectCast(reader("ResNotes1"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("ResNotes3"))) Then reSDetail.ResNotes3 = DirectCast(reader("ResNotes3"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("ResNotes10"))) Then reSDetail.ResNotes10 = DirectCast(reader("ResNotes10"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("ResNotes"))) Then reSDetail.ResNotes = DirectCast(reader("ResNotes"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AcctName"))) Then reSDetail.AcctName = DirectCast(reader("AcctName"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AcctAddr1"))) Then reSDetail.AcctAddr1 = DirectCast(reader("AcctAddr1"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AcctAddr2"))) Then reSDetail.AcctAddr2 = DirectCast(reader("AcctAddr2"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AcctCity"))) Then reSDetail.AcctCity = DirectCast(reader("AcctCity"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AcctState"))) Then reSDetail.AcctState = DirectCast(reader("AcctState"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AcctZip"))) Then reSDetail.AcctZip = DirectCast(reader("AcctZip"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("PayMethod"))) Then reSDetail.PayMethod = CInt(reader("PayMethod"))
            If Not (reader.IsDBNull(reader.GetOrdinal("TotalDue"))) Then reSDetail.TotalDue = DirectCast(reader("TotalDue"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("CustomerPO"))) Then reSDetail.CustomerPO = DirectCast(reader("CustomerPO"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Street"))) Then reSDetail.Card_Street = DirectCast(reader("Card_Street"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Zip"))) Then reSDetail.Card_Zip = DirectCast(reader("Card_Zip"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_ExpDt"))) Then reSDetail.Card_ExpDt = DirectCast(reader("Card_ExpDt"), Date)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Auth_Amt"))) Then reSDetail.Card_Auth_Amt = DirectCast(reader("Card_Auth_Amt"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Auth_Exp"))) Then reSDetail.Card_Auth_Exp = DirectCast(reader("Card_Auth_Exp"), Date)
            ' DirectCast to Double works only for a SQL float column. A real column arrives as
            ' Single and fails the cast, and a decimal column fails as well.
            If Not (reader.IsDBNull(reader.GetOrdinal("Farm_Status"))) Then reSDetail.Farm_Status = DirectCast(reader("Farm_Status"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Farm_Collection"))) Then reSDetail.Farm_Collection = DirectCast(reader("Farm_Collection"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Farm_Agreement_ID"))) Then reSDetail.Farm_Agreement_ID = DirectCast(reader("Farm_Agreement_ID"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Comm_Agreement_ID"))) Then reSDetail.Comm_Agreement_ID = DirectCast(reader("Comm_Agreement_ID"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Comm_Entity_ID"))) Then reSDetail.Comm_Entity_ID = DirectCast(reader("Comm_Entity_ID"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Comm_Entity_Type"))) Then reSDetail.Comm_Entity_Type = DirectCast(reader("Comm_Entity_Type"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("NumOfPassengers"))) Then reSDetail.NumOfPassengers = CInt(reader("NumOfPassengers"))
            If Not (reader.IsDBNull(reader.GetOrdinal("Rate"))) Then reSDetail.Rate = DirectCast(reader("Rate"), Decimal)
            ' When the column yields Boolean True, CInt gives -1 and Math.Abs turns it into 1; a
            ' stored -1 also becomes 1, so a set flag reads as 1.
            If Not (reader.IsDBNull(reader.GetOrdinal("HourlyInd"))) Then reSDetail.HourlyInd = Math.Abs(CInt(reader("HourlyInd")))
            If Not (reader.IsDBNull(reader.GetOrdinal("FixedInd"))) Then reSDetail.FixedInd = Math.Abs(CInt(reader("FixedInd")))
            If Not (reader.IsDBNull(reader.GetOrdinal("FixedRate"))) Then reSDetail.FixedRate = DirectCast(reader("FixedRate"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("FixedHours"))) Then reSDetail.FixedHours = DirectCast(reader("FixedHours"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Occassion"))) Then reSDetail.Occassion = DirectCast(reader("Occassion"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("OdometerIn"))) Then reSDetail.OdometerIn = DirectCast(reader("OdometerIn"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("Vehicle_Type"))) Then reSDetail.Vehicle_Type = CInt(reader("Vehicle_Type"))
            If Not (reader.IsDBNull(reader.GetOrdinal("PickUp_Time"))) Then reSDetail.PickUp_Time = DirectCast(reader("PickUp_Time"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("DropOff_Time"))) Then reSDetail.DropOff_Time = DirectCast(reader("DropOff_Time"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Passenger_Name"))) Then reSDetail.Passenger_Name = DirectCast(reader("Passenger_Name"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("HasBeenChanged"))) Then reSDetail.HasBeenChanged = DirectCast(reader("HasBeenChanged"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Down_Pay_Req"))) Then reSDetail.Down_Pay_Req = DirectCast(reader("Down_Pay_Req"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("Down_Pay_Rec"))) Then reSDetail.Down_Pay_Rec = DirectCast(reader("Down_Pay_Rec"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("Res_Taken_By"))) Then reSDetail.Res_Taken_By = DirectCast(reader("Res_Taken_By"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Res_Taken_Timestamp"))) Then reSDetail.Res_Taken_Timestamp = DirectCast(reader("Res_Taken_Timestamp"), Date)
            If Not (reader.IsDBNull(reader.GetOrdinal("Last_Update_TimeStamp"))) Then reSDetail.Last_Update_TimeStamp = DirectCast(reader("Last_Update_TimeStamp"), Date)
            If Not (reader.IsDBNull(reader.GetOrdinal("Standard_Gratuity"))) Then reSDetail.Standard_Gratuity = DirectCast(reader("Standard_Gratuity"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Action"))) Then reSDetail.Card_Action = DirectCast(reader("Card_Action"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Ref_CD"))) Then reSDetail.Card_Ref_CD = DirectCast(reader("Card_Ref_CD"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_UserID"))) Then reSDetail.Card_UserID = DirectCast(reader("Card_UserID"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Total_Other_Charges"))) Then reSDetail.Total_Other_Charges = DirectCast(reader("Total_Other_Charges"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("Zone_Profile"))) Then reSDetail.Zone_Profile = DirectCast(reader("Zone_Profile"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AsDirected"))) Then reSDetail.AsDirected = CInt(reader("AsDirected"))
            ' VIP uses the same normalization as HourlyInd, so True or -1 is stored as 1.
            If Not (reader.IsDBNull(reader.GetOrdinal("VIP"))) Then reSDetail.VIP = Math.Abs(CInt(reader("VIP")))
            If Not (reader.IsDBNull(reader.GetOrdinal("RateRounding"))) Then reSDetail.RateRounding = DirectCast(reader("RateRounding"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("PickUpPhone"))) Then reSDetail.PickUpPhone = DirectCast(reader("PickUpPhone"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("PickUpPhoneExt"))) Then reSDetail.PickUpPhoneExt = DirectCast(reader("PickUpPhoneExt"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Farm_Features"))) Then reSDetail.Farm_Features = DirectCast(reader("Farm_Features"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Tax_Pct"))) Then reSDetail.Tax_Pct = DirectCast(reader("Tax_Pct"), Double)
            If Not (reader.IsDBNull(reader.GetOrdinal("Special_Gratuity"))) Then reSDetail.Special_Gratuity = DirectCast(reader("Special_Gratuity"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("RateAgreementID"))) Then reSDetail.RateAgreementID = DirectCast(reader("RateAgreementID"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("alt_RefNo"))) Then reSDetail.alt_RefNo = DirectCast(reader("alt_RefNo"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("blockTime"))) Then reSDetail.blockTime = DirectCast(reader("blockTime"), Integer)
            If Not (reader.IsDBNull(reader.GetOrdinal("reservationNumber"))) Then reSDetail.reservationNumber = DirectCast(reader("reservationNumber"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("deptNumber"))) Then reSDetail.deptNumber = DirectCast(reader("deptNumber"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Type"))) Then reSDetail.Card_Type = DirectCast(reader("Card_Type"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("card_cvv"))) Then reSDetail.card_cvv = DirectCast(reader("card_cvv"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("FODriverInfo"))) Then reSDetail.FODriverInfo = DirectCast(reader("FODriverInfo"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("VendorRate"))) Then reSDetail.VendorRate = DirectCast(reader("VendorRate"), Decimal)
            If Not (reader.IsDBNull(reader.GetOrdinal("Discount"))) Then reSDetail.Discount = DirectCast(reader("Discount"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("AgreementRateInfo"))) Then reSDetail.AgreementRateInfo = DirectCast(reader("AgreementRateInfo"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Greeter"))) Then reSDetail.Greeter = DirectCast(reader("Greeter"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("secondDriver"))) Then reSDetail.secondDriver = DirectCast(reader("secondDriver"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("thirdDriver"))) Then reSDetail.thirdDriver = DirectCast(reader("thirdDriver"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("promotioncode"))) Then reSDetail.promotioncode = DirectCast(reader("promotioncode"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("greeterrequired"))) Then reSDetail.greeterrequired = CInt(reader("greeterrequired"))
            If Not (reader.IsDBNull(reader.GetOrdinal("OwnerID"))) Then reSDetail.OwnerID = CInt(reader("OwnerID"))
            ' The column name and the property name differ here: carseatreq is copied into
            ' CarSeat.
            If Not (reader.IsDBNull(reader.GetOrdinal("carseatreq"))) Then reSDetail.CarSeat = CInt(reader("carseatreq"))
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Auth_Cd"))) Then reSDetail.Card_Auth_Cd = DirectCast(reader("Card_Auth_Cd"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("Card_Okd_By"))) Then reSDetail.Card_Okd_By = DirectCast(reader("Card_Okd_By"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("TripPrivateNotes"))) Then reSDetail.TripPrivateNotes = DirectCast(reader("TripPrivateNotes"), String)
            If Not (reader.IsDBNull(reader.GetOrdinal("ResNotes4"))) Then reSDetail.ResNotes4 = DirectCast(reader("ResNotes4"), String)

        Catch ex As Exception
            ' The exception is rethrown after logging, so GetTripByID logs the same message a
            ' second time before passing it on.
            log.Error(ex.Message)
            Throw (ex)
        End Try

        Return reSDetail

    End Function
    ''' <summary>
    ''' Records a completed down payment for a trip. It stores the auth code, the reference, the
    ''' payment method, the account and an expiry date built from the year and month strings. The
    ''' method returns the number of rows updated, or 0 when the update fails; errors are caught and
    ''' logged here.
    ''' </summary>
    Public Shared Function UpdateDownPaymentInfo(sConnectString As String, tripid As Integer, sCard_Auth_Cd As String, sPNReF As String, iPayMethod As Integer, sCustomerAcct As String, dAmount As Decimal, sCard_ExpYear As String, sCard_ExpMonth As String) As Integer
        Dim iResult As Integer = 0

        Try

            ' The day is the last day of the given month: for year and month strings with month
            ' "4" the day is 30, and for "2" it is 28 or 29 depending on the year. CInt accepts
            ' "07" as 7. A non-numeric string throws InvalidCastException and a month outside 1–12
            ' throws ArgumentOutOfRangeException. Either error happens before any connection
            ' opens, so nothing is written.
            Dim dExpDate As New Date(CInt(sCard_ExpYear), CInt(sCard_ExpMonth), Date.DaysInMonth(CInt(sCard_ExpYear), CInt(sCard_ExpMonth)))
            ' TotalDue is set to a literal 0, and Down_Pay_Rec is replaced by the amount rather
            ' than added to. A second call for the same trip therefore overwrites the earlier
            ' amount.
            Dim sSQLRequest As String = "Update ResDetailLine set Card_Auth_Cd = @AuthCode, Card_Ref_CD = @PNReF, PayMethod = @PayMethod, customeracct = @Customeracct, TotalDue = 0, Down_Pay_Rec = @Amount, Card_ExpDt = @Card_ExpDt where tripid = @TripID"


            Using SQLConnection As New SqlConnection(sConnectString)
                SQLConnection.Open()
                Dim command As New SqlCommand(sSQLRequest, SQLConnection)
                command.Parameters.AddWithValue("@AuthCode", sCard_Auth_Cd)
                command.Parameters.AddWithValue("@PNReF", sPNReF)
                command.Parameters.AddWithValue("@PayMethod", iPayMethod)
                command.Parameters.AddWithValue("@Customeracct", sCustomerAcct)
                command.Parameters.AddWithValue("@Amount", dAmount)
                command.Parameters.AddWithValue("@Card_ExpDt", dExpDate)
                command.Parameters.AddWithValue("@TripID", tripid)
                ' A trip ID with no row updates nothing and returns 0.
                iResult = command.ExecuteNonQuery()
                SQLConnection.Close()

            End Using


        Catch ex As Exception
            ' The exception is logged and not rethrown, so execution falls through to return 0.
            log.Error(ex)

        End Try

        Return iResult
    End Function


End Class
