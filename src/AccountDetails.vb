''' <summary>
''' Carries one payment account's details: method and entry codes, card BIN, last four digits,
''' holder name and expiry month and year.
''' </summary>
Public Class AccountDetails
    Public Property paymentMethod As Integer
    Public Property cardBIN As String
    Public Property paymentAccountLast4 As String
    Public Property nameOnAccount As String
    Public Property expirationMonth As Integer
    Public Property expirationYear As Integer
    Public Property cardEntryMethod As Integer
End Class
