' Defines plain data classes for the result of GroundPayAPI.PreAuthByHostedPaymentsAccountId. The
' top-level class holds ids, a token, a success flag, a code, a duration and nested detail
' objects. Nested classes hold the amounts and the issuer, avs and cvv responses. The classes hold
' no logic. The service serializes a GroundpayResponse with Json.NET, so each property name,
' casing included, is the JSON key the client receives, and renaming a property changes that
' contract. Every field starts at its type's default: Nothing for strings, lists and nested
' objects, 0 for numbers and False for the flag.
Imports Microsoft.VisualBasic

''' <summary>
''' The nested objects and the detail list start as Nothing and stay that way unless assigned, so
''' code that reads amountDetails, issuerResponseDetails, accountDetails or responseDetails must
''' check for Nothing first.
''' </summary>
Public Class GroundpayResponse
    Private _transactionID As String
    Public Property transactionID() As String
        Get
            Return _transactionID
        End Get
        Set(ByVal value As String)
            _transactionID = value
        End Set
    End Property
    Private _token As String
    Public Property token() As String
        Get
            Return _token
        End Get
        Set(ByVal value As String)
            _token = value
        End Set
    End Property
    Private _amountDetails As Amountdetails
    Public Property amountDetails() As Amountdetails
        Get
            Return _amountDetails
        End Get
        Set(ByVal value As Amountdetails)
            _amountDetails = value
        End Set
    End Property
    Private _issuerResponseDetails As Issuerresponsedetails
    Public Property issuerResponseDetails() As Issuerresponsedetails
        Get
            Return _issuerResponseDetails
        End Get
        Set(ByVal value As Issuerresponsedetails)
            _issuerResponseDetails = value
        End Set
    End Property
    Private _accountDetails As AccountDetails
    Public Property accountDetails() As AccountDetails
        Get
            Return _accountDetails
        End Get
        Set(ByVal value As AccountDetails)
            _accountDetails = value
        End Set
    End Property
    Private _actionGuid As String
    Public Property actionGuid() As String
        Get
            Return _actionGuid
        End Get
        Set(ByVal value As String)
            _actionGuid = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False, so a response object that was never filled in reads as failed rather than
    ''' successful.
    ''' </summary>
    Private _isSuccessful As Boolean
    Public Property isSuccessful() As Boolean
        Get
            Return _isSuccessful
        End Get
        Set(ByVal value As Boolean)
            _isSuccessful = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 0 when unset, so this class alone cannot tell a 0 code from a missing one.
    ''' </summary>
    Private _responseCode As Integer
    Public Property responseCode() As Integer
        Get
            Return _responseCode
        End Get
        Set(ByVal value As Integer)
            _responseCode = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing, not as an empty list, so code must check for Nothing before looping over
    ''' it.
    ''' </summary>
    Private _responseDetails As List(Of ResponseDetail)
    Public Property responseDetails() As List(Of ResponseDetail)
        Get
            Return _responseDetails
        End Get
        Set(ByVal value As List(Of ResponseDetail))
            _responseDetails = value
        End Set
    End Property
    ''' <summary>
    ''' Whole milliseconds in an Integer, which covers durations up to about 24.8 days
    ''' (2,147,483,647 ms).
    ''' </summary>
    Private _durationInMilliseconds As Integer
    Public Property durationInMilliseconds() As Integer
        Get
            Return _durationInMilliseconds
        End Get
        Set(ByVal value As Integer)
            _durationInMilliseconds = value
        End Set
    End Property
End Class

''' <summary>
''' Every amount here is a Single, which keeps about seven significant digits. A value such as 19.99
''' is stored as the nearest binary fraction, and a total such as 1234567.89 cannot keep its cents.
''' The service passes its preauthorization amount as a Decimal, so converting between that and
''' these fields can round.
''' </summary>
Public Class Amountdetails
    Private _attemptedSubtotalAmount As Single
    Public Property attemptedSubtotalAmount() As Single
        Get
            Return _attemptedSubtotalAmount
        End Get
        Set(ByVal value As Single)
            _attemptedSubtotalAmount = value
        End Set
    End Property
    Private _appliedSubtotalAmount As Single
    Public Property appliedSubtotalAmount() As Single
        Get
            Return _appliedSubtotalAmount
        End Get
        Set(ByVal value As Single)
            _appliedSubtotalAmount = value
        End Set
    End Property
    Private _attemptedTaxAmount As Single
    Public Property attemptedTaxAmount() As Single
        Get
            Return _attemptedTaxAmount
        End Get
        Set(ByVal value As Single)
            _attemptedTaxAmount = value
        End Set
    End Property
    Private _appliedTaxAmount As Single
    Public Property appliedTaxAmount() As Single
        Get
            Return _appliedTaxAmount
        End Get
        Set(ByVal value As Single)
            _appliedTaxAmount = value
        End Set
    End Property
    Private _attemptedTotalAmount As Single
    Public Property attemptedTotalAmount() As Single
        Get
            Return _attemptedTotalAmount
        End Get
        Set(ByVal value As Single)
            _attemptedTotalAmount = value
        End Set
    End Property
    Private _approvedTotalAmount As Single
    Public Property approvedTotalAmount() As Single
        Get
            Return _approvedTotalAmount
        End Get
        Set(ByVal value As Single)
            _approvedTotalAmount = value
        End Set
    End Property
End Class

''' <summary>
''' Each outcome is split into a code and a description string. The codes are kept as text, so codes
''' with letters or leading zeros stay as sent.
''' </summary>
Public Class Issuerresponsedetails
    Private _issuerResponseCode As String
    Public Property issuerResponseCode() As String
        Get
            Return _issuerResponseCode
        End Get
        Set(ByVal value As String)
            _issuerResponseCode = value
        End Set
    End Property
    Private _issuerResponseDescription As String
    Public Property issuerResponseDescription() As String
        Get
            Return _issuerResponseDescription
        End Get
        Set(ByVal value As String)
            _issuerResponseDescription = value
        End Set
    End Property
    Private _avsResponseCode As String
    Public Property avsResponseCode() As String
        Get
            Return _avsResponseCode
        End Get
        Set(ByVal value As String)
            _avsResponseCode = value
        End Set
    End Property
    Private _avsResponseDescription As String
    Public Property avsResponseDescription() As String
        Get
            Return _avsResponseDescription
        End Get
        Set(ByVal value As String)
            _avsResponseDescription = value
        End Set
    End Property
    Private _cvvResponseCode As String
    Public Property cvvResponseCode() As String
        Get
            Return _cvvResponseCode
        End Get
        Set(ByVal value As String)
            _cvvResponseCode = value
        End Set
    End Property
    Private _cvvResponseDescription As String
    Public Property cvvResponseDescription() As String
        Get
            Return _cvvResponseDescription
        End Get
        Set(ByVal value As String)
            _cvvResponseDescription = value
        End Set
    End Property
    Private _authCode As String
    Public Property authCode() As String
        Get
            Return _authCode
        End Get
        Set(ByVal value As String)
            _authCode = value
        End Set
    End Property
    ''' <summary>
    ''' The only numeric member in this class; it defaults to 0 when unset.
    ''' </summary>
    Private _processingNetwork As Integer
    Public Property processingNetwork() As Integer
        Get
            Return _processingNetwork
        End Get
        Set(ByVal value As Integer)
            _processingNetwork = value
        End Set
    End Property
End Class
