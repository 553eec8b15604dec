''' <summary>
''' Holds one pickup or drop-off address of a trip, with street and contact details, flight data and
''' a few trip-level values, as plain properties. The constructor gives every text property an empty
''' string, the numeric ones zero and both times the default DateTime, so a fresh instance never
''' returns Nothing for its text. Dispose clears the values again but sets most text fields to
''' Nothing rather than empty, so code reading an instance after disposal must expect Nothing. The
''' disposedValue flag lets this clearing run only once; each later Dispose call just calls
''' GC.SuppressFinalize.
''' </summary>
Public Class PuDoAddressesBase
    Implements IDisposable

    Public Sub New()
        _TripID = 0
        _Sequence = 0
        _AddrType = ""
        _Street = ""
        _Apt = ""
        _City = ""
        _State = ""
        _Zip = ""
        _LandMark = ""
        _Directions = ""
        _PickUpPhone = ""
        _PickUpPhoneExt = ""
        _Flight_Time = New DateTime()
        _Flight_Nbr = ""
        _Flight_Arr_Dep = ""
        _ArrDepTime = New DateTime()
        _Destination = ""
        _Meet_Greet = ""
        _Airline = ""
        _AirportCd = ""
        _Note = ""
        _IterationTime = ""
        _flightVerified = 0
        _Terminal = ""
        _Country = ""
        _LocationName = ""
        _DurationTime = 0
    End Sub

    ''' <summary>
    ''' Disposed flag
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Dispose method to release resources
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks>
    ''' See Dispose()
    ''' </remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

            _TripID = 0
            _Sequence = 0
            _AddrType = Nothing
            _Street = Nothing
            _Apt = Nothing
            _City = Nothing
            _State = Nothing
            _Zip = Nothing
            _LandMark = Nothing
            _Directions = Nothing
            _PickUpPhone = Nothing
            _PickUpPhoneExt = Nothing
            _Flight_Time = New DateTime()
            _Flight_Nbr = Nothing
            _Flight_Arr_Dep = Nothing
            _ArrDepTime = New DateTime()
            _Destination = Nothing
            _Meet_Greet = Nothing
            _Airline = Nothing
            _AirportCd = Nothing
            _Note = Nothing
            _IterationTime = Nothing
            _flightVerified = 0
            _Terminal = Nothing
            _Country = Nothing
            _DurationTime = 0
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Property TripID() As Integer

    Public Property Sequence() As Integer

    Public Property AddrType() As String

    Public Property Street() As String

    Public Property Apt() As String

    Public Property City() As String

    Public Property State() As String

    Public Property Zip() As String

    Public Property LandMark() As String

    Public Property Directions() As String

    Public Property PickUpPhone() As String

    Public Property PickUpPhoneExt() As String

    Public Property Flight_Time() As DateTime

    Public Property ArrDepTime() As DateTime

    Public Property Flight_Nbr() As String

    Public Property Flight_Arr_Dep() As String

    Public Property Destination() As String

    Public Property Meet_Greet() As String

    Public Property Airline() As String

    Public Property AirportCd() As String

    Public Property Note() As String

    Public Property IterationTime() As String

    Public Property flightVerified() As Integer

    Public Property Terminal() As String

    Public Property Country() As String

    Public Property LocationName() As String

    Public Property DurationTime() As Integer

End Class
