' Reads the customer name, address, email and invoice due date stored for a trip's invoice request
' from SQL Server and returns them as an InvoiceRequest. The trip ID is matched against the
' FirstTripID column, and both "no matching row" and a database error produce Nothing, so callers
' cannot tell the two apart.
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class InvoiceRequestService
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    Public Shared Function GetInvoiceRequestByTripID(iTripID As Integer, sConnectString As String) As InvoiceRequest
        Dim oRet As InvoiceRequest = Nothing
        Try
            ' The query is built in three appended pieces; ISNULL maps null customer text columns
            ' to an empty string, so the text properties filled below are never Nothing.
            Dim ssql As String = "select top 1 isnull(customer_company,'') Customer_Company ,ISNULL( customer_firstName,'') Customer_FirstName, isnull(customer_lastName,'') Customer_LastName,"
            ssql = String.Format("{0} ISNULL(customer_address1,'') Customer_Address1, isnull(customer_city,'') Customer_City,isnull(customer_state,'') Customer_state,isnull(customer_zip,'') Customer_Zip ", ssql)
            ssql = String.Format("{0} ,isnull(customer_country,'') Customer_Country,isnull(customer_email,'') Customer_Email, invoiceInfo_dueDate from InvoiceRequest where FirstTripID = @FirstTripID", ssql)
            Using cn As New SqlConnection(sConnectString)
                cn.Open()

                Using cm As New SqlCommand(ssql, cn)
                    cm.Parameters.AddWithValue("@FirstTripID", iTripID)
                    Using dr = cm.ExecuteReader
                        ' Only the first row is read; when no row matches, oRet stays Nothing.
                        If dr.Read Then
                            oRet = New InvoiceRequest
                            oRet.Customer_Company = dr("Customer_Company").ToString
                            oRet.Customer_FirstName = dr("Customer_FirstName").ToString
                            oRet.Customer_LastName = dr("Customer_LastName").ToString
                            oRet.Customer_City = dr("Customer_City").ToString
                            ' The query aliases this column as Customer_state; the reader's name
                            ' lookup falls back to a case-insensitive match, so Customer_State
                            ' still finds it.
                            oRet.Customer_State = dr("Customer_State").ToString
                            oRet.Customer_Zip = dr("Customer_Zip").ToString
                            oRet.Customer_Country = dr("Customer_Country").ToString
                            oRet.Customer_Email = dr("Customer_Email").ToString
                            oRet.Customer_Address1 = dr("Customer_Address1").ToString
                            ' The due date is not wrapped in ISNULL, so it is tested for DBNull
                            ' first, because Convert.ToDateTime would throw on a DBNull value.
                            oRet.invoiceInfo_dueDate = If(IsDBNull(dr("invoiceInfo_dueDate")), CType(Nothing, Date?), Convert.ToDateTime(dr("invoiceInfo_dueDate")))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The error is logged and swallowed, and the method returns whatever oRet holds,
            ' normally Nothing.
            log.Error(ex)
        End Try
        Return oRet
    End Function

End Class
