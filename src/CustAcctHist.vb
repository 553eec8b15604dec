' Carries one saved card or account-history record between method arguments, data-reader rows and
' SQL parameters in CreditCardHolderUsedForBillingAccountService. Each property simply reads and
' writes its private field, except that AcctName, Card_Street and Card_zip trim on read and give
' "" for Nothing. The F-prefixed constants hold field names as text.
Imports Microsoft.VisualBasic

Public Class CustAcctHist
    ''' <summary>
    ''' Most constants equal their property names, for example FCard_zip holds "Card_zip".
    ''' FEncryptedccdata differs in letter case from the EncryptedccData property.
    ''' </summary>
    Public Const FAcctHistKey As String = "AcctHistKey"
    Public Const FCustomerID As String = "CustomerID"
    Public Const FCustomerAcct As String = "CustomerAcct"
    Public Const FPayMethod As String = "PayMethod"
    Public Const FUsageCount As String = "UsageCount"
    Public Const FAcctName As String = "AcctName"
    Public Const FCard_ExpDt As String = "Card_ExpDt"
    Public Const FCard_Street As String = "Card_Street"
    Public Const FCard_zip As String = "Card_zip"
    Public Const FCard_type As String = "Card_type"
    Public Const FCard_cvv As String = "Card_cvv"
    Public Const FCardLevel As String = "CardLevel"
    Public Const FAutoSendConfirm As String = "AutoSendConfirm"
    Public Const FLastuseddate As String = "Lastuseddate"
    Public Const FCompanyName As String = "CompanyName"
    Public Const FAccountID As String = "AccountID"
    Public Const FPORequired As String = "PORequired"
    Public Const FCCGRequired As String = "CCGRequired"
    Public Const FCcEncrypted As String = "CcEncrypted"
    Public Const FEncryptedccdata As String = "Encryptedccdata"
    Public Const FCreatedBy As String = "CreatedBy"
    Public Const FCreatedDate As String = "CreatedDate"
    Public Const FCreatedFrom As String = "CreatedFrom"
    Public Const FGroundPay_Email As String = "GroundPay_Email"


    ''' <summary>
    ''' Strings start as "", numbers as 0, and Dates as Nothing, which for a Date is
    ''' DateTime.MinValue. A fresh object therefore never returns Nothing from its string properties
    ''' unless one is assigned.
    ''' </summary>
    Private m_acctHistKey As Integer = 0
    Private m_customerID As Integer = 0
    Private m_customerAcct As String = ""
    Private m_payMethod As Integer = 0
    Private m_usageCount As Integer = 0
    Private m_acctName As String = ""
    Private m_card_ExpDt As Date = Nothing
    Private m_card_Street As String = ""
    Private m_card_zip As String = ""
    Private m_card_type As String = ""
    ''' <summary>
    ''' Kept as a Boolean even though Card_Default exposes it as a String.
    ''' </summary>
    Private m_card_default As Boolean = False
    Private m_card_cvv As String = ""
    Private m_cardLevel As Integer = 0
    Private m_autoSendConfirm As Integer = 0
    Private m_lastuseddate As Date = Nothing
    Private m_companyName As String = ""
    Private m_accountID As String = ""
    Private m_pORequired As Integer = 0
    Private m_cCGRequired As Integer = 0
    Private m_ccEncrypted As Integer = 0
    Private m_encryptedccData As String = ""
    Private m_type As Integer = 0
    Private m_eBiz_CustomerInternalId As String = ""
    Private m_eBiz_CustomerToken As String = ""
    Private m_eBiz_Email As String = ""
    Private m_CreatedBy As String = ""
    Private m_CreatedDate As Date = Nothing
    Private m_CreatedFrom As Integer = 0
    Private m_GroundPay_Email As String = ""
    Private m_EntityID As String = ""
    Private m_GroundPay_CountryCode As String = ""

    Public Property eBiz_Email() As String
        Get
            Return m_eBiz_Email
        End Get
        Set(ByVal value As String)
            m_eBiz_Email = value
        End Set
    End Property
    Public Property eBiz_CustomerInternalId() As String
        Get
            Return m_eBiz_CustomerInternalId
        End Get
        Set(ByVal value As String)
            m_eBiz_CustomerInternalId = value
        End Set
    End Property
    Public Property eBiz_CustomerToken() As String
        Get
            Return m_eBiz_CustomerToken
        End Get
        Set(ByVal value As String)
            m_eBiz_CustomerToken = value
        End Set
    End Property

    Public Property AcctHistKey() As Integer
        Get
            Return m_acctHistKey
        End Get
        Set(ByVal value As Integer)
            m_acctHistKey = value
        End Set
    End Property
    Public Property CustomerID() As Integer
        Get
            Return m_customerID
        End Get
        Set(ByVal value As Integer)
            m_customerID = value
        End Set
    End Property
    Public Property CustomerAcct() As String
        Get
            Return m_customerAcct
        End Get
        Set(ByVal value As String)
            m_customerAcct = value
        End Set
    End Property
    Public Property PayMethod() As Integer
        Get
            Return m_payMethod
        End Get
        Set(ByVal value As Integer)
            m_payMethod = value
        End Set
    End Property
    Public Property UsageCount() As Integer
        Get
            Return m_usageCount
        End Get
        Set(ByVal value As Integer)
            m_usageCount = value
        End Set
    End Property
    ''' <summary>
    ''' Trims on every read but stores the value as given, so " Ann " is kept but returned as "Ann".
    ''' The service's SQL parameters and event-log text all read through this getter.
    ''' </summary>
    Public Property AcctName() As String
        Get
            If m_acctName Is Nothing Then
                Return String.Empty
            Else
                Return m_acctName.Trim()
            End If
        End Get
        Set(ByVal value As String)
            m_acctName = value
        End Set
    End Property
    Public Property Card_ExpDt() As Date
        Get
            Return m_card_ExpDt
        End Get
        Set(ByVal value As Date)
            m_card_ExpDt = value
        End Set
    End Property
    ''' <summary>
    ''' Same rule as AcctName: Nothing reads as "" and surrounding spaces are dropped on read.
    ''' </summary>
    Public Property Card_Street() As String
        Get
            If m_card_Street Is Nothing Then
                Return String.Empty
            Else
                Return m_card_Street.Trim()
            End If
        End Get
        Set(ByVal value As String)
            m_card_Street = value
        End Set
    End Property
    ''' <summary>
    ''' Same trimming rule, so a zip stored as "12345 " is written to SQL as "12345".
    ''' </summary>
    Public Property Card_zip() As String
        Get
            If m_card_zip Is Nothing Then
                Return String.Empty
            Else
                Return m_card_zip.Trim()
            End If
        End Get
        Set(ByVal value As String)
            m_card_zip = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the trimmed properties, returned exactly as stored. The service writes it to the
    ''' saveas column.
    ''' </summary>
    Public Property Card_type() As String
        Get
            Return m_card_type
        End Get
        Set(ByVal value As String)
            m_card_type = value
        End Set
    End Property
    ''' <summary>
    ''' Converts between String and the Boolean field with Visual Basic's implicit conversion. The
    ''' getter returns "True" or "False", and setting text that is not a Boolean value throws
    ''' InvalidCastException.
    ''' </summary>
    Public Property Card_Default() As String
        Get
            Return m_card_default
        End Get
        Set(ByVal value As String)
            m_card_default = value
        End Set
    End Property
    Public Property Card_cvv() As String
        Get
            Return m_card_cvv
        End Get
        Set(ByVal value As String)
            m_card_cvv = value
        End Set
    End Property
    Public Property CardLevel() As Integer
        Get
            Return m_cardLevel
        End Get
        Set(ByVal value As Integer)
            m_cardLevel = value
        End Set
    End Property
    Public Property AutoSendConfirm() As Integer
        Get
            Return m_autoSendConfirm
        End Get
        Set(ByVal value As Integer)
            m_autoSendConfirm = value
        End Set
    End Property
    Public Property Lastuseddate() As Date
        Get
            Return m_lastuseddate
        End Get
        Set(ByVal value As Date)
            m_lastuseddate = value
        End Set
    End Property
    Public Property CompanyName() As String
        Get
            Return m_companyName
        End Get
        Set(ByVal value As String)
            m_companyName = value
        End Set
    End Property
    Public Property AccountID() As String
        Get
            Return m_accountID
        End Get
        Set(ByVal value As String)
            m_accountID = value
        End Set
    End Property
    Public Property PORequired() As Integer
        Get
            Return m_pORequired
        End Get
        Set(ByVal value As Integer)
            m_pORequired = value
        End Set
    End Property
    Public Property CCGRequired() As Integer
        Get
            Return m_cCGRequired
        End Get
        Set(ByVal value As Integer)
            m_cCGRequired = value
        End Set
    End Property
    Public Property CcEncrypted() As Integer
        Get
            Return m_ccEncrypted
        End Get
        Set(ByVal value As Integer)
            m_ccEncrypted = value
        End Set
    End Property
    ''' <summary>
    ''' In the service this holds the value that EncryptByKey encrypts on insert, or the token that
    ''' selects rows on update and lookup.
    ''' </summary>
    Public Property EncryptedccData() As String
        Get
            Return m_encryptedccData
        End Get
        Set(ByVal value As String)
            m_encryptedccData = value
        End Set
    End Property
    Public Property Type() As Integer
        Get
            Return m_type
        End Get
        Set(ByVal value As Integer)
            m_type = value
        End Set
    End Property
    Public Property CreatedBy() As String
        Get
            Return m_CreatedBy
        End Get
        Set(ByVal value As String)
            m_CreatedBy = value
        End Set
    End Property
    Public Property CreatedDate() As Date
        Get
            Return m_CreatedDate
        End Get
        Set(ByVal value As Date)
            m_CreatedDate = value
        End Set
    End Property
    Public Property CreatedFrom() As Integer
        Get
            Return m_CreatedFrom
        End Get
        Set(ByVal value As Integer)
            m_CreatedFrom = value
        End Set
    End Property
    Public Property GroundPay_Email() As String
        Get
            Return m_GroundPay_Email
        End Get
        Set(ByVal value As String)
            m_GroundPay_Email = value
        End Set
    End Property
    ''' <summary>
    ''' The service writes this to Entity_ID and also matches it against AccountGroup.CustomerAcct.
    ''' </summary>
    Public Property EntityID() As String
        Get
            Return m_EntityID
        End Get
        Set(ByVal value As String)
            m_EntityID = value
        End Set
    End Property
    ''' <summary>
    ''' Read back from the table with isnull, so a looked-up record holds "" rather than Nothing
    ''' when the column is NULL.
    ''' </summary>
    Public Property GroundPay_CountryCode() As String
        Get
            Return m_GroundPay_CountryCode
        End Get
        Set(ByVal value As String)
            m_GroundPay_CountryCode = value
        End Set
    End Property

End Class
