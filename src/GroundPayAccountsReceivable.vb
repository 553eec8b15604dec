''' <summary>
''' Holds one receivable record as mutable properties, each reading and writing its own private
''' backing field with no validation, conversion or side effects. Callers fill it field by field and
''' read it back, and nothing here ties the fields to one another, so keeping them consistent rests
''' with whoever populates it.
''' </summary>
Public Class GroundPayAccountsReceivable
    ''' <summary>
    ''' Never-assigned Integer reads as 0, indistinguishable from a real zero.
    ''' </summary>
    Private _FirstTripID As Integer
    Private _CustomerAcct As String
    Private _GroupInvoiceNum As String
    Private _GroundPayUUID As String
    ''' <summary>
    ''' Decimal keeps amounts exact; an unset instance reads as 0 rather than Nothing, so a missing
    ''' amount and a zero payment look alike.
    ''' </summary>
    Private _GroundPayAmountPaid As Decimal
    ''' <summary>
    ''' Nullable so a record can carry no timestamp; check HasValue before reading Value.
    ''' </summary>
    Private _TimestampSent As Date?
    Private _InvoiceID As String
    Private _CustFullName As String
    Private _InvoiceDate As Date?
    ''' <summary>
    ''' Nullable Integer rather than Boolean: any number passes through unchanged, and Nothing means
    ''' unset.
    ''' </summary>
    Private _IsArchived As Integer?

    Public Property FirstTripID() As Integer
        Get
            Return _FirstTripID
        End Get
        Set(value As Integer)
            _FirstTripID = value
        End Set
    End Property

    Public Property CustomerAcct() As String
        Get
            Return _CustomerAcct
        End Get
        Set(value As String)
            _CustomerAcct = value
        End Set
    End Property

    Public Property GroupInvoiceNum() As String
        Get
            Return _GroupInvoiceNum
        End Get
        Set(value As String)
            _GroupInvoiceNum = value
        End Set
    End Property

    Public Property GroundPayUUID() As String
        Get
            Return _GroundPayUUID
        End Get
        Set(value As String)
            _GroundPayUUID = value
        End Set
    End Property

    Public Property GroundPayAmountPaid() As Decimal
        Get
            Return _GroundPayAmountPaid
        End Get
        Set(value As Decimal)
            _GroundPayAmountPaid = value
        End Set
    End Property

    Public Property TimestampSent() As Date?
        Get
            Return _TimestampSent
        End Get
        Set(value As Date?)
            _TimestampSent = value
        End Set
    End Property
    Public Property InvoiceID() As String
        Get
            Return _InvoiceID
        End Get
        Set(value As String)
            _InvoiceID = value
        End Set
    End Property
    Public Property CustFullName() As String
        Get
            Return _CustFullName
        End Get
        Set(value As String)
            _CustFullName = value
        End Set
    End Property

    Public Property InvoiceDate() As Date?
        Get
            Return _InvoiceDate
        End Get
        Set(value As Date?)
            _InvoiceDate = value
        End Set
    End Property

    Public Property IsArchived() As Integer?
        Get
            Return _IsArchived
        End Get
        Set(value As Integer?)
            _IsArchived = value
        End Set
    End Property
End Class
