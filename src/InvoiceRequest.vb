''' <summary>
''' Carries the customer company, name, address and email for an invoice request, plus a nullable
''' due date so that a missing date can stay empty.
''' </summary>
Public Class InvoiceRequest
    Public Property Customer_Company As String
    Public Property Customer_FirstName As String
    Public Property Customer_LastName As String
    Public Property Customer_City As String
    Public Property Customer_State As String
    Public Property Customer_Zip As String
    Public Property Customer_Country As String
    Public Property Customer_Email As String
    Public Property Customer_Address1 As String
    Public Property invoiceInfo_dueDate As Date?
End Class
