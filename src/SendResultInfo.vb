''' <summary>
''' Carries one customer's send-result entry together with the stock details it refers to, as filled
''' by the builders in SendResultDataSet. Each property is a plain get/set over a private field with
''' no validation or conversion of its own. Any parsing happens in the code that assigns the values,
''' and the only defaults are those of the field types.
''' </summary>
Public Class SendResultInfo

    ''' <summary>
    ''' Holds the DataType mapped from the row's text code "0" to "3"; an unmatched code leaves it
    ''' at Send.
    ''' </summary>
    Private _SendResultType As DataType
    ''' <summary>
    ''' The numeric fields are assigned from row text by implicit conversion, so text that is not a
    ''' whole number throws during assignment in the builder.
    ''' </summary>
    Private _CustNo As Long
    Private _CustCode As String
    Private _CustName As String
    ''' <summary>
    ''' Receives the raw "Stock" column value, not its text, so a DBNull there throws on assignment.
    ''' </summary>
    Private _StockNo As Long
    ''' <summary>
    ''' Only GetSendResultInfo fills it; entries from GetNoSendResultInfo keep 0.
    ''' </summary>
    Private _HopeNum As Long
    Private _StockClass As Long
    ''' <summary>
    ''' String fields start as Nothing until a builder assigns them. The builders assign ToString
    ''' text, which for DBNull is an empty string, never Nothing.
    ''' </summary>
    Private _StockName As String
    Private _Address As String
    Private _Area As String
    ''' <summary>
    ''' Price, Area and the other stock text fields are copied as-is, with no numeric parsing.
    ''' </summary>
    Private _Price As String
    Private _Trader As String
    Private _TraderTel As String
    Private _Feature As String
    Private _Rank As String
    ''' <summary>
    ''' Boolean flags are True only when the source text is exactly "1".
    ''' </summary>
    Private _IsGuide As Boolean
    Private _IsReSend As Boolean '再送フラグ
    ''' <summary>
    ''' The date fields hold the row text unchanged, possibly empty; no date parsing takes place.
    ''' </summary>
    Private _ObiDate As String
    Private _GenshiDate As String
    Private _ZumenDate As String
    Private _MadoriDate As String
    Private _PhotoDate As String
    Private _MapDate As String
    ''' <summary>
    ''' Neither builder in SendResultDataSet assigns it, so entries built there leave it Nothing.
    ''' </summary>
    Private _FAXDate As String
    Private _StockCode As String
    Private _IsSyodan As Boolean
    Private _IsSeiyaku As Boolean
    Private _IsHeyadame As Boolean
    ''' <summary>
    ''' Empty source text becomes 0; other text is converted to Long.
    ''' </summary>
    Private _ChangeCount As Long
    Private _IsChangeFlag As Boolean
    ''' <summary>
    ''' These fields through OwnerTel come from the first "Stock" row, shared by every entry built
    ''' from the same load.
    ''' </summary>
    Private _Syougaku As String
    Private _Chuugaku As String
    Private _JpDate As String
    Private _AdDate As String
    Private _OwnerName As String
    Private _OwnerTel As String
    ''' <summary>
    ''' Parsed with Double.TryParse, so unparsable text arrives as 0.
    ''' </summary>
    Private _Point As Double
    ''' <summary>
    ''' Employment and DepartmentName come from the customer row, not from "Stock".
    ''' </summary>
    Private _Employment As String
    Private _DepartmentName As String

    ''' <summary>
    ''' 送信日付種別
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DataType
        ''' <summary>
        ''' The numeric values match the text codes in the SendResultType column: "0" maps to Send,
        ''' "1" to NotSend, "2" to ReSend and "3" to ChangeSend.
        ''' </summary>
        Send = 0
        ''' <summary>
        ''' NotSend rows are the ones GetAllCustNumber leaves out and GetNoSendResultInfo collects.
        ''' </summary>
        NotSend = 1
        ReSend = 2
        ChangeSend = 3
    End Enum

    ''' <summary>
    ''' A value outside the enum is accepted, since the setter only stores it.
    ''' </summary>
    Public Property SendResultType() As DataType
        Get
            Return _SendResultType
        End Get
        Set(ByVal value As DataType)
            _SendResultType = value
        End Set
    End Property

    Public Property CustNo() As Long
        Get
            Return _CustNo
        End Get
        Set(ByVal value As Long)
            _CustNo = value
        End Set
    End Property
    Public Property CustCode() As String
        Get
            Return _CustCode
        End Get
        Set(ByVal value As String)
            _CustCode = value
        End Set
    End Property
    Public Property CustName() As String
        Get
            Return _CustName
        End Get
        Set(ByVal value As String)
            _CustName = value
        End Set
    End Property
    Public Property StockNo() As Long
        Get
            Return _StockNo
        End Get
        Set(ByVal value As Long)
            _StockNo = value
        End Set
    End Property
    Public Property HopeNum() As Long
        Get
            Return _HopeNum
        End Get
        Set(ByVal value As Long)
            _HopeNum = value
        End Set
    End Property

    Public Property StockClass() As Long
        Get
            Return _StockClass
        End Get
        Set(ByVal value As Long)
            _StockClass = value
        End Set
    End Property
    Public Property StockName() As String
        Get
            Return _StockName
        End Get
        Set(ByVal value As String)
            _StockName = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            _Address = value
        End Set
    End Property

    Public Property Area() As String
        Get
            Return _Area
        End Get
        Set(ByVal value As String)
            _Area = value
        End Set
    End Property

    Public Property Price() As String
        Get
            Return _Price
        End Get
        Set(ByVal value As String)
            _Price = value
        End Set
    End Property

    Public Property Trader() As String
        Get
            Return _Trader
        End Get
        Set(ByVal value As String)
            _Trader = value
        End Set
    End Property

    Public Property TraderTel() As String
        Get
            Return _TraderTel
        End Get
        Set(ByVal value As String)
            _TraderTel = value
        End Set
    End Property

    Public Property Feature() As String
        Get
            Return _Feature
        End Get
        Set(ByVal value As String)
            _Feature = value
        End Set
    End Property

    Public Property Rank() As String
        Get
            Return _Rank
        End Get
        Set(ByVal value As String)
            _Rank = value
        End Set
    End Property

    Public Property IsGuide() As Boolean
        Get
            Return _IsGuide
        End Get
        Set(ByVal value As Boolean)
            _IsGuide = value
        End Set
    End Property

    ''' <summary>
    ''' Read from its own IsReSend column, independent of SendResultType, so an entry of type ReSend
    ''' can still have this flag False.
    ''' </summary>
    Public Property IsReSend() As Boolean
        Get
            Return _IsReSend
        End Get
        Set(ByVal value As Boolean)
            _IsReSend = value
        End Set
    End Property

    Public Property ObiDate() As String
        Get
            Return _ObiDate
        End Get
        Set(ByVal value As String)
            _ObiDate = value
        End Set
    End Property

    Public Property GenshiDate() As String
        Get
            Return _GenshiDate
        End Get
        Set(ByVal value As String)
            _GenshiDate = value
        End Set
    End Property

    Public Property ZumenDate() As String
        Get
            Return _ZumenDate
        End Get
        Set(ByVal value As String)
            _ZumenDate = value
        End Set
    End Property

    Public Property MadoriDate() As String
        Get
            Return _MadoriDate
        End Get
        Set(ByVal value As String)
            _MadoriDate = value
        End Set
    End Property

    Public Property PhotoDate() As String
        Get
            Return _PhotoDate
        End Get
        Set(ByVal value As String)
            _PhotoDate = value
        End Set
    End Property

    Public Property MapDate() As String
        Get
            Return _MapDate
        End Get
        Set(ByVal value As String)
            _MapDate = value
        End Set
    End Property
    Public Property FAXDate() As String
        Get
            Return _FAXDate
        End Get
        Set(ByVal value As String)
            _FAXDate = value
        End Set
    End Property


    Public Property StockCode() As String
        Get
            Return _StockCode
        End Get
        Set(ByVal value As String)
            _StockCode = value
        End Set
    End Property

    Public Property IsSyodan() As Boolean
        Get
            Return _IsSyodan
        End Get
        Set(ByVal value As Boolean)
            _IsSyodan = value
        End Set
    End Property

    Public Property IsSeiyaku() As Boolean
        Get
            Return _IsSeiyaku
        End Get
        Set(ByVal value As Boolean)
            _IsSeiyaku = value
        End Set
    End Property

    Public Property IsHeyadame() As Boolean
        Get
            Return _IsHeyadame
        End Get
        Set(ByVal value As Boolean)
            _IsHeyadame = value
        End Set
    End Property

    Public Property ChangeCount() As Long
        Get
            Return _ChangeCount
        End Get
        Set(ByVal value As Long)
            _ChangeCount = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from its own column, separate from ChangeCount; the class does nothing to keep the
    ''' two consistent.
    ''' </summary>
    Public Property IsChangeFlag() As Boolean
        Get
            Return _IsChangeFlag
        End Get
        Set(ByVal value As Boolean)
            _IsChangeFlag = value
        End Set
    End Property

    Public Property Syougaku() As String
        Get
            Return _Syougaku
        End Get
        Set(ByVal value As String)
            _Syougaku = value
        End Set
    End Property

    Public Property Chuugaku() As String
        Get
            Return _Chuugaku
        End Get
        Set(ByVal value As String)
            _Chuugaku = value
        End Set
    End Property

    Public Property JpDate() As String
        Get
            Return _JpDate
        End Get
        Set(ByVal value As String)
            _JpDate = value
        End Set
    End Property

    Public Property AdDate() As String
        Get
            Return _AdDate
        End Get
        Set(ByVal value As String)
            _AdDate = value
        End Set
    End Property

    Public Property OwnerName() As String
        Get
            Return _OwnerName
        End Get
        Set(ByVal value As String)
            _OwnerName = value
        End Set
    End Property
    Public Property OwnerTel() As String
        Get
            Return _OwnerTel
        End Get
        Set(ByVal value As String)
            _OwnerTel = value
        End Set
    End Property

    Public Property Point() As Double
        Get
            Return _Point
        End Get
        Set(ByVal value As Double)
            _Point = value
        End Set
    End Property

    Public Property Employment() As String
        Get
            Return _Employment
        End Get
        Set(ByVal value As String)
            _Employment = value
        End Set
    End Property

    Public Property DepartmentName() As String
        Get
            Return _DepartmentName
        End Get
        Set(ByVal value As String)
            _DepartmentName = value
        End Set
    End Property
End Class
