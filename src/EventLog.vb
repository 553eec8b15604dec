''' <summary>
''' Plain record of one trip event holding the operator, trip ID, category, and before and after
''' values. Its only constructor requires all five values at creation.
''' </summary>
Public Class EventLog
    Public Property OperatorID As String
    Public Property TripID As String
    Public Property Category As String
    Public Property FromData As String
    Public Property ToData As String

    Public Sub New(operatorID As String, tripID As String, category As String, fromData As String, toData As String)
        Me.OperatorID = operatorID
        Me.TripID = tripID
        Me.Category = category
        Me.FromData = fromData
        Me.ToData = toData
    End Sub
End Class
