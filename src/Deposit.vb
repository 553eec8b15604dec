' Models a deposit taken against a trip as a property bag and writes it to the Deposits table. A
' caller fills a Deposit and passes it, with a connection string, to DepositService.InsertDeposit.
' That method opens its own connection, binds ten values from the deposit and runs a single INSERT
' whose Timestamp column comes from the database server's GETDATE(). Any error is logged and
' turned into a return of 0 rather than an exception, so the integer result is the caller's only
' success signal. ResponseDetail is a separate holder of three message strings that the other
' classes here never touch.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports log4net


''' <summary>
''' Holds no logic: every property reads and writes its own backing field, and the setters accept
''' any value, including Nothing for strings.
''' </summary>
Public Class Deposit
    ''' <summary>
    ''' Field-name strings; each constant's text matches a column name in the INSERT below where
    ''' that column is written, e.g. FTimestamp = "Timestamp".
    ''' </summary>
    Public Const FID As String = "ID"
    Public Const FDepositTicket As String = "DepositTicket"
    Public Const FTripID As String = "TripID"
    Public Const FPayMethod As String = "PayMethod"
    Public Const FAmount As String = "Amount"
    Public Const FReference As String = "Reference"
    Public Const FDescription As String = "Description"
    Public Const FTimestamp As String = "Timestamp"
    Public Const FPNRef As String = "PNRef"
    Public Const FAuthCode As String = "AuthCode"
    Public Const FType As String = "Type"
    Public Const FRefunded As String = "Refunded"
    Public Const FCustomeracct As String = "Customeracct"
    Public Const Fuserid As String = "userid"
    Public Const FtransactionType As String = "transactionType"
    Public Const FrefundedTimeStamp As String = "refundedTimeStamp"
    ''' <summary>
    ''' Defaults give a fresh Deposit zero numbers and empty strings, so an unset string still binds
    ''' as '' rather than a missing parameter.
    ''' </summary>
    Private m_ID As Integer = 0
    Private m_DepositTicket As String = ""
    Private m_TripID As Integer = 0
    Private m_PayMethod As Integer = 0
    Private m_Amount As Decimal = 0
    Private m_Reference As String = ""
    Private m_Description As String = ""
    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue, not a null, so an unset timestamp cannot be
    ''' told apart from that date.
    ''' </summary>
    Private m_Timestamp As DateTime = Nothing
    Private m_PNRef As String = ""
    Private m_AuthCode As String = ""
    Private m_Type As String = ""
    Private m_Refunded As Integer = 0
    Private m_Customeracct As String = ""
    Private m_userid As String = ""
    Private m_transactionType As Integer = 0
    ''' <summary>
    ''' PayMethodDesc and DepositName have no F-constant and are not written by InsertDeposit.
    ''' </summary>
    Private m_PayMethodDesc As String = ""
    Private m_DepositName As String = ""

    Private m_refundedTimeStamp As DateTime = Nothing

    '----------------------------Deja Fields ---------------------
    Private m_Deja_IsDejavoo As Integer = 0
    ''' <summary>
    ''' The Deja_ values, like Reference, Type and DepositTicket, are carried on the object but left
    ''' out of the INSERT column list.
    ''' </summary>
    Private m_Deja_AuthKey As String = ""
    Private m_Deja_RegisterId As String = ""
    Private m_Deja_RefId As String = ""
    Private m_Deja_Token As String = ""
    Private m_Deja_CardExpDt As String = ""


    ''' <summary>
    ''' Not filled by InsertDeposit; the new row's key is never read back, so ID keeps whatever the
    ''' caller set.
    ''' </summary>
    Public Property ID As Integer
        Get
            Return m_ID
        End Get
        Set(value As Integer)
            m_ID = value
        End Set
    End Property
    Public Property DepositTicket As String
        Get
            Return m_DepositTicket
        End Get
        Set(value As String)
            m_DepositTicket = value
        End Set
    End Property
    Public Property TripID As Integer
        Get
            Return m_TripID
        End Get
        Set(value As Integer)
            m_TripID = value
        End Set
    End Property
    Public Property PayMethod As Integer
        Get
            Return m_PayMethod
        End Get
        Set(value As Integer)
            m_PayMethod = value
        End Set
    End Property
    Public Property Amount As Decimal
        Get
            Return m_Amount
        End Get
        Set(value As Decimal)
            m_Amount = value
        End Set
    End Property
    Public Property Reference As String
        Get
            Return m_Reference
        End Get
        Set(value As String)
            m_Reference = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property
    ''' <summary>
    ''' Ignored on insert, since the row's Timestamp is taken from GETDATE() on the database server.
    ''' </summary>
    Public Property Timestamp As DateTime
        Get
            Return m_Timestamp
        End Get
        Set(value As DateTime)
            m_Timestamp = value
        End Set
    End Property
    Public Property PNRef As String
        Get
            Return m_PNRef
        End Get
        Set(value As String)
            m_PNRef = value
        End Set
    End Property
    Public Property AuthCode As String
        Get
            Return m_AuthCode
        End Get
        Set(value As String)
            m_AuthCode = value
        End Set
    End Property
    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer flag rather than a Boolean; InsertDeposit binds it unchanged.
    ''' </summary>
    Public Property Refunded As Integer
        Get
            Return m_Refunded
        End Get
        Set(value As Integer)
            m_Refunded = value
        End Set
    End Property
    Public Property Customeracct As String
        Get
            Return m_Customeracct
        End Get
        Set(value As String)
            m_Customeracct = value
        End Set
    End Property
    Public Property userid As String
        Get
            Return m_userid
        End Get
        Set(value As String)
            m_userid = value
        End Set
    End Property
    Public Property transactionType As Integer
        Get
            Return m_transactionType
        End Get
        Set(value As Integer)
            m_transactionType = value
        End Set
    End Property
    Public Property PayMethodDesc As String
        Get
            Return m_PayMethodDesc
        End Get
        Set(value As String)
            m_PayMethodDesc = value
        End Set
    End Property
    Public Property DepositName As String
        Get
            Return m_DepositName
        End Get
        Set(value As String)
            m_DepositName = value
        End Set
    End Property
    Public Property refundedTimeStamp As DateTime
        Get
            ' Also defaults to DateTime.MinValue and is not part of the insert.
            Return m_refundedTimeStamp
        End Get
        Set(value As DateTime)
            m_refundedTimeStamp = value
        End Set
    End Property

    ''' <summary>
    ''' Held as an Integer rather than a Boolean, like Refunded.
    ''' </summary>
    Public Property Deja_IsDejavoo As Integer
        Get
            Return m_Deja_IsDejavoo
        End Get
        Set(value As Integer)
            m_Deja_IsDejavoo = value
        End Set
    End Property

    Public Property Deja_AuthKey As String
        Get
            Return m_Deja_AuthKey
        End Get
        Set(value As String)
            m_Deja_AuthKey = value
        End Set
    End Property

    Public Property Deja_RegisterId As String
        Get
            Return m_Deja_RegisterId
        End Get
        Set(value As String)
            m_Deja_RegisterId = value
        End Set
    End Property

    Public Property Deja_RefId As String
        Get
            Return m_Deja_RefId
        End Get
        Set(value As String)
            m_Deja_RefId = value
        End Set
    End Property

    Public Property Deja_Token As String
        Get
            Return m_Deja_Token
        End Get
        Set(value As String)
            m_Deja_Token = value
        End Set
    End Property

    Public Property Deja_CardExpDt As String
        Get
            Return m_Deja_CardExpDt
        End Get
        Set(value As String)
            m_Deja_CardExpDt = value
        End Set
    End Property

