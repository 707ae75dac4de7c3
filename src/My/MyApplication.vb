Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Namespace My

	Partial Friend Class MyApplication

        ''' <summary>
        ''' Selects which shared list receives the entries and which set of address columns is read.
        ''' </summary>
        Private Enum MailType
            ''' <summary>
            ''' PC makes CreateMatchingMailList read the Email, Email2 and Email3 columns, and both
            ''' list builders call AddPCSendList for it. Mobile takes the Else branches, which read
            ''' the 携帯 columns and call AddMobileSendList.
            ''' </summary>
            PC
            Mobile
        End Enum

        ''' <summary>
        ''' Reads four or five command-line arguments into SystemProperty. It then loads the PC and
        ''' mobile send XML files from AppPath and turns them into shared mail settings, an account
        ''' and recipient lists. Failures the method detects itself end in ForcedTermination, which
        ''' deletes the parameter files and exits. Exceptions from reading the files are logged and
        ''' rethrown. IsStartComplete records whether an account has been stored, so the mobile file
        ''' supplies one only when the PC file did not, and a normal return means an account is in
        ''' place.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

            ' The handlers are registered before any parameter is read, so failures anywhere in
            ' startup still reach them.
            AddHandler System.Windows.Forms.Application.ThreadException, New ThreadExceptionEventHandler(AddressOf Application_ThreadException)
            ' Thread.GetDomain returns the current application domain. Its UnhandledException
            ' event covers exceptions that no code catches, alongside the Windows Forms
            ' ThreadException handler registered above.
            AddHandler Thread.GetDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf Application_UnhandledException)

            '初期処理完了フラグ
            Dim IsStartComplete As Boolean

            '----------------------------------------------------------------------------
            ' 01.起動時パラメータチェック(呼出し画面番号、一意の名称、参加番号リスト)
            '----------------------------------------------------------------------------
            If e.CommandLine.Count >= 4 Then

                '起動のためのパラメータを設定
                ' 呼出し画面番号
                SystemProperty.CallFormNumber = CInt(e.CommandLine(0))
                ' CInt runs before this log line, so a non-numeric first argument throws before
                ' anything is logged.
                Logger.LogWrite("CallFormNumber：" & e.CommandLine(0), Logger.MessageType.Debug)
                ' 一意な名称
                SystemProperty.UniqueName = e.CommandLine(1)
                Logger.LogWrite("UniqueName：" & e.CommandLine(1), Logger.MessageType.Debug)
                ' 選択番号
                SystemProperty.SelectNumber = Replace(e.CommandLine(2), "num:", "")
                ' Replace removes every "num:" in the argument, not only a leading one. For
                ' example, "num:12,15" is stored as "12,15".
                Logger.LogWrite("SelectNumber：" & Replace(e.CommandLine(2), "num:", ""), Logger.MessageType.Debug)
                '夢工房使用可否
                SystemProperty.IsDreamLog = IIf(e.CommandLine(3).ToString = "1", True, False)
                Logger.LogWrite("IsDreamLog：" & e.CommandLine(3), Logger.MessageType.Debug)

                '取得データを保持するDataTable
                Dim dtAllHitMailCust As DataTable = Nothing

                ' Both paths are built after the CallFormNumber 0 block from the same AppPath and
                ' UniqueName prefix as the result file, and differ only in the SystemDefine
                ' suffix.
                Dim sendListPath As String
                Dim mobileSendListPath As String

                'スケジュールPC送信一覧作成は常に実行
                If (SystemProperty.CallFormNumber = 0) Then

                    ' ParamFileDelete builds this same path under the key resultFile. The file is
                    ' therefore also removed when startup ends through ForcedTermination or one of
                    ' the exception handlers.
                    Dim resultListPath As String = _
                        Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemProperty.UniqueName & SystemDefine.SEND_RESULT_FILE

                    '送信済み実績データを読込、送信実績リストの取得を行う
                    If SendResultDataSet.ReadXML(resultListPath) = False Then
                        ' A False from ReadXML is reported with the same missing-parameter message
                        ' that is used when there are too few arguments.
                        MessageBox.Show("起動のためのパラメータが存在しないため、" & ControlChars.CrLf & "アプリケーションを終了します。", "パラメータ無し", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        ' ForcedTermination calls Environment.Exit, so no line after this runs.
                        Call ForcedTermination("送信済みリストXMLが存在しない")
                    End If

                    Dim AllNumber As String
                    ' The single string from GetAllCustNumber is passed unchanged to
                    ' GetMailSendCustData, so the two methods must agree on its format.
                    AllNumber = SendResultDataSet.GetAllCustNumber()

                    '送信済み顧客番号に一致する顧客情報の取得を行う
                    Dim isGetInfo As Boolean = False

                    ' DBPro is created with two Nothing arguments and is closed, disposed and
                    ' released inside this block. dtAllHitMailCust outlives it and is disposed
                    ' near the end of startup.
                    Dim dbDown As New DBPro(Nothing, Nothing)

                    Try
                        dtAllHitMailCust = dbDown.GetMailSendCustData(AllNumber)
                        ' A Nothing result is treated the same as an exception. Either one ends
                        ' the application.
                        If (Not (dtAllHitMailCust Is Nothing)) Then
                            isGetInfo = True
                        End If
                    Catch ex As Exception
                        isGetInfo = False
                        ' The exception is only logged here. isGetInfo stays False, and the check
                        ' below ends the run.
                        Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                    Finally
                        ' The connection is closed in Finally, so it is released before
                        ' ForcedTermination can exit the process.
                        dbDown.DBClose()
                        ' Dispose follows DBClose, and the variable is cleared so nothing later in
                        ' this method can reuse the disposed object.
                        dbDown.Dispose()
                        dbDown = Nothing
                    End Try

                    '情報取得に失敗した場合
                    If (isGetInfo = False) Then
                        ' Reached after a logged exception or a Nothing table. On success
                        ' dtAllHitMailCust is non-Nothing, and the later CreateMatchingMailList
                        ' calls depend on that.
                        Call ForcedTermination("マッチングメール情報の作成失敗")
                    End If

                    'memo送信済み一覧用xml削除
                    My.Computer.FileSystem.DeleteFile(resultListPath)

                    ' The fifth argument is optional; without it no schedule is created.
                    If e.CommandLine.Count >= 5 Then
                        ' Only the exact text "1" gives True, so "true" or " 1" give False. This
                        ' argument is read only when CallFormNumber is 0; otherwise
                        ' IsCreateSchedule keeps whatever value it already had.
                        SystemProperty.IsCreateSchedule = IIf(e.CommandLine(4).ToString = "1", True, False)
                        Logger.LogWrite("IsCreateSchedule：" & e.CommandLine(4), Logger.MessageType.Debug)
                    End If

                End If

                'PC・携帯送信リストパスを取得
                sendListPath = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemProperty.UniqueName & SystemDefine.PC_SEND_FILE
                mobileSendListPath = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemProperty.UniqueName & SystemDefine.MOBILE_SEND_FILE

                'PC送信リストbodyのXML読込
                If File.Exists(sendListPath) Then

                    'メール取得顧客データセットをメモリに格納
                    Dim sendCustListDS As DataSet = Nothing
                    ' Every step from reading the file to deleting it shares one Try. Any
                    ' exception is logged and rethrown, and Finally disposes the DataSet either
                    ' way.
                    Try
                        sendCustListDS = New DataSet
                        ' ReadXml infers the tables from the file. If MailInfo or CustMailList is
                        ' absent, Tables returns Nothing, and the first member access on it throws
                        ' into the Catch below. An empty MailInfo table makes Rows(0) throw in the
                        ' same way.
                        sendCustListDS.ReadXml(sendListPath)

                        'メールテーブルをコピー
                        Dim MailParamDT As DataTable = sendCustListDS.Tables("MailInfo")

                        'メール情報を共有クラスにセット
                        SharedMailParameter.Subject = MailParamDT.Rows(0)("Subject").ToString
                        ' As with Subject, each setting comes from row 0 only. ToString turns a
                        ' DBNull cell into an empty string, not an error.
                        SharedMailParameter.Body = MailParamDT.Rows(0)("Body").ToString
                        SharedMailParameter.Priority = MailParamDT.Rows(0)("Priority").ToString
                        SharedMailParameter.DispositionNotification = MailParamDT.Rows(0)("DispositionNotification").ToString
                        '添付資料のパスを取得する。
                        Dim Attachements As String = MailParamDT.Rows(0)("Attachements").ToString
                        Dim AttachementsList As List(Of String) = New List(Of String)

                        ' Attachments are stored as one string with "<>" between paths, e.g.
                        ' "C:\a.pdf<>C:\b.doc". Paths that do not exist are dropped silently, and
                        ' an empty string yields an empty list.
                        For Each filePath As String In Regex.Split(Attachements, "<>")
                            If My.Computer.FileSystem.FileExists(filePath) = True Then
                                AttachementsList.Add(filePath)
                            End If
                        Next
                        SharedMailParameter.Attachements = AttachementsList

                        'メールアカウント情報を設定
                        If SetMailAccount(MailParamDT) Then
                            ' SetMailAccount has already disposed this table. Setting
                            ' IsStartComplete here makes the mobile block skip its own account
                            ' step and keeps the missing-file error further down from firing.
                            MailParamDT.Dispose()
                            MailParamDT = Nothing
                            IsStartComplete = True
                        Else
                            MailParamDT.Dispose()
                            MailParamDT = Nothing
                            MessageBox.Show("メールアカウント情報が足りません。" & ControlChars.CrLf & "アプリケーションを終了します。", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Call ForcedTermination("メールアカウント情報不足")
                        End If

                        'テーブルは使用するまで参照をクリア
                        MailParamDT = Nothing

                        'メールテーブルをコピー
                        MailParamDT = sendCustListDS.Tables("CustMailList")

                        ' When CallFormNumber is 0, recipients come from the database rows matched
                        ' to the send results, and the CustMailList table in the file is ignored.
                        If SystemProperty.CallFormNumber = 0 Then

                            'スケジュールPC送信一覧作成は常に実行
                            'dtAllHitMailCustから送信リストを作成する
                            If CreateMatchingMailList(dtAllHitMailCust, MailType.PC) = False Then
                                ' dtAllHitMailCust is known to be non-Nothing in this branch,
                                ' because a Nothing result ended the run before the path variables
                                ' were built.
                                Call ForcedTermination("PC送信リスト作成失敗")
                            End If
                        Else
                            'テーブルから送信リストを作成
                            If CreateCustMailList(MailParamDT, MailType.PC) = False Then
                                ' CreateCustMailList disposes the table it receives, so this
                                ' MailParamDT cannot be used afterwards. The DataSet itself is
                                ' disposed in Finally.
                                Call ForcedTermination("PC送信リスト作成失敗")
                            End If
                        End If

                        'memo保険用XML削除
                        My.Computer.FileSystem.DeleteFile(sendListPath)

                    Catch ex As Exception
                        ' Throw with no argument keeps the original stack trace. On this path the
                        ' DeleteFile above is skipped, so the PC file stays on disk unless
                        ' something else removes it.
                        Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                        ' The exception is rethrown so startup does not continue with a partly
                        ' built list.
                        Throw
                    Finally
                        '添付ファイル読込用XMLのメモリー解放
                        If (sendCustListDS Is Nothing) = False Then
                            sendCustListDS.Dispose()
                            sendCustListDS = Nothing
                        End If
                    End Try
                End If

                'MobileSendMailList.xmlが残っているとき処理開始
                If File.Exists(mobileSendListPath) Then

                    'メール取得顧客データセットをメモリに格納
                    Dim sendCustListForMobileDS As DataSet = Nothing
                    ' This block repeats the PC steps for the mobile file but stores the values in
                    ' the _Mobile members of SharedMailParameter.
                    Try
                        sendCustListForMobileDS = New DataSet
                        sendCustListForMobileDS.ReadXml(mobileSendListPath)
                        'メールテーブルをコピー
                        Dim MailParamDT As DataTable = sendCustListForMobileDS.Tables("MailInfo")

                        'メール情報を共有クラスにセット
                        SharedMailParameter.Subject_Mobile = MailParamDT.Rows(0)("Subject").ToString
                        SharedMailParameter.Body_Mobile = MailParamDT.Rows(0)("Body").ToString
                        SharedMailParameter.Priority_Mobile = MailParamDT.Rows(0)("Priority").ToString
                        SharedMailParameter.DispositionNotification_Mobile = MailParamDT.Rows(0)("DispositionNotification").ToString
                        '添付資料のパスを取得する。
                        Dim Attachements As String = MailParamDT.Rows(0)("Attachements").ToString
                        Dim AttachementsList As List(Of String) = New List(Of String)

                        ' This uses the same "<>" split and existence filter as the PC
                        ' attachments.
                        For Each filePath As String In Regex.Split(Attachements, "<>")
                            If My.Computer.FileSystem.FileExists(filePath) = True Then
                                AttachementsList.Add(filePath)
                            End If
                        Next
                        SharedMailParameter.Attachements_Mobile = AttachementsList

                        'メールアカウント情報が未設定の時のみ
                        If IsStartComplete = False Then
                            ' IsStartComplete is still False here only when no PC file was
                            ' processed, because a PC account failure has already ended the run.
                            ' The mobile file therefore supplies the account only when it is the
                            ' sole send file.
                            If SetMailAccount(MailParamDT) Then
                                MailParamDT.Dispose()
                                MailParamDT = Nothing
                                IsStartComplete = True
                            Else
                                MailParamDT.Dispose()
                                MailParamDT = Nothing
                                ' Unlike the PC branch, this path shows no message box before
                                ' ending.
                                Call ForcedTermination("メールアカウント情報不足")
                            End If
                        End If

                        'テーブルは使用するまで参照をクリア
                        MailParamDT = Nothing

                        'メールテーブルをコピー
                        MailParamDT = sendCustListForMobileDS.Tables("CustMailList")

                        ' dtAllHitMailCust is read a second time here. The same database rows give
                        ' a mobile list from the 携帯 columns, separate from the PC list built
                        ' above.
                        If SystemProperty.CallFormNumber = 0 Then

                            'dtAllHitMailCustから送信リストを作成する
                            If CreateMatchingMailList(dtAllHitMailCust, MailType.Mobile) = False Then
                                Call ForcedTermination("携帯送信リスト作成失敗")
                            End If
                        Else
                            'テーブルから送信リストを作成
                            If CreateCustMailList(MailParamDT, MailType.Mobile) = False Then
                                Call ForcedTermination("携帯送信リスト作成失敗")
                            End If
                        End If

                        'memo保険用XML削除
                        My.Computer.FileSystem.DeleteFile(mobileSendListPath)

                    Catch ex As Exception
                        Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                        ' The exception is rethrown as in the PC block, and this code then leaves
                        ' mobileSendListPath undeleted.
                        Throw
                    Finally
                        If (sendCustListForMobileDS Is Nothing) = False Then
                            sendCustListForMobileDS.Dispose()
                            sendCustListForMobileDS = Nothing
                        End If
                    End Try

                ElseIf Not IsStartComplete Then
                    'パラメータファイルが存在しない場合はエラー
                    MessageBox.Show("起動のためのパラメータが存在しないため、" & ControlChars.CrLf & "アプリケーションを終了します。", "パラメータ無し", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' Reached when the mobile file is absent and no PC file set an account, which
                    ' means neither send file was found. A run with a mobile file present never
                    ' reaches this line.
                    Call ForcedTermination("送信XMLが存在しない")
                End If

                'テーブルをDispose
                If Not dtAllHitMailCust Is Nothing Then
                    ' dtAllHitMailCust is still Nothing unless CallFormNumber was 0. It is
                    ' disposed only after both list builders have read their values from it into
                    ' MailInfo objects.
                    dtAllHitMailCust.Dispose()
                    dtAllHitMailCust = Nothing
                End If

            Else
                MessageBox.Show("起動のためのパラメータが存在しないため、" & ControlChars.CrLf & "アプリケーションを終了します。", "パラメータ無し", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' With fewer than four arguments no file is read. ForcedTermination still tries to
                ' delete the three parameter files, using whatever AppPath and UniqueName hold at
                ' that point.
                Call ForcedTermination("コマンドライン引数不足")
            End If
        End Sub

        ''' <summary>
        ''' The body is empty, so arguments delivered through this event by a later launch are
        ''' ignored.
        ''' </summary>
        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance

        End Sub

        ''' <summary>
        ''' マッチングリストから送信リスト作成処理
        ''' </summary>
        ''' <param name="dtCust"></param>
        ''' <remarks></remarks>
        Private Function CreateMatchingMailList(ByVal dtCust As DataTable, _
                                                ByVal type As MailType) As Boolean
            ' Returns False only when the loop itself fails. Rows skipped for a missing address or
            ' a per-row error still give True.
            Dim ret As Boolean

            ' The outer Try catches only failures outside the per-row Try, such as dtCust being
            ' Nothing. Its exception is not logged.
            Try
                '送信顧客情報をPC、携帯で分け、送信対象一覧に追加する
                For Each drCust As DataRow In dtCust.Rows
                    ' Each row has its own Try, so a bad value in one customer is logged and the
                    ' loop moves on to the next row without aborting the list.
                    Try
                        ' A new MailInfo is created for each row. The name fields are filled the
                        ' same way for PC and mobile; only the address columns differ.
                        Dim minfo As New MailInfo()

                        minfo.Status = MailInfo.SendStatus.None
                        ' CustNo is taken as text without Trim, while the name and office fields
                        ' below are trimmed. A DBNull cell becomes an empty string through
                        ' ToString.
                        minfo.CustNo = drCust("顧客番号").ToString
                        minfo.CustName = drCust("氏名").ToString.Trim
                        minfo.PersonCharge = drCust("担当者").ToString.Trim
                        minfo.CustOffice = drCust("会社_学校名").ToString.Trim
                        minfo.CustSection = drCust("部署名").ToString.Trim
                        minfo.CustPost = drCust("役職").ToString.Trim

                        ' Starts empty so the IIf checks below can tell whether an earlier column
                        ' has already supplied an address.
                        Dim targetAddress As String = String.Empty
                        If type = MailType.PC Then
                            ' And evaluates both operands, so a DBNull flag or address in any of
                            ' the three columns throws. The row-level Catch then drops the whole
                            ' customer.
                            If (CBool(drCust("Email送信")) And (drCust("Email").ToString.Trim <> "")) Then
                                targetAddress = drCust("Email").ToString.Trim
                            End If
                            If (CBool(drCust("Email送信2")) And (drCust("Email2").ToString.Trim <> "")) Then
                                ' Addresses are joined with "|". With Email "a@x" and Email2 "b@y"
                                ' both enabled the result is "a@x|b@y". With only Email2 enabled
                                ' it is "b@y", with no leading separator.
                                targetAddress &= IIf(targetAddress = "", drCust("Email2").ToString.Trim, "|" & drCust("Email2").ToString.Trim).ToString
                            End If
                            If (CBool(drCust("Email送信3")) And (drCust("Email3").ToString.Trim <> "")) Then
                                targetAddress &= IIf(targetAddress = "", drCust("Email3").ToString.Trim, "|" & drCust("Email3").ToString.Trim).ToString
                            End If
                            minfo.CustAddress = targetAddress

                            ' A customer with no enabled, non-blank PC address is not queued.
                            If minfo.CustAddress = "" Then
                                ' Continue For leaves this row before AddPCSendList. The row Try
                                ' exits normally, so nothing is logged.
                                Continue For
                            End If

                            SharedMailParameter.AddPCSendList(minfo)

                        Else
                            ' Mobile uses the 携帯 flag and address column pairs with the same join
                            ' rule as PC.
                            If (CBool(drCust("携帯送信")) And (drCust("携帯Email").ToString.Trim <> "")) Then
                                targetAddress = drCust("携帯Email").ToString.Trim
                            End If
                            If (CBool(drCust("携帯送信2")) And (drCust("携帯Email2").ToString.Trim <> "")) Then
                                targetAddress &= IIf(targetAddress = "", drCust("携帯Email2").ToString.Trim, "|" & drCust("携帯Email2").ToString.Trim).ToString
                            End If
                            If (CBool(drCust("携帯送信3")) And (drCust("携帯Email3").ToString.Trim <> "")) Then
                                targetAddress &= IIf(targetAddress = "", drCust("携帯Email3").ToString.Trim, "|" & drCust("携帯Email3").ToString.Trim).ToString
                            End If
                            minfo.CustAddress = targetAddress

                            ' Mobile entries follow the same rule as PC: no enabled address means
                            ' no entry.
                            If minfo.CustAddress <> "" Then
                                SharedMailParameter.AddMobileSendList(minfo)
                            End If
                        End If
                    Catch ex As Exception
                        ' A per-row failure, such as CBool on a DBNull flag or a column that does
                        ' not exist, is logged and the row is dropped. ret is not affected.
                        Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                    End Try
                Next

                ' Set once the loop has visited every row, whether each row was added, skipped or
                ' failed.
                ret = True
            Catch ex As Exception
                ret = False
            Finally
            End Try

            Return ret
        End Function

        ''' <summary>
        ''' リストから送信リスト作成処理
        ''' </summary>
        ''' <param name="table"></param>
        ''' <remarks></remarks>
        Private Function CreateCustMailList(ByVal table As DataTable, ByVal type As MailType) As Boolean
            ' ret stays False unless the loop completes.
            Dim ret As Boolean
            ' listNumber holds the customer number of the last entry started. Comparing each row
            ' against it finds where a new customer's block of rows begins.
            Dim listNumber As Integer = 0
            ' The loop walks a copy while Select runs on the original table. Both are disposed in
            ' Finally, so the caller's table must not be used after this call.
            Dim targetTable As DataTable = table.Copy
            Try
                '顧客番号を直前の顧客番号と比較し
                '異なる場合送信対象リストへの追加を行う
                For Each drAll As DataRow In targetTable.Rows
                    Try
                        ' Only a change from the previous customer number starts a new entry, so
                        ' rows of one customer must be adjacent; if they are not, that customer is
                        ' added once per run of rows. Because listNumber starts at 0, a first row
                        ' with CustNo 0 is never added.
                        If CInt(drAll("CustNo").ToString) <> listNumber Then
                            ' CInt has already succeeded on this text, so for integer text
                            ' TryParse stores the same number in listNumber, ready for the next
                            ' comparison and for the Select below.
                            Integer.TryParse(drAll("CustNo").ToString, listNumber)
                            ' Select scans the original table, not the copy, for every row with
                            ' this number, wherever that row sits. For listNumber 42 the filter is
                            ' CustNo = '42', and each matching row contributes one address.
                            Dim CustInfoRows As DataRow() = table.Select("CustNo = '" & listNumber & "'")
                            If CustInfoRows.Length > 0 Then
                                Dim minfo As MailInfo
                                minfo = New MailInfo
                                For Each CustInfoRow As DataRow In CustInfoRows
                                    ' The first matching row's Address is stored while CustAddress
                                    ' is still Nothing, and later rows append with "|". Rows
                                    ' holding "a@x" and "b@y" give "a@x|b@y".
                                    If minfo.CustAddress Is Nothing Then
                                        minfo.CustAddress = CustInfoRow("Address").ToString
                                    Else
                                        minfo.CustAddress &= "|" & CustInfoRow("Address").ToString
                                    End If
                                Next
                                minfo.Status = MailInfo.SendStatus.None
                                ' CustNo is parsed again with CInt. A non-numeric value throws and
                                ' is caught by the row handler.
                                minfo.CustNo = CInt(drAll("CustNo").ToString)
                                ' The name fields come from the row that started the block and,
                                ' unlike in CreateMatchingMailList, are not trimmed.
                                minfo.CustName = drAll("CustName").ToString
                                minfo.PersonCharge = drAll("PersonCharge").ToString
                                minfo.CustOffice = drAll("CustOffice").ToString
                                minfo.CustSection = drAll("CustSection").ToString
                                minfo.CustPost = drAll("CustPost").ToString
                                If type = MailType.PC Then
                                    SharedMailParameter.AddPCSendList(minfo)
                                Else
                                    SharedMailParameter.AddMobileSendList(minfo)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A row that fails, such as one with a non-numeric CustNo in the CInt
                        ' comparison, is logged and skipped. listNumber keeps its previous value.
                        Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                    End Try
                Next
                ret = True
            Catch ex As Exception
                ret = False
            Finally
                targetTable.Dispose()
                targetTable = Nothing
                table.Dispose()
                table = Nothing
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' メールアカウント情報を設定
        ''' </summary>
        ''' <param name="table"></param>
        ''' <remarks></remarks>
        Private Function SetMailAccount(ByVal table As DataTable) As Boolean
            ' ret defaults to False, which is returned when CheckAccount rejects the table.
            Dim ret As Boolean

            ' The row 0 values are copied into a new MailAccountInfo only when
            ' MailUtils.CheckAccount accepts the table.
            If MailUtils.CheckAccount(table) = True Then
                '共有メモリにメールアカウント情報をセット
                Dim accountInfo As New MailAccountInfo()
                ' Double quotes are removed from the display name, e.g. "Sales "A"" becomes "Sales
                ' A".
                accountInfo.SendName = Regex.Replace(table.Rows(0)("MailUser").ToString, "\""", "")
                ' The address text is wrapped in the library's MailAddress type rather than kept
                ' as a string. If this line or any column read throws, the exception leaves
                ' SetMailAccount before the table is disposed and reaches the caller's Catch.
                accountInfo.MailAddress = New Dart.PowerTCP.SecureMail.MailAddress(table.Rows(0)("MailEmail").ToString)
                accountInfo.Account = table.Rows(0)("MailAccount").ToString
                accountInfo.Password = table.Rows(0)("MailPassword").ToString
                accountInfo.SmtpServer = table.Rows(0)("MailSmtp").ToString
                ' Port numbers and the SMTP authentication setting are copied as the cell's text,
                ' and a DBNull cell gives an empty string.
                accountInfo.SmtpPortNo = table.Rows(0)("MailSmtpPortNo").ToString
                accountInfo.PopServer = table.Rows(0)("MailPop3").ToString
                accountInfo.PopPortNo = table.Rows(0)("MailPop3PortNo").ToString
                accountInfo.SmtpAuth = table.Rows(0)("MailSmtpAttestation").ToString
                accountInfo.SmtpAccount = table.Rows(0)("MailSmtpAttestationAccount").ToString
                accountInfo.SmtpPassword = table.Rows(0)("MailSmtpAttestationPassword").ToString
                accountInfo.AccountId = table.Rows(0)("MailAccountId").ToString
                accountInfo.Sender = table.Rows(0)("Sender").ToString
                ' Assigned only after every field is set, so this method never leaves
                ' SharedMailParameter holding a partly filled account.
                SharedMailParameter.MailAccountInfo = accountInfo
                ret = True
            End If

            ' The table is disposed whether or not the account check passed, so callers must treat
            ' it as consumed.
            table.Dispose()
            table = Nothing

            Return ret
        End Function

        ''' <summary>
        ''' The pending files are deleted before the message is shown, so they are gone even if the
        ''' dialog is never closed.
        ''' </summary>
        Private Shared Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
            ParamFileDelete()
            ShowErrorMessage(e.Exception, "Application.ThreadExceptionによる例外通知です。")
        End Sub

        Private Shared Sub Application_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
            ParamFileDelete()
            Dim ex As Exception = CType(e.ExceptionObject, Exception)
            ' The message is shown only when ExceptionObject, cast to Exception, is not Nothing.
            ' The files have already been deleted either way.
            If Not ex Is Nothing Then
                ShowErrorMessage(ex, "Application.UnhandledExceptionによる例外通知です。")
            End If
        End Sub

        Private Shared Sub ShowErrorMessage(ByVal ex As Exception, ByVal extraMessage As String)
            ' The log entry is written before the dialog, so it exists even if the user never
            ' dismisses the message box.
            Logger.LogWrite("システムエラー", Logger.MessageType.Err, ex)
            MessageBox.Show("システムエラーが発生しました。" & ControlChars.CrLf & "ご不便をお掛けしまして申し訳ございません" & ControlChars.CrLf & "お手数ですがサポートまでお問い合わせ下さい", "システムエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        '''<summary>
        ''' パラメータファイル削除処理
        '''</summary>
        Private Shared Sub ParamFileDelete()

            ' The keys only label the paths, and the loop below is the only code that reads them.
            Dim fileName As New Hashtable

            'Addressファイルのパス取得
            fileName.Add("pcFile", Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemProperty.UniqueName & SystemDefine.PC_SEND_FILE)
            fileName.Add("mobileFile", Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemProperty.UniqueName & SystemDefine.MOBILE_SEND_FILE)
            fileName.Add("resultFile", Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemProperty.UniqueName & SystemDefine.SEND_RESULT_FILE)

            ' A single Try covers the whole loop. A failure deleting one file skips the remaining
            ' files, and Hashtable key order is not fixed.
            Try
                For Each key As String In fileName.Keys
                    ' Exists is checked first, so a file that startup has already deleted is
                    ' passed over without an error.
                    If System.IO.File.Exists(fileName(key).ToString) = True Then
                        My.Computer.FileSystem.DeleteFile(fileName(key).ToString)
                    End If
                Next key
            Catch ex As Exception
                Logger.LogWrite("[ParamFileDelete]" & ex.Message, Logger.MessageType.Err, ex)
            End Try
        End Sub

        '''<summary>
        ''' 強制終了処理
        '''</summary>
        Private Shared Sub ForcedTermination(ByVal msg As String)
            ' msg is logged before the deletion, so the reason is recorded even if a delete fails.
            ' ParamFileDelete catches its own errors, so Exit is still reached.
            Logger.LogWrite(msg, Logger.MessageType.Log)
            ParamFileDelete()
            ' The exit code is 0 even though this path is only used for failures.
            System.Environment.Exit(0)
        End Sub
    End Class

End Namespace
