' Keeps process-wide application settings in shared properties: the startup folder, editor and
' selection identifiers, the calling form's number, and two Boolean switches. Only AppPath gets a
' value on its own. The rest hold their type defaults until some caller sets them.
Imports System.Windows.Forms
Public Class SystemProperty

    Private Shared _AppPath As String

    ''' <summary>
    ''' The shared constructor runs once, before the first access to any shared member, so AppPath
    ''' already holds Application.StartupPath, the folder of the running executable, on first read.
    ''' Assigning AppPath later overrides it for the whole process.
    ''' </summary>
    Shared Sub New()
        AppPath = Application.StartupPath
    End Sub

    ''' <summary>
    ''' アプリケーションパス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property AppPath() As String
        Get
            Return _AppPath
        End Get
        Set(ByVal value As String)
            _AppPath = value
        End Set
    End Property

    Private Shared _UniqueName As String

    ''' <summary>
    ''' エディター名(固有值)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property UniqueName() As String
        Get
            Return _UniqueName
        End Get
        Set(ByVal value As String)
            _UniqueName = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text, not as a number, and Nothing until assigned.
    ''' </summary>
    Private Shared _SelectNumber As String
    ''' <summary>
    ''' 選択番号(固有值)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property SelectNumber() As String
        Get
            Return _SelectNumber
        End Get
        Set(ByVal value As String)
            _SelectNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0 until assigned, so 0 cannot be told apart from a value that was never set.
    ''' </summary>
    Private Shared _CallFormNumber As Integer
    ''' <summary>
    ''' 呼出元フォーム番号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property CallFormNumber() As Integer
        Get
            Return _CallFormNumber
        End Get
        Set(ByVal value As Integer)
            _CallFormNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Both switches default to False; the class only stores them and acts on neither.
    ''' </summary>
    Private Shared _IsDreamLog As Boolean
    ''' <summary>
    ''' ドリームログを行います.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property IsDreamLog() As Boolean
        Get
            Return _IsDreamLog
        End Get
        Set(ByVal value As Boolean)
            _IsDreamLog = value
        End Set
    End Property

    Private Shared _IsCreateSchedule As Boolean
    ''' <summary>
    ''' スケジュールに追加を行います.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property IsCreateSchedule() As Boolean
        Get
            Return _IsCreateSchedule
        End Get
        Set(ByVal value As Boolean)
            _IsCreateSchedule = value
        End Set
    End Property
End Class
