' Holds one mail account's sending and receiving settings as a plain object with no validation or
' network logic. Each of the eight string properties trims leading and trailing whitespace when
' set. The account ID, mail address, port numbers and authentication setting are stored exactly as
' given. Callers fill an instance and pass it on.
Imports Dart.PowerTCP.SecureMail

''' <summary>
''' スキーマ：MailAccount
''' 自社に登録されているメールアカウント情報
''' </summary>
Public Class MailAccountInfo

    ''' <summary>
    ''' Backing fields for the trimmed string properties; each stays Nothing until its setter runs,
    ''' so a getter on a new instance can return Nothing.
    ''' </summary>
    Private _sendName As String
    Private _account As String
    Private _password As String
    Private _popServer As String
    Private _smtpServer As String
    Private _smtpAccount As String
    Private _smtpPassWord As String
    Private _sender As String

    ''' <summary>
    ''' アカウントID
    ''' </summary>
    Public Property AccountId As Long

    ''' <summary>
    ''' メールアドレス
    ''' 
    ''' ※AccountIdに紐ずいて一つのアカウント情報として保持される
    ''' ※スキーマ上では Email列に該当
    ''' 
    ''' </summary>
    Public Property MailAddress As MailAddress

    ''' <summary>
    ''' 送信者名称
    ''' </summary>
    Public Property SendName As String
        Get
            Return _sendName
        End Get
        Set(value As String)
            ' Trim is called on the incoming value, so assigning Nothing throws
            ' NullReferenceException instead of storing it, and a value made only of spaces
            ' becomes an empty string.
            _sendName = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' アカウント名
    ''' </summary>
    Public Property Account As String
        Get
            Return _account
        End Get
        Set(value As String)
            _account = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' パスワード
    ''' </summary>
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            ' The password is trimmed like the other strings, so a password that truly begins or
            ' ends with a space cannot be held exactly.
            _password = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' POPサーバ
    ''' </summary>
    Public Property PopServer As String
        Get
            Return _popServer
        End Get
        Set(value As String)
            _popServer = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' POPサーバポート番号
    ''' </summary>
    Public Property PopPortNo As Integer

    ''' <summary>
    ''' SMTPサーバ
    ''' </summary>
    Public Property SmtpServer As String
        Get
            Return _smtpServer
        End Get
        Set(value As String)
            _smtpServer = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' SMTPサーバポート番号
    ''' </summary>
    Public Property SmtpPortNo As Integer

    ''' <summary>
    ''' SMTPの認証設定
    ''' </summary>
    Public Property SmtpAuth As Integer

    ''' <summary>
    ''' SMTP Account
    ''' </summary>
    Public Property SmtpAccount As String
        Get
            Return _smtpAccount
        End Get
        Set(value As String)
            _smtpAccount = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' SMTP Password
    ''' </summary>
    Public Property SmtpPassword As String
        Get
            Return _smtpPassWord
        End Get
        Set(value As String)
            _smtpPassWord = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 送信者　必須項目(例・・)
    ''' </summary>
    Public Property Sender As String
        Get
            Return _sender
        End Get
        Set(value As String)
            ' The same trimming applies here; for example " info " is stored and read back as
            ' "info".
            _sender = value.Trim()
        End Set
    End Property

End Class
