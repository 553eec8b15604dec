''' <summary>
''' Plain data holder for one customer event: operator, time, customer, category, before and after
''' values, and title.
''' </summary>
Public Class CustEventLog
    Public Property OperatorID As String
    Public Property DateTimeStamp As DateTime
    Public Property CustomerID As String
    Public Property Category As String
    Public Property FromData As String
    Public Property ToData As String
    Public Property Title As String
End Class
