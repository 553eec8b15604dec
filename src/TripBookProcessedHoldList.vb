' Holds one entry of a processed or held trip-booking list as seven plain properties. There is no
' logic; each property only reads and writes its private field.
Imports Microsoft.VisualBasic

Public Class TripBookProcessedHoldList
    ''' <summary>
    ''' Fields get no initializers, so strings start as Nothing, integers as 0 and LogDate as
    ''' DateTime.MinValue.
    ''' </summary>
    Private _Sequence As Integer
    Private _ProcessedKey As String
    Private _LogDate As Date
    Private _Caption As String
    Private _LinkItem As String
    Private _OwnerID As Integer
    Private _TripID As Integer


    Public Property Sequence() As Integer
        Get
            Return _Sequence
        End Get
        Set(ByVal value As Integer)
            _Sequence = value
        End Set
    End Property
    ''' <summary>
    ''' No trimming or null handling, so callers receive Nothing when this was never set.
    ''' </summary>
    Public Property ProcessedKey() As String
        Get
            Return _ProcessedKey
        End Get
        Set(ByVal value As String)
            _ProcessedKey = value
        End Set
    End Property
    Public Property LogDate() As Date
        Get
            Return _LogDate
        End Get
        Set(ByVal value As Date)
            _LogDate = value
        End Set
    End Property
    Public Property Caption() As String
        Get
            Return _Caption
        End Get
        Set(ByVal value As String)
            _Caption = value
        End Set
    End Property
    Public Property LinkItem() As String
        Get
            Return _LinkItem
        End Get
        Set(ByVal value As String)
            _LinkItem = value
        End Set
    End Property
    Public Property OwnerID() As Integer
        Get
            Return _OwnerID
        End Get
        Set(ByVal value As Integer)
            _OwnerID = value
        End Set
    End Property
    Public Property TripID() As Integer
        Get
            Return _TripID
        End Get
        Set(ByVal value As Integer)
            _TripID = value
        End Set
    End Property

End Class