End Class

''' <summary>
''' Stateless apart from the shared logger, so InsertDeposit can be called from any thread with its
''' own connection string.
''' </summary>
Public Class DepositService
    ''' <summary>
    ''' Logger named after DepositService, found through reflection on the declaring type.
    ''' </summary>
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Returns the rows-affected count from ExecuteNonQuery, normally 1 for this single-row insert,
    ''' or 0 when opening, binding or executing throws.
    ''' </summary>
    Public Shared Function InsertDeposit(deposit As Deposit, sConnectString As String) As Integer
        ' Stays 0 if the Try block fails before ExecuteNonQuery returns, which is how callers
        ' detect failure.
        Dim i As Integer = 0
        ' Eleven columns but ten parameters, because Timestamp is filled by GETDATE() on the
        ' server.
        Dim sQuery As String =
    "INSERT INTO Deposits (TripID, PayMethod, Amount, Description, Timestamp, PNRef, AuthCode, Refunded, Customeracct, userid, transactionType) VALUES (@TripID, @PayMethod, @Amount, @Description, GETDATE(), @PNRef, @AuthCode, @Refunded, @Customeracct, @UserID, @TransactionType)"

        Try
            ' The Using blocks close the connection and dispose the command even when an exception
            ' leaves the block.
            Using conn As New SqlConnection(sConnectString)
                conn.Open()
                Using cmd As New SqlCommand(sQuery, conn)
                    ' AddWithValue infers the SQL type from the .NET value: Integer binds as int,
                    ' Decimal as decimal, String as nvarchar.
                    cmd.Parameters.AddWithValue("@TripID", deposit.TripID)
                    cmd.Parameters.AddWithValue("@PayMethod", deposit.PayMethod)
                    cmd.Parameters.AddWithValue("@Amount", deposit.Amount)
                    cmd.Parameters.AddWithValue("@Description", deposit.Description)
                    cmd.Parameters.AddWithValue("@PNRef", deposit.PNRef)
                    cmd.Parameters.AddWithValue("@AuthCode", deposit.AuthCode)
                    cmd.Parameters.AddWithValue("@Refunded", deposit.Refunded)
                    cmd.Parameters.AddWithValue("@Customeracct", deposit.Customeracct)
                    cmd.Parameters.AddWithValue("@UserID", deposit.userid)
                    ' A string property set to Nothing would give its parameter a null value,
                    ' which SqlClient rejects as a parameter not supplied; the exception lands in
                    ' the Catch and the method returns 0.
                    cmd.Parameters.AddWithValue("@TransactionType", deposit.transactionType)
                    ' Runs the INSERT and keeps the affected-row count as the method's result.
                    i = cmd.ExecuteNonQuery
                End Using
            End Using
        Catch ex As Exception
            ' The exception is logged and swallowed, so no error reaches the caller beyond the 0
            ' result.
            Log.Error(ex)
        End Try
        ' Also reached after a caught exception, returning the 0 it started with.
        Return i
    End Function

End Class

''' <summary>
''' Three auto-implemented strings, each Nothing until assigned; nothing else in this code reads or
''' writes them.
''' </summary>
Public Class ResponseDetail
    Public Property message As String

    Public Property merchantMessage As String

    Public Property customerMessage As String

End Class
