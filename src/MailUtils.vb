' Offers two stateless shared helpers. The first probes network reachability with an HTTP HEAD
' request, logs any failure through Logger and reports it as False. The second checks that the
' first row of a settings DataTable has each required mail-account column filled. It returns the
' verdict and also shows a single error dialog that lists every gap it found.
Imports System.Net

''' <summary>
''' メールユーティリティクラス
''' </summary>
Public Class MailUtils

    ''' <summary>
    ''' インターネットが接続されているかチェックします
    ''' </summary>
    ''' <returns>接続環境がある場合True</returns>
    Public Shared Function IsInternetConnected() As Boolean

        Const CheckUrl As String = "http://www.yahoo.com"

        Dim Request As HttpWebRequest = Nothing
        Dim Response As HttpWebResponse = Nothing

        Try
            ' HEAD asks only for headers, so the probe needs a round trip without a body;
            ' GetResponse throws on DNS errors, timeouts and non-success status codes, and every
            ' such failure lands in the Catch.
            Request = DirectCast(WebRequest.Create(CheckUrl), HttpWebRequest)
            Request.Method = "HEAD"
            Response = DirectCast(Request.GetResponse(), HttpWebResponse)
            Console.WriteLine(CType(Response.StatusCode, Integer))
            ' This is the only path that returns True; the Catch path falls out of the function
            ' and yields the Boolean default, False.
            Return True
        Catch ex As Exception
            ' 例外処理
            Logger.LogWrite("【IsInternetConnected】" & ex.Message, Logger.MessageType.Err, ex)
            Console.WriteLine(ex.Message)
        Finally
            ' リソース開放
            If Response IsNot Nothing Then
                ' Closing in Finally releases the connection on both the success and the exception
                ' path; Response is still Nothing if GetResponse threw.
                Response.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' アカウント設定されているか確認する
    ''' </summary>
    ''' <param name="table">DataTable</param>
    Public Shared Function CheckAccount(table As DataTable) As Boolean

        Dim msg As New Text.StringBuilder
        ' The function name serves as the result variable; it starts True and each missing item
        ' sets it False and adds a message, so the user sees all gaps at once.
        CheckAccount = True

        ' Only row 0 is read, so the table must hold at least one row; a DBNull cell becomes an
        ' empty string through ToString and counts as unset.
        If table.Rows(0)("MailEmail").ToString.Equals("") Then
            CheckAccount = False
            msg.AppendLine("メールアドレスが未設定です")
        End If

        If table.Rows(0)("MailAccount").ToString.Equals("") Then
            CheckAccount = False
            msg.AppendLine("アカウント名が未設定です")
        End If

        If table.Rows(0)("MailPassword").ToString.Equals("") Then
            CheckAccount = False
            msg.AppendLine("パスワードが未設定です")
        End If

        If table.Rows(0)("MailSmtp").ToString.Equals("") Then
            CheckAccount = False
            msg.AppendLine("SMTPサーバのアドレスが未設定です")
        End If

        If table.Rows(0)("MailSmtpPortNo").ToString.Equals("") Then
            CheckAccount = False
            msg.AppendLine("SMTPサーバのポート番号が未設定です")
        End If

        ' The authentication-specific checks run only when the five basic items are all present,
        ' so the user may have to fix problems in two rounds.
        If CheckAccount = True Then
            If table.Rows(0)("MailSmtpAttestation").ToString.Equals("") Then
                '未設定
                CheckAccount = False
                msg.AppendLine("SMTPサーバの認証設定が未設定です")
            Else
                ' CInt throws on non-numeric text. A value of 3 also requires the POP server and
                ' port, 2 requires the SMTP auth account and password, and any other value
                ' requires nothing more. For example, 2 with an empty password adds one message
                ' and returns False.
                Dim checkId As Integer = CInt(table.Rows(0)("MailSmtpAttestation").ToString)
                If checkId = 3 Then
                    If table.Rows(0)("MailPop3").ToString.Equals("") Then
                        '未設定
                        CheckAccount = False
                        msg.AppendLine("POPサーバのアドレスが未設定です")
                    End If
                    If table.Rows(0)("MailPop3PortNo").ToString.Equals("") Then
                        '未設定
                        CheckAccount = False
                        msg.AppendLine("POPサーバのポート番号が未設定です")
                    End If
                ElseIf checkId = 2 Then
                    If table.Rows(0)("MailSmtpAttestationAccount").ToString.Equals("") Then
                        '未設定
                        CheckAccount = False
                        msg.AppendLine("SMTP認証のユーザ情報が未設定です")
                    End If
                    ' Account and password add the same message, so if both are missing that line
                    ' appears twice.
                    If table.Rows(0)("MailSmtpAttestationPassword").ToString.Equals("") Then
                        '未設定
                        CheckAccount = False
                        msg.AppendLine("SMTP認証のユーザ情報が未設定です")
                    End If
                End If
            End If
        End If

        If CheckAccount = False Then
            MessageBox.Show("アカウント設定がされていない箇所がございます" + vbCrLf + _
                            "下記内容をご確認してください" + vbCrLf + vbCrLf + _
                            msg.ToString, _
                            "メールアカウント未設定", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Function

End Class
