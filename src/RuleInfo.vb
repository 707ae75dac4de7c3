''' <summary>
''' スキーマ：Rule
''' </summary>
Public Class RuleInfo

    ''' <summary>
    ''' ルールNo
    ''' </summary>
    Public Property RuleNo As Long

    ''' <summary>
    ''' ルール名
    ''' </summary>
    Public Property RuleName As String

    ''' <summary>
    ''' 区分
    ''' </summary>
    Public Property Classification As Long

    ''' <summary>
    ''' 指定日
    ''' </summary>
    Public Property SpecificationDay As String

    ''' <summary>
    ''' 指定曜日
    ''' </summary>
    Public Property SpecificationWeek As String

    ''' <summary>
    ''' 指定時間
    ''' </summary>
    Public Property SpecificationTime As String

    ''' <summary>
    ''' 備考
    ''' </summary>
    Public Property Memo As String

    ''' <summary>
    ''' 参照テーブル
    ''' </summary>
    Public Property ObjectSql As String

    ''' <summary>
    ''' 固定条件
    ''' </summary>
    Public Property FixedConditions As String

    ''' <summary>
    ''' アクション
    ''' </summary>
    Public Property ActionNo As Long
End Class
