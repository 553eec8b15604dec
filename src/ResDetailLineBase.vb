' Acts purely as a data carrier: every member is an auto-implemented read/write property, so
' values come only from whoever fills the object, and nothing is validated, computed or kept in
' step between fields. Related facts sit in separate members, such as PickUpDate beside
' PickUp_Time, so callers must read and write each side themselves.
Imports Microsoft.VisualBasic

    ''' <summary>
    ''' Public and not MustInherit, so it can be created directly with the implicit parameterless
    ''' constructor.
    ''' </summary>
    Public Class ResDetailLineBase
#Region "Public Properties"
        Public Property CallerName As String = ""
        Public Property CallerEmail As String = ""
        Public Property CallerPhone As String = ""
        Public Property CustomerAcct As String = ""
        Public Property AccountGroup As String = ""
        ''' <summary>
        ''' An unassigned ID reads as 0, so code reading these cannot tell a real zero ID from one
        ''' never set.
        ''' </summary>
        Public Property TripID As Integer = 0
        Public Property GroupID As Integer = 0
        Public Property GroupName As String = ""
        Public Property ProviderID As Integer = 0
        Public Property ProviderResID As Integer = 0
        Public Property LocationID As Integer = 0
        Public Property CustomerID As Integer = 0
        ''' <summary>
        ''' Driver references are String while VehicleID is Integer, and secondDriver and
        ''' thirdDriver are also String, so driver and vehicle keys need different handling.
        ''' </summary>
        Public Property DriverID As String = ""
        Public Property DriverPreferred As Integer = 0
        Public Property VehicleID As Integer = 0
        ''' <summary>
        ''' Assigning Nothing to a Date gives Date.MinValue, not a null, so an unset date must be
        ''' tested against Date.MinValue.
        ''' </summary>
        Public Property PickUpDate As Date = Nothing
        Public Property DropOffDate As Date = Nothing
        Public Property BookedDate As Date = Nothing
        Public Property StatusKey As Integer = 0
        Public Property PickUpZone As String = ""
        Public Property DropOffZone As String = ""
        Public Property ResNotes1 As String = ""
        Public Property ResNotes3 As String = ""
        Public Property ResNotes10 As String = ""
        Public Property ResNotes As String = ""
        Public Property AcctName As String = ""
        Public Property AcctAddr1 As String = ""
        Public Property AcctAddr2 As String = ""
        Public Property AcctCity As String = ""
        Public Property AcctState As String = ""
        Public Property AcctZip As String = ""
        Public Property PayMethod As Integer = 0
        ''' <summary>
        ''' Nothing on a Decimal yields 0D, the same value Rate and FixedRate get with no
        ''' initializer at all.
        ''' </summary>
        Public Property TotalDue As Decimal = Nothing
        Public Property CustomerPO As String = ""
        Public Property Card_Street As String = ""
        Public Property Card_Zip As String = ""
        Public Property Card_ExpDt As Date = Nothing
        Public Property Card_Auth_Amt As Decimal = Nothing
        Public Property Card_Auth_Exp As Date = Nothing
        ''' <summary>
        ''' The Farm and Comm agreement IDs are Double, unlike the Integer IDs above, so comparing
        ''' or joining them with those needs a conversion.
        ''' </summary>
        Public Property Farm_Status As Double = 0
        Public Property Farm_Collection As Double = 0
        Public Property Farm_Agreement_ID As Double = 0
        Public Property Comm_Agreement_ID As Double = 0
        Public Property Comm_Entity_ID As String = ""
        Public Property Comm_Entity_Type As String = ""
        Public Property NumOfPassengers As Integer = 0
        Public Property Rate As Decimal
        ''' <summary>
        ''' These indicators are Integer, not Boolean, so any whole number is accepted and no range
        ''' is enforced here.
        ''' </summary>
        Public Property HourlyInd As Integer = 0
        Public Property FixedInd As Integer = 0
        Public Property FixedRate As Decimal
        Public Property FixedHours As Double
        Public Property Occassion As String = ""
        Public Property OdometerIn As Decimal
        Public Property Vehicle_Type As Integer = 0
        ''' <summary>
        ''' These time strings are separate from PickUpDate and DropOffDate, and nothing here parses
        ''' or matches them against those dates.
        ''' </summary>
        Public Property PickUp_Time As String = ""
        Public Property DropOff_Time As String = ""
        Public Property Passenger_Name As String = ""
        ''' <summary>
        ''' No property in this class sets HasBeenChanged when another value changes, so it is only
        ''' as current as the caller leaves it.
        ''' </summary>
        Public Property HasBeenChanged As String = ""
        Public Property Down_Pay_Req As Decimal
        Public Property Down_Pay_Rec As Decimal
        Public Property Res_Taken_By As String = ""
        Public Property Res_Taken_Timestamp As Date = Nothing
        Public Property Last_Update_TimeStamp As Date = Nothing
        ''' <summary>
        ''' Standard_Gratuity is Double while Special_Gratuity and TotalDue are Decimal, and in VB a
        ''' Decimal times a Double yields a Double: for example, 100D * 0.2 gives Double 20, which
        ''' needs CDec before storing back into a Decimal property.
        ''' </summary>
        Public Property Standard_Gratuity As Double = 0
        Public Property Card_Action As String = ""
        Public Property Card_Ref_CD As String = ""
        Public Property Card_UserID As String = ""
        Public Property Total_Other_Charges As Decimal = Nothing
        Public Property Zone_Profile As String = ""
        Public Property AsDirected As Integer = 0
        Public Property VIP As Integer = 0
        Public Property RateRounding As Double = 0
        Public Property PickUpPhone As String = ""
        Public Property PickUpPhoneExt As String = ""
        Public Property Farm_Features As String = ""
        ''' <summary>
        ''' Stored as whatever number the caller gives, with no check that it is a fraction or a
        ''' whole percentage.
        ''' </summary>
        Public Property Tax_Pct As Double = 0
        Public Property Special_Gratuity As Decimal = Nothing
        Public Property RateAgreementID As Integer = 0
        Public Property alt_RefNo As String = ""
        Public Property blockTime As Integer = 0
        Public Property reservationNumber As String = ""
        Public Property deptNumber As String = ""
        Public Property Card_Type As String = ""
        Public Property card_cvv As String = ""
        Public Property FODriverInfo As String = ""
        Public Property VendorRate As Decimal = Nothing
        Public Property Discount As String = ""
        Public Property AgreementRateInfo As String = ""
        Public Property Greeter As String = ""
        Public Property secondDriver As String = ""
        Public Property thirdDriver As String = ""
        Public Property promotioncode As String = ""
        Public Property greeterrequired As Integer = 0
        Public Property OwnerID As Integer = 0
        Public Property ResNotes8 As String = ""
        Public Property ResNotes9 As String = ""
        Public Property timeZoneTime As Date = Nothing
        Public Property CarSeat As Integer = 0
        Public Property Card_Auth_Cd As String = ""
        Public Property Card_Okd_By As String = ""
        Public Property Source As String = ""
        Public Property TripPrivateNotes As String = ""
        Public Property ResNotes4 As String = ""
        Public Property PO1 As String = ""
        Public Property PO2 As String = ""
        Public Property PO3 As String = ""
        Public Property PO4 As String = ""
        Public Property PO5 As String = ""
        Public Property RateAgreementName As String = ""
        ''' <summary>
        ''' TaxExempt is a Double rather than a Boolean, so any numeric value is kept as is.
        ''' </summary>
        Public Property TaxExempt As Double = 0
        Public Property EBiz_CustomerToken As String = ""
        Public Property EBiz_CustomerInternalId As String = ""
        Public Property EBiz_Email As String = ""

#End Region

    End Class
