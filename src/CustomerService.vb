' Reads contact details from the Customer table by customer id. Each function opens its own
' connection and reads only the first returned row. When no row is found or an exception is
' logged, the function returns an empty string or Nothing.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Imports System.Reflection
Imports log4net


Public Class CustomerService
    ''' <summary>
    ''' Logger named after this class, used by every catch block below.
    ''' </summary>
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Returns the contactName of the customer, with NULL turned into "" by isnull in the query.
    ''' The id is an Integer, so it is formatted straight into the SQL text rather than passed as a
    ''' parameter.
    ''' </summary>
    Public Shared Function GetContactNameByCustomerID(ByVal customerID As Integer, sConnectString As String) As String
        Dim strContactName As String = ""
        Try
            Dim sql As String = ""
            sql = String.Format("select isnull(contactName,'') contactName from customer where  customerid={0}", customerID)
            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                Dim command As New SqlCommand(sql, connection)
                Using reader As SqlDataReader = command.ExecuteReader
                    If reader.Read Then
                        ' Only the first row is used; additional rows with the same id are
                        ' ignored.
                        strContactName = reader("contactName")

                    End If
                    reader.Close()
                End Using
                command.Dispose()
                connection.Close()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return strContactName
    End Function


    ''' <summary>
    ''' Joins first and last name with a line break, so First_Name "Ann" and Last_Name "Lee" give
    ''' "Ann", CRLF, "Lee". Returns "" when no customer matches.
    ''' </summary>
    Public Shared Function GetNameByCustomerID(ByVal customerID As String, sConnectString As String) As String
        Dim strContactName As String = ""
        Try
            Dim sql As String = ""
            sql = "select Last_Name,First_Name from customer where  customerid=@customerid"
            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                Dim command As New SqlCommand(sql, connection)
                command.Parameters.AddWithValue("@customerid", customerID)
                Using reader As SqlDataReader = command.ExecuteReader
                    If reader.Read Then
                        strContactName = reader("First_Name") + vbCrLf + reader("Last_Name")

                    End If
                    reader.Close()
                End Using
                command.Dispose()
                connection.Close()
            End Using
        Catch ex As Exception
            log.Error(ex)
        End Try
        Return strContactName
    End Function

    ''' <summary>
    ''' Fills a Customer with email, country, name, address lines, city, state, zip and phone. Each
    ''' field goes through ToString, so NULL columns become "". Returns Nothing when no row matches
    ''' or the query fails.
    ''' </summary>
    Public Shared Function GetCustomerByID(ByVal sCustomerId As String, sConnectString As String) As Customer
        Dim oCustomer As Customer = Nothing
        Try
            Dim sSQL As String
            sSQL = "select Email, Country, First_Name, Last_Name, Street, Address2, City, State, Zip, Phone from Customer where customerid = @customerid"

            Using connection As New SqlConnection(sConnectString)
                connection.Open()
                Using command As New SqlCommand(sSQL, connection)
                    command.Parameters.AddWithValue("@customerid", sCustomerId)
                    Using reader As SqlDataReader = command.ExecuteReader
                        If reader.Read Then
                            oCustomer = New Customer
                            oCustomer.Email = reader("Email").ToString
                            oCustomer.Country = reader("Country").ToString
                            oCustomer.First_Name = reader("First_Name").ToString
                            oCustomer.Last_Name = reader("Last_Name").ToString
                            oCustomer.Street = reader("Street").ToString
                            oCustomer.Address2 = reader("Address2").ToString
                            oCustomer.City = reader("City").ToString
                            oCustomer.State = reader("State").ToString
                            oCustomer.Zip = reader("Zip").ToString
                            oCustomer.Phone = reader("Phone").ToString
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            log.Error(ex.ToString())
        End Try
        Return oCustomer
    End Function
End Class
