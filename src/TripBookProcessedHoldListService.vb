' Writes one processed-hold log entry for a trip to the TripBookProcessedHoldList table in SQL
' Server and reports success as a Boolean. Insert opens its own connection from the given
' connection string, binds each field of the passed item as a named parameter and runs a single
' INSERT; errors are logged, not thrown.
Imports System.Data.SqlClient
Imports log4net

Public Class TripBookProcessedHoldListService
    ''' <summary>
    ''' Logger keyed to this class's type and shared by all calls.
    ''' </summary>
    Protected Shared ReadOnly Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    Public Shared Function Insert(tbProHoldLstItem As TripBookProcessedHoldList, sConnectString As String) As Boolean
        Dim bOk As Boolean = False
        Try
            Dim sSQL As String = "INSERT INTO TripBookProcessedHoldList (Sequence,ProcessedKey, LogDate, Caption, LinkItem, OwnerID, TripID) VALUES (@Sequence,@ProcessedKey, @LogDate, @Caption, @LinkItem, @OwnerID, @TripID)"
            Using SqlConn As New SqlConnection(sConnectString)
                Using SqlComm As New SqlCommand(sSQL, SqlConn)
                    SqlComm.Parameters.AddWithValue("@Sequence", tbProHoldLstItem.Sequence)
                    SqlComm.Parameters.AddWithValue("@ProcessedKey", If(tbProHoldLstItem.ProcessedKey, DBNull.Value))
                    SqlComm.Parameters.AddWithValue("@LogDate", tbProHoldLstItem.LogDate)
                    SqlComm.Parameters.AddWithValue("@Caption", If(tbProHoldLstItem.Caption, DBNull.Value))
                    SqlComm.Parameters.AddWithValue("@LinkItem", If(tbProHoldLstItem.LinkItem, DBNull.Value))
                    SqlComm.Parameters.AddWithValue("@OwnerID", tbProHoldLstItem.OwnerID)
                    SqlComm.Parameters.AddWithValue("@TripID", tbProHoldLstItem.TripID)
                    SqlConn.Open()

                    ' Success means the server reported at least one affected row; anything else
                    ' leaves bOk False.
                    If SqlComm.ExecuteNonQuery() > 0 Then
                        bOk = True
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, such as a bad connection string or a constraint violation, is logged
            ' with its stack trace and ends as a False result, so callers must check the return
            ' value.
            Log.Error(ex.ToString)
        End Try

        Return bOk
    End Function
End Class
