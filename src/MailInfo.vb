''' <summary>
''' Carries one outgoing mail's recipient details and its send outcome: the customer number, name
''' and address, the in-house person, office, section and department, and the status, result text,
''' send time and an identifying GUID. Every string property except SendResult trims its value when
''' set, so assigning Nothing to those throws instead of storing it. Status uses the nested
''' SendStatus enum: None (0) is also the default for a new instance before any send is recorded, OK
''' is 1 and NG is 2. The GUID property only wraps its private field.
''' </summary>
Public Class MailInfo

    ''' <summary>
    ''' 送信状態
    ''' </summary>
    Public Enum SendStatus As Integer
        None = 0
        OK = 1
        NG = 2
    End Enum

    Private _custName As String
    Private _custAddress As String
    Private _personCharge As String
    Private _custOffice As String
    Private _custSection As String
    Private _custPost As String

    Public Property Status As SendStatus

    ''' <summary>
    ''' 顧客番号
    ''' </summary>
    Public Property CustNo As Long

    ''' <summary>
    ''' 顧客名
    ''' </summary>
    Public Property CustName As String
        Get
            Return _custName
        End Get
        Set(value As String)
            _custName = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 顧客メールアドレス
    ''' </summary>
    Public Property CustAddress As String
        Get
            Return _custAddress
        End Get
        Set(value As String)
            _custAddress = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 当社担当者
    ''' </summary>
    Public Property PersonCharge As String
        Get
            Return _personCharge
        End Get
        Set(value As String)
            _personCharge = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 当社店舗
    ''' </summary>
    Public Property CustOffice As String
        Get
            Return _custOffice
        End Get
        Set(value As String)
            _custOffice = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 当社課
    ''' </summary>
    Public Property CustSection As String
        Get
            Return _custSection
        End Get
        Set(value As String)
            _custSection = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 当社部
    ''' </summary>
    Public Property CustPost As String
        Get
            Return _custPost
        End Get
        Set(value As String)
            _custPost = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 送信結果
    ''' </summary>
    Public Property SendResult As String

    ''' <summary>
    ''' 送信時間
    ''' </summary>
    Public Property SendDatetime As DateTime

    Private _GUID As Guid
    ''' <summary>
    ''' メールGUID
    ''' </summary>
    Public Property GUID As Guid
        Get
            Return Me._GUID
        End Get
        Set(value As Guid)
            Me._GUID = value
        End Set
    End Property

End Class
