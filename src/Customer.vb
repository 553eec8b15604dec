' Holds one customer's name, postal address, email, phone and country as ten independent string
' properties. Each property is backed by its own private field and has no validation, trimming or
' formatting. Every value starts as Nothing until it is set, and the setters store Nothing or
' empty strings unchanged, so callers that build addresses or compare names must handle both.
Imports Microsoft.VisualBasic

Public Class Customer
    Private _First_Name As String
    Public Property First_Name() As String
        Get
            Return _First_Name
        End Get
        Set(ByVal value As String)
            _First_Name = value
        End Set
    End Property

    Private _Last_Name As String
    Public Property Last_Name() As String
        Get
            Return _Last_Name
        End Get
        Set(ByVal value As String)
            _Last_Name = value
        End Set
    End Property

    Private _Street As String
    Public Property Street() As String
        Get
            Return _Street
        End Get
        Set(ByVal value As String)
            _Street = value
        End Set
    End Property

    Private _Address2 As String
    ''' <summary>
    ''' A second address line kept apart from Street; nothing here joins the two, so code that
    ''' prints a full address must combine them itself.
    ''' </summary>
    Public Property Address2() As String
        Get
            Return _Address2
        End Get
        Set(ByVal value As String)
            _Address2 = value
        End Set
    End Property

    Private _City As String
    Public Property City() As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            _City = value
        End Set
    End Property

    Private _State As String
    Public Property State() As String
        Get
            Return _State
        End Get
        Set(ByVal value As String)
            _State = value
        End Set
    End Property

    Private _Zip As String
    ''' <summary>
    ''' Kept as a String, so leading zeros such as "02134" are kept and no numeric or format check
    ''' is made.
    ''' </summary>
    Public Property Zip() As String
        Get
            Return _Zip
        End Get
        Set(ByVal value As String)
            _Zip = value
        End Set
    End Property

    Private _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Private _Phone As String
    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(ByVal value As String)
            _Phone = value
        End Set
    End Property

    Private _Country As String
    Public Property Country() As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            _Country = value
        End Set
    End Property
End Class
