' Records one sent mail in a per-selection mail-folder table through the DBWrapper base.
' InsertMailHistory builds a literal INSERT from SharedMailParameter. It picks the PC or mobile
' priority, subject and attachment count according to the send type, and runs the statement with
' the inherited ExecuteNonQuery. Text values are quoted with SqlText, and failures are logged and
' rethrown. DBClose hands cleanup to the base class's AllClose.
Imports System.Data.OleDb
Imports System.Text

Public Class DBMail
    Inherits DBWrapper

    ''' <summary>
    ''' Both arguments are optional; omitted ones reach the base constructor as Nothing, together
    ''' with True.
    ''' </summary>
    Sub New(Optional ByVal conn As OleDbConnection = Nothing, _
            Optional ByVal tran As OleDbTransaction = Nothing)
        MyBase.New(conn, tran, True)
    End Sub

    ''' <summary>
    ''' Delegates to the inherited AllClose.
    ''' </summary>
    Public Sub DBClose()
        AllClose()
    End Sub

    Public ReadOnly Property DBConn() As OleDbConnection
        Get
            Return MyBase.Conn
        End Get
    End Property

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    '//////////////////////////////////////
    '【機能】
    '   メール送信履歴を登録する
    '【パラメータ】
    '   info : メール情報
    '   type : 送信種別 (MailSend.SendType)
    '///////////////////////////////////////
    Public Sub InsertMailHistory(ByVal info As MailInfo, ByVal type As MailSend.SendType)
        Dim Sql As New StringBuilder
        Sql.AppendLine("INSERT ")
        ' The table name is the base name plus SelectNumber, e.g. SelectNumber 2 targets メールフォルダ2.
        Sql.AppendLine("INTO メールフォルダ" & SystemProperty.SelectNumber & "( ")
        Sql.AppendLine("  GOID, ")
        Sql.AppendLine("  顧客番号, ")
        Sql.AppendLine("  フラグ, ")
        Sql.AppendLine("  重要度, ")
        Sql.AppendLine("  受信日, ")
        Sql.AppendLine("  受信時間, ")
        Sql.AppendLine("  件名, ")
        Sql.AppendLine("  差出人, ")
        Sql.AppendLine("  アドレス, ")
        Sql.AppendLine("  添付ファイル数, ")
        Sql.AppendLine("  保存フォルダ, ")
        Sql.AppendLine("  アカウントID, ")
        Sql.AppendLine("  担当ID, ")
        Sql.AppendLine("  分類, ")
        Sql.AppendLine("  PIN")
        Sql.AppendLine(") ")
        Sql.AppendLine("VALUES ( ")
        ' Format "B" gives the braced, hyphenated 38-character GUID text.
        Sql.AppendLine("  '" & info.GUID.ToString("B") & "', ")               'GOID
        ' The customer number is written unquoted, as a numeric literal.
        Sql.AppendLine("  " & info.CustNo & ", ")                              '顧客番号
        Sql.AppendLine("  3, ")                                                 'フラグ
        ' Only SendType.PC takes the PC values; any other type takes the mobile ones.
        If type = MailSend.SendType.PC Then
            Sql.AppendLine("  '" & SharedMailParameter.Priority & "', ")          '重要度
        Else
            Sql.AppendLine("  '" & SharedMailParameter.Priority_Mobile & "', ")   '重要度
        End If
        ' The date and the time are stored as separate text columns, each from its own Now call.
        Sql.AppendLine("  '" & Format(Now, "yyyy/MM/dd") & "', ")              '受信日
        Sql.AppendLine("  '" & Format(Now, "HH:mm:ss") & "', ")                '受信時刻
        If type = MailSend.SendType.PC Then
            Sql.AppendLine("  '" & SqlText(SharedMailParameter.Subject) & "', ")           '件名
        Else
            Sql.AppendLine("  '" & SqlText(SharedMailParameter.Subject_Mobile) & "', ")    '件名
        End If
        Sql.AppendLine("  '" & SqlText(SharedMailParameter.MailAccountInfo.Sender) & "', ")                       '送信者
        Sql.AppendLine("  '" & SqlText(SharedMailParameter.MailAccountInfo.MailAddress.ToString()) & "', ")        'アドレス
        If type = MailSend.SendType.PC Then
            Sql.AppendLine("  " & SharedMailParameter.Attachements.Count & ", ")  '添付ファイル数
        Else
            Sql.AppendLine("  " & SharedMailParameter.Attachements_Mobile.Count & ", ")  '添付ファイル数
        End If

        ' The send-mail directory is passed through Utils.AddBackslashEndsWith with "\".
        Sql.AppendLine(" '" & Utils.AddBackslashEndsWith(SystemDefine.SEND_MAIL_DIR, "\") & "', ")  '保存フォルダ
        Sql.AppendLine(" " & SharedMailParameter.MailAccountInfo.AccountId & ", ")                                               'アカウントID

        ' Staff ID 0, category 1 and PIN False are fixed for every row written here.
        Sql.AppendLine("  0, ")                                                 '担当ID
        Sql.AppendLine("  1, ")                                                 '分類
        Sql.AppendLine("  False")                                               'PIN
        Sql.AppendLine(")")

        Try
            ' Runs through the base class on the connection and transaction given to the
            ' constructor.
            Me.ExecuteNonQuery(Sql.ToString)
        Catch ex As Exception
            Logger.LogWrite("【InsertMailHistory】" & ex.Message, Logger.MessageType.Err, ex)
            ' Unlike DreamLogWrite, failures propagate to the caller after logging.
            Throw ex
        End Try
    End Sub
End Class
