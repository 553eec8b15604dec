' Extends ResDetailLineBase with two PuDoAddresses objects, PuAddress and DoAddress, which the
' constructor creates, and implements IDisposable with the standard two-step pattern. Dispose
' disposes both address objects, then sets each inherited member listed below to Nothing, and a
' flag makes later calls do nothing. The reset names base members one by one, so a member added to
' ResDetailLineBase keeps its value after disposal unless it is also added to this list.
Imports Microsoft.VisualBasic
Imports System

Public Class ResDetailLine
    Inherits ResDetailLineBase
    Implements IDisposable


    ''' <summary>
    ''' Both address objects exist from construction, so callers can set their fields right away
    ''' without checking for Nothing.
    ''' </summary>
    Public Sub New()

        _PuAddress = New PuDoAddresses()

        _DoAddress = New PuDoAddresses()

    End Sub

    Private _PuAddress As PuDoAddresses
    ''' <summary>
    ''' The setter replaces the whole object and does not dispose the one it replaces; Dispose only
    ''' disposes whichever object is current when it runs.
    ''' </summary>
    Public Property PuAddress() As PuDoAddresses
        Get
            Return _PuAddress
        End Get
        Set(ByVal value As PuDoAddresses)
            _PuAddress = value
        End Set
    End Property

    Private _DoAddress As PuDoAddresses
    Public Property DoAddress() As PuDoAddresses
        Get
            Return _DoAddress
        End Get
        Set(ByVal value As PuDoAddresses)
            _DoAddress = value
        End Set
    End Property

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Once disposedValue is True the whole body is skipped, so a second Dispose call neither
        ' disposes the addresses again nor touches the members.
        If Not Me.disposedValue Then
            If disposing Then
                ' PuAddress and DoAddress must not be Nothing when Dispose runs, because both are
                ' disposed without a check.
                _PuAddress.Dispose()
                _DoAddress.Dispose()
            End If
            ' This reset runs whether disposing is True or False. Assigning Nothing stores a null
            ' for reference types and the type's default, such as 0 or False, for value-type
            ' members.
            Me.CustomerAcct = Nothing
            Me.AccountGroup = Nothing
            Me.TripID = Nothing
            Me.GroupID = Nothing
            Me.GroupName = Nothing
            Me.ProviderID = Nothing
            Me.ProviderResID = Nothing
            Me.LocationID = Nothing
            Me.CustomerID = Nothing
            Me.DriverID = Nothing
            Me.DriverPreferred = Nothing
            Me.VehicleID = Nothing
            Me.PickUpDate = Nothing
            Me.DropOffDate = Nothing
            Me.BookedDate = Nothing
            Me.StatusKey = Nothing
            Me.PickUpZone = Nothing
            Me.DropOffZone = Nothing
            Me.ResNotes1 = Nothing
            Me.ResNotes3 = Nothing
            Me.ResNotes10 = Nothing
            Me.ResNotes = Nothing
            Me.AcctName = Nothing
            Me.AcctAddr1 = Nothing
            Me.AcctAddr2 = Nothing
            Me.AcctCity = Nothing
            Me.AcctState = Nothing
            Me.AcctZip = Nothing
            Me.PayMethod = Nothing
            Me.TotalDue = Nothing
            Me.CustomerPO = Nothing
            Me.Card_Street = Nothing
            Me.Card_Zip = Nothing
            Me.Card_ExpDt = Nothing
            Me.Card_Auth_Amt = Nothing
            Me.Card_Auth_Exp = Nothing
            Me.Farm_Status = Nothing
            Me.Farm_Collection = Nothing
            Me.Farm_Agreement_ID = Nothing
            Me.Comm_Agreement_ID = Nothing
            Me.Comm_Entity_ID = Nothing
            Me.Comm_Entity_Type = Nothing
            Me.NumOfPassengers = Nothing
            Me.Rate = Nothing
            Me.HourlyInd = Nothing
            Me.FixedInd = Nothing
            Me.FixedRate = Nothing
            Me.FixedHours = Nothing
            Me.Occassion = Nothing
            Me.OdometerIn = Nothing
            Me.Vehicle_Type = Nothing
            Me.PickUp_Time = Nothing
            Me.DropOff_Time = Nothing
            Me.Passenger_Name = Nothing
            Me.HasBeenChanged = Nothing
            Me.Down_Pay_Req = Nothing
            Me.Down_Pay_Rec = Nothing
            Me.Res_Taken_By = Nothing
            Me.Res_Taken_Timestamp = Nothing
            Me.Last_Update_TimeStamp = Nothing
            Me.Standard_Gratuity = Nothing
            Me.Card_Action = Nothing
            Me.Card_Ref_CD = Nothing
            Me.Card_UserID = Nothing
            Me.Total_Other_Charges = Nothing
            Me.Zone_Profile = Nothing
            Me.AsDirected = Nothing
            Me.VIP = Nothing
            Me.RateRounding = Nothing
            Me.PickUpPhone = Nothing
            Me.PickUpPhoneExt = Nothing
            Me.Farm_Features = Nothing
            Me.Tax_Pct = Nothing
            Me.Special_Gratuity = Nothing
            Me.RateAgreementID = Nothing
            Me.alt_RefNo = Nothing
            Me.blockTime = Nothing
            Me.reservationNumber = Nothing
            Me.deptNumber = Nothing
            Me.Card_Type = Nothing
            Me.card_cvv = Nothing
            Me.FODriverInfo = Nothing
            Me.VendorRate = Nothing
            Me.Discount = Nothing
            Me.AgreementRateInfo = Nothing
            Me.Greeter = Nothing
            Me.secondDriver = Nothing
            Me.thirdDriver = Nothing
            Me.promotioncode = Nothing
            Me.greeterrequired = Nothing
            Me.OwnerID = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object, since cleanup has already been
        ' done.
        GC.SuppressFinalize(Me)
    End Sub

End Class
