' Sends a batch of customer mails from a BackgroundWorker and records the results in the database.
' StartProcess goes through the PC list and then the mobile list from SharedMailParameter, calling
' SendMail for each entry. SendMail builds an ISO-2022-JP message with the SecureMail Smtp client,
' stores an .eml copy and writes a history row. When SystemProperty.CallFormNumber is 0, each
' successful send also goes through StockMatchingDBProcess, which records send results and can
' create rule-based schedules through ScheduleRequest, MakeCustSchedule and SaveSchedule. Each new
' schedule then feeds the step-mail methods, which register the customer, plan one send time per
' step and note the plan in the schedule memo, all on the schedule's own OleDb connection.
Imports Dart.PowerTCP.SecureMail
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Instances hold no connection between calls. Each instance method creates and closes its own
''' DBPro, DBMail or Smtp object. The shared schedule and step-mail methods work only with their
''' arguments, so they need no instance.
''' </summary>
Public Class MailSend
    Implements IDisposable

    ' 重複する呼び出しを検出するには
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " 破棄処理 "

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Raised by SendMail with a Japanese status text before each send and again after a successful
    ''' one. Handlers run synchronously on the thread that calls SendMail. When StartProcess runs
    ''' from DoWork, that is the BackgroundWorker's thread.
    ''' </summary>
    Public Event ChangeSendMailResult(ByVal msg As String)

    ''' <summary>
    ''' Chooses which settings SendMail uses. PC uses Subject, Body, Priority,
    ''' DispositionNotification and Attachements. Mobile uses their _Mobile variants. The value is
    ''' also passed to InsertMailHistory.
    ''' </summary>
    Enum SendType As Integer
        PC = 0
        Mobile = 1
    End Enum

#Region "メール送信処理"

    ''' <summary>
    ''' メール送信処理を行う
    ''' </summary>
    ''' <param name="bgw">BackgroundWorker</param>
    ''' <param name="e">BackgroundWorker</param>
    ''' <returns>True:成功  False:失敗</returns>
    ''' <remarks></remarks>
    Public Function StartProcess(ByVal bgw As System.ComponentModel.BackgroundWorker, _
                                 ByRef e As DoWorkEventArgs) As Boolean

        ' Both lists are read once, before any sending. GUID, SendDatetime, Status and SendResult
        ' are set on the MailInfo objects in these lists as the loops reach them.
        Dim pcList As List(Of MailInfo) = SharedMailParameter.GetAll()                          'PCリスト
        Dim mobileList As List(Of MailInfo) = SharedMailParameter.GetMobileAll()                'ケータイリスト
        Dim processedCount As Integer = 0
        ' Holds the customer numbers whose PC mail succeeded. The mobile loop checks it, so a
        ' customer who gets both mails has the stock matching or resend-flag update run only once,
        ' while the mobile mail is still sent.
        Dim alSendCustNo As New ArrayList

        Try

            ' This runs only when CallFormNumber is 0. Before any mail is sent, every send result
            ' the data set reports as unsent is written with AddSendList. A failure here is logged
            ' and not rethrown, so sending still goes ahead.
            If SystemProperty.CallFormNumber = 0 Then
                'ストック独自処理
                'メール未送信分に対し、送信結果を作成する。
                Dim sendResultList As List(Of SendResultInfo) = SendResultDataSet.GetNoSendResultInfo()
                If sendResultList.Count > 0 Then
                    Dim db As New DBPro()

                    Try
                        For Each sendInfo As SendResultInfo In sendResultList
                            db.AddSendList(sendInfo)
                        Next
                    Catch ex As Exception
                        Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                    Finally
                        db.DBClose()
                        db.Dispose()
                        db = Nothing
                    End Try
                End If
            End If

            'PCへメール送信する
            For Each info As MailInfo In pcList
                ' Cancellation is checked before each mail, so a send that has started always
                ' finishes. Exit Try leaves the outer Try and reaches Return True with e.Cancel
                ' set, so a cancelled run still returns True.
                If bgw.CancellationPending Then
                    Logger.LogWrite("送信スレッドが途中でキャンセルされました", Logger.MessageType.Debug)
                    e.Cancel = True
                    Exit Try
                End If

                ' A new GUID is made for every attempt. SendMail names the stored .eml copy after
                ' it, so two attempts never write to the same file.
                info.GUID = Guid.NewGuid                'GUID作成
                info.SendDatetime = Now                 'メール送信日時

                ' False covers every failure inside SendMail, including a failed history insert
                ' after the message was already sent. The entry is then marked NG and the loop
                ' goes on to the next customer.
                If SendMail(info, SendType.PC) = True Then
                    info.Status = MailInfo.SendStatus.OK
                    info.SendResult = Now.ToString & " [PC] 顧客番号" & info.CustNo & " " & info.CustName & "様：メール送信完了"
                    alSendCustNo.Add(info.CustNo)
                    ' On success, CallFormNumber 0 runs stock matching and schedule creation, and
                    ' any other form only sets the customer's resend flag. Errors in either path
                    ' are logged here or inside StockMatchingDBProcess, and they never turn the
                    ' entry into NG.
                    If SystemProperty.CallFormNumber = 0 Then
                        StockMatchingDBProcess(info)                       'メール送信後にデータベース更新
                    Else
                        Dim db As New DBPro()

                        Try
                            db.UpdateCustMastIsAllSend(info.CustNo)         '顧客マスタの再送信フラグを更新
                        Catch ex As Exception
                            Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                        Finally
                            db.DBClose()
                            db.Dispose()
                            db = Nothing
                        End Try
                    End If
                Else
                    info.Status = MailInfo.SendStatus.NG
                    info.SendResult = Now.ToString & " [PC] 顧客番号" & info.CustNo & " " & info.CustName & "様：メール送信失敗"
                End If

                ' Failed sends also count as processed, and the count keeps rising through the
                ' mobile loop. For example, with 3 PC and 2 mobile entries, ReportProgress
                ' receives 1 through 5.
                processedCount = processedCount + 1
                bgw.ReportProgress(processedCount)              'プログレスバーに値を設定する
            Next

            '携帯へメール送信する
            If Not bgw.CancellationPending Then

                For Each info As MailInfo In mobileList

                    If bgw.CancellationPending Then
                        Logger.LogWrite("送信スレッドが途中でキャンセルされました", Logger.MessageType.Debug)
                        e.Cancel = True
                        Exit Try
                    End If

                    info.GUID = Guid.NewGuid                'GUID作成
                    info.SendDatetime = Now                 'メール送信日時

                    If SendMail(info, SendType.Mobile) = True Then
                        info.Status = MailInfo.SendStatus.OK
                        info.SendResult = Now.ToString & " [携帯] 顧客番号" & info.CustNo & " " & info.CustName & "様：メール送信完了"
                        ' The mobile mail has already been sent at this point. Only the follow-up
                        ' database work is skipped for customers in alSendCustNo.
                        If alSendCustNo.Contains(info.CustNo) = False Then
                            If SystemProperty.CallFormNumber = 0 Then
                                StockMatchingDBProcess(info)                       'メール送信後にデータベース更新
                            Else
                                Dim db As New DBPro()

                                Try
                                    db.UpdateCustMastIsAllSend(info.CustNo)
                                Catch ex As Exception
                                    Logger.LogWrite(ex.Message, Logger.MessageType.Err, ex)
                                Finally
                                    db.DBClose()
                                    db.Dispose()
                                    db = Nothing
                                End Try
                            End If
                        End If
                    Else
                        info.Status = MailInfo.SendStatus.NG
                        info.SendResult = Now.ToString & " [携帯] 顧客番号" & info.CustNo & " " & info.CustName & "様：メール送信失敗"
                    End If

                    processedCount = processedCount + 1
                    bgw.ReportProgress(processedCount)          'プログレスバーに値を設定する
                Next
            End If

        Catch ex As Exception
            ' Only exceptions outside the per-item handlers reach this point, for example from
            ' GetNoSendResultInfo or ReportProgress. They end the whole run. Entries not yet
            ' reached keep their previous values, and the caller gets False.
            Logger.LogWrite("【StartProcess】" + ex.Message, Logger.MessageType.Err, ex)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' メールオブジェクトを作成し、メール送信する
    ''' </summary>
    ''' <param name="mailInfo">メール情報</param>
    ''' <param name="type">SendType</param>
    ''' <returns>True:成功　False:失敗</returns>
    ''' <remarks></remarks>
    Private Function SendMail(ByVal mailInfo As MailInfo, ByVal type As SendType) As Boolean

        ' Each call waits a fixed 100 ms before connecting. For N entries, the batch therefore
        ' takes at least N × 0.1 s on top of the sending itself.
        Logger.LogWrite("【SendMail】START", Logger.MessageType.Debug)
        System.Threading.Thread.Sleep(100)

        ' client and mess are created before the Try so the Finally can close them on every path.
        ' From here on, any exception is logged with the customer number and name, and the method
        ' returns False instead of throwing.
        Dim client As New Smtp()
        Dim mess As New MessageStream()

        Try
            RaiseEvent ChangeSendMailResult(mailInfo.CustName & "様にメール送信開始")

            ' This is the HELO/EHLO name. GetComputerName replaces a machine name that contains
            ' any character outside 0x01–0x7E with LocalHost.
            client.HelloName = GetComputerName(My.Computer.Name)
            client.MailFrom = New MailAddress(SharedMailParameter.MailAccountInfo.SendName,
                                      SharedMailParameter.MailAccountInfo.MailAddress.User,
                                      SharedMailParameter.MailAccountInfo.MailAddress.Domain)
            client.Server = SharedMailParameter.MailAccountInfo.SmtpServer
            client.ServerPort = SharedMailParameter.MailAccountInfo.SmtpPortNo

            ' SmtpAuth selects the credentials. 0 and 3 send none, 1 reuses the mail account and
            ' password, and 2 uses the separate SMTP account. Any other value leaves Username and
            ' Password as the Smtp object has them.
            If SharedMailParameter.MailAccountInfo.SmtpAuth = 0 Or SharedMailParameter.MailAccountInfo.SmtpAuth = 3 Then
                client.Username = ""
                client.Password = ""
            ElseIf SharedMailParameter.MailAccountInfo.SmtpAuth = 1 Then
                client.Username = SharedMailParameter.MailAccountInfo.Account
                client.Password = SharedMailParameter.MailAccountInfo.Password
            ElseIf SharedMailParameter.MailAccountInfo.SmtpAuth = 2 Then
                client.Username = SharedMailParameter.MailAccountInfo.SmtpAccount
                client.Password = SharedMailParameter.MailAccountInfo.SmtpPassword
            End If

            ' For SmtpAuth 3, the code logs in to the account's POP server and logs out again
            ' before the SMTP send. A login failure is logged and rethrown. The outer Catch then
            ' logs it a second time, and no mail is sent.
            If SharedMailParameter.MailAccountInfo.SmtpAuth = 3 Then
                Dim popClient As Pop = Nothing
                Try
                    popClient = New Pop
                    popClient.Login(SharedMailParameter.MailAccountInfo.PopServer, _
                              SharedMailParameter.MailAccountInfo.PopPortNo, _
                              "", _
                              0, _
                              SharedMailParameter.MailAccountInfo.Account, _
                              SharedMailParameter.MailAccountInfo.Password)
                    popClient.Logout()
                Catch ex As Exception
                    Logger.LogWrite("【pop.Login】" + ex.Message, Logger.MessageType.Err, ex)
                    Throw
                Finally
                    If popClient.Connected Then
                        popClient.Logout()
                    End If
                    popClient.Dispose()
                    popClient = Nothing
                End Try
            End If

            ' ISO-2022-JP is used for both the headers and the body. Display names and texts first
            ' go through ReplacingProhibitionWord, which turns half-width katakana into
            ' full-width. Half-width kana are not part of that encoding's usual character set.
            mess.Charset = "ISO-2022-JP"
            mess.From = New MailAddress(ReplacingProhibitionWord(SharedMailParameter.MailAccountInfo.SendName),
                                        SharedMailParameter.MailAccountInfo.MailAddress.User,
                                        SharedMailParameter.MailAccountInfo.MailAddress.Domain)

            'メールアドレスを " | " で分割する
            Dim sp() As String = Split(mailInfo.CustAddress, ("|"))

            ' CustAddress can hold several addresses joined by |. Each part is parsed only to get
            ' its user and domain. A new address is then built with the customer's name plus " 様"
            ' as the display name. Two addresses joined by | give two To entries with the same
            ' display name.
            If sp.Length > 1 Then
                'メールアドレスが複数の場合、
                For Each strSp In sp
                    Dim add As New MailAddress(strSp)
                    mess.To.Add(New MailAddress(ReplacingProhibitionWord(mailInfo.CustName) & " 様", add.User, add.Domain))
                Next
            Else
                'メールアドレスが１件の場合
                Dim add As New MailAddress(mailInfo.CustAddress)
                mess.To.Add(New MailAddress(ReplacingProhibitionWord(mailInfo.CustName) & " 様", add.User, add.Domain))
            End If

            ' Replies go to the sending account's address, whatever display name the From line
            ' shows.
            mess.Header.Add(HeaderLabelType.ReplyTo, SharedMailParameter.MailAccountInfo.MailAddress.Address)

            ' Subject and body both go through ReplaceFixedKey, so the placeholders work in either
            ' one. The Else branch does the same steps with the _Mobile settings.
            If type = SendType.PC Then
                mess.Subject = ReplaceFixedKey(SharedMailParameter.Subject, mailInfo)
                mess.Text = ReplaceFixedKey(SharedMailParameter.Body, mailInfo)

                mess.Header.Add(HeaderLabelType.Priority, SharedMailParameter.Priority)

                ' A read receipt is requested only when the setting is exactly the string "1". The
                ' header is added as raw text: the widened sender name, then the address in angle
                ' brackets.
                If SharedMailParameter.DispositionNotification.Equals("1") Then
                    mess.Header.Add("Disposition-Notification-To:" & ReplacingProhibitionWord(SharedMailParameter.MailAccountInfo.SendName) & " <" & SharedMailParameter.MailAccountInfo.MailAddress.Address & ">")
                End If

                '添付ファイルが存在する場合は追加
                For Each attFile As String In SharedMailParameter.Attachements
                    ' Attachment paths that do not exist at send time are skipped without any
                    ' message, and the mail goes out without them.
                    If My.Computer.FileSystem.FileExists(attFile) Then
                        mess.Attachments.Add(attFile)
                    End If
                Next
            Else
                mess.Subject = ReplaceFixedKey(SharedMailParameter.Subject_Mobile, mailInfo)
                mess.Text = ReplaceFixedKey(SharedMailParameter.Body_Mobile, mailInfo)

                mess.Header.Add(HeaderLabelType.Priority, SharedMailParameter.Priority_Mobile)

                If SharedMailParameter.DispositionNotification_Mobile.Equals("1") Then
                    mess.Header.Add("Disposition-Notification-To:" & ReplacingProhibitionWord(SharedMailParameter.MailAccountInfo.SendName) & " <" & SharedMailParameter.MailAccountInfo.MailAddress.Address & ">")
                End If

                '添付ファイルが存在する場合は追加
                For Each attFile As String In SharedMailParameter.Attachements_Mobile
                    If My.Computer.FileSystem.FileExists(attFile) Then
                        mess.Attachments.Add(attFile)
                    End If
                Next
            End If

            ' The mail is sent before anything is stored. If Send throws, no .eml copy and no
            ' history row are written.
            client.Send(mess)

            '送信済フォルダにEMLファイル作成
            Dim sendComp As String = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") _
                                        & Utils.AddBackslashEndsWith(SystemDefine.MAIL_DIR & SystemProperty.SelectNumber, "\") _
                                        & Utils.AddBackslashEndsWith(SystemDefine.SEND_MAIL_DIR, "\")

            ' The folder is AppPath, then MAIL_DIR followed by the selected partition number, then
            ' SEND_MAIL_DIR, each joined through Utils.AddBackslashEndsWith. The folder is created
            ' on first use.
            If Not Directory.Exists(sendComp) Then
                Directory.CreateDirectory(sendComp)
            End If

            ' The B format puts the GUID in braces, so the file name looks like {…}.eml.
            ' FileMode.Create replaces an existing file with the same name.
            Dim WriteFs As New FileStream(sendComp + mailInfo.GUID.ToString("B") + ".eml", FileMode.Create)
            Try
                mess.Store(WriteFs)
            Catch ex As Exception
                Throw
            Finally
                If Not WriteFs Is Nothing Then
                    WriteFs.Close()
                    WriteFs.Dispose()
                    WriteFs = Nothing
                End If
            End Try


            'メール送信履歴を記録
            Dim db As New DBMail
            Try
                ' By this point the message has been sent and the .eml copy stored. If
                ' InsertMailHistory throws, the method still returns False, and StartProcess
                ' records the entry as NG. The Finally closes the DBMail object before the return
                ' takes effect.
                db.InsertMailHistory(mailInfo, type)
            Catch ex As Exception
                Return False
            Finally
                db.DBClose()
                db.Dispose()
                db = Nothing
            End Try

            RaiseEvent ChangeSendMailResult(mailInfo.CustName & "様にメールを送信しました")
            Logger.LogWrite(mailInfo.CustName & "様：メール送信しました", Logger.MessageType.Debug)

            Return True
        Catch ex As Exception
            Logger.LogWrite("【SendMail】" & "顧客番号[" & mailInfo.CustNo & "]" & "氏名[" & mailInfo.CustName & "]" + ex.Message, Logger.MessageType.Err, ex)
            Return False
        Finally
            ' Cleanup runs on every path, including the early returns. The Smtp connection is
            ' closed only if it is still open, and then both objects are disposed.
            If Not client Is Nothing Then
                If client.Connected Then
                    client.Close()
                End If
                client.Dispose()
                client = Nothing
            End If

            If Not mess Is Nothing Then
                mess.Close()
                mess.Dispose()
                mess = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' メール送信後にメール送信結果をストックに登録する
    ''' </summary>
    ''' <param name="info">MailInfo</param>
    ''' <returns>True:成功　False:失敗</returns>
    Private Function StockMatchingDBProcess(ByVal info As MailInfo) As Boolean

        ' Runs after a successful send when CallFormNumber is 0. It looks up the customer's
        ' pending send result, marks the customer as stock-matched, then adds or updates the send
        ' list by result type. If schedule creation is on, it triggers ScheduleRequest for the
        ' customer's last-send dates. A customer with no pending result is left unchanged and
        ' still returns True. Any exception, including one rethrown by the schedule methods, is
        ' logged and returns False.
        Logger.LogWrite("【StockMatchingDBProcess】START", Logger.MessageType.Debug)
        System.Threading.Thread.Sleep(100)

        Dim db As New DBPro()
        Try
            Dim sendResultInfo As SendResultInfo = SendResultDataSet.GetSendResultInfo(info.CustNo)
            If Not sendResultInfo Is Nothing Then
                '顧客リストマスタを更新
                db.UpdateCustMastIsStockMatching(info.CustNo)

                'マッチング結果を作成
                Select Case sendResultInfo.SendResultType
                    ' Send adds a new send-list row, while ReSend and ChangeSend update the
                    ' existing one. Any other result type writes nothing.
                    Case SendResultInfo.DataType.Send
                        db.AddSendList(sendResultInfo)
                        Exit Select
                    Case SendResultInfo.DataType.ReSend, SendResultInfo.DataType.ChangeSend
                        db.UpdateSendList(sendResultInfo)
                        Exit Select
                End Select

                'スケジュール作成
                If SystemProperty.IsCreateSchedule = True Then
                    ' When LastObiSendDay is set, only the 最終帯送信日 rules run and the other five
                    ' dates are not looked at. Otherwise each of the other dates that is non-empty
                    ' triggers its own rules. For example, a customer with only the drawing and
                    ' photo dates set causes two ScheduleRequest calls.
                    Dim infoCust As CustInfo = SendResultDataSet.GetCustInfo(info.CustNo)
                    If infoCust.LastObiSendDay <> String.Empty Then
                        ScheduleRequest("最終帯送信日", info.CustNo.ToString)
                    Else
                        If infoCust.LastZumenSendDay <> String.Empty Then
                            ScheduleRequest("最終図面送信日", info.CustNo.ToString)
                        End If
                        If infoCust.LastGenshiSendDay <> String.Empty Then
                            ScheduleRequest("最終原紙送信日", info.CustNo.ToString)
                        End If
                        If infoCust.LastMadoriSendDay <> String.Empty Then
                            ScheduleRequest("最終間取送信日", info.CustNo.ToString)
                        End If
                        If infoCust.LastPhotoSendDay <> String.Empty Then
                            ScheduleRequest("最終写真送信日", info.CustNo.ToString)
                        End If
                        If infoCust.LastMapSendDay <> String.Empty Then
                            ScheduleRequest("最終地図送信日", info.CustNo.ToString)
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Logger.LogWrite("【StockMatchingDBProcess】" + ex.Message, Logger.MessageType.Err, ex)
            Return False
        Finally
            db.DBClose()
            db.Dispose()
            db = Nothing
        End Try
    End Function

    '■■メール本文の固定キーを置換え
    Private Function ReplaceFixedKey(ByVal text As String, ByVal info As MailInfo) As String
        ' The customer name is split at its first space to fill the surname and given-name
        ' placeholders.
        Dim replaceText As String = text
        Dim CompareMethod As CompareInfo = CultureInfo.CurrentCulture.CompareInfo

        Dim indexOf As Integer = CompareMethod.IndexOf(info.CustName, " ", 0, CompareOptions.IgnoreWidth)
        Dim CustFamilyName As String
        Dim CustGivenName As String

        If indexOf >= 0 Then
            CustFamilyName = info.CustName.Substring(0, indexOf)
            CustGivenName = info.CustName.Substring(indexOf + 1, info.CustName.Length - (indexOf + 1))
        Else
            CustFamilyName = info.CustName
            CustGivenName = info.CustName
        End If

        ' A placeholder must match exactly, including the spaces inside the brackets, and any
        ' other text is left as written. The widening pass runs last, so half-width kana coming
        ' from either the template or the customer data are converted.
        replaceText = Replace(replaceText, "[[ %顧客名% ]]", info.CustName)
        replaceText = Replace(replaceText, "[[ %担当者% ]]", info.PersonCharge)
        replaceText = Replace(replaceText, "[[ %会社_学校名% ]]", info.CustOffice)
        replaceText = Replace(replaceText, "[[ %部署名% ]]", info.CustSection)
        replaceText = Replace(replaceText, "[[ %役職% ]]", info.CustPost)

        replaceText = Replace(replaceText, "[[ %顧客名(姓)% ]]", CustFamilyName)
        replaceText = Replace(replaceText, "[[ %顧客名(名)% ]]", CustGivenName)

        replaceText = ReplacingProhibitionWord(replaceText)

        Return replaceText
    End Function

    ''' <summary>
    ''' ComputerNameが半角英数であるか判定する
    ''' </summary>
    ''' <param name="name">コンピューター名</param>
    ''' <returns>半角英数以外を含む場合:LocalHost  それ以外:コンピューター名</returns>
    Private Function GetComputerName(ByVal name As String) As String
        ' Any character outside 0x01–0x7E, such as a kana or other full-width character, makes the
        ' name unusable as a HELO name, and LocalHost is returned instead.
        If Regex.IsMatch(name, "[^\x01-\x7E]") Then
            Return "LocalHost"
        End If

        Return name
    End Function

    ''' <summary>
    ''' 半角カナを全角へ変換する
    ''' </summary>
    ''' <param name="word">変換する値</param>
    Private Function ReplacingProhibitionWord(ByVal word As String) As String
        '値が設定されているか確認し、設定されていれば半角カナを全角へ変換して返す
        Dim out As String = String.Empty
        ' Only runs of half-width katakana (U+FF61–U+FF9F) are changed, and all other characters
        ' are copied unchanged. In VB, Nothing compares equal to an empty string, so both Nothing
        ' and "" return String.Empty.
        If word <> String.Empty Then
            out = Regex.Replace(word,
                               "[\uFF61-\uFF9F]+",
                               AddressOf HalfKanaReplacer)
        End If
        Return out
    End Function

    ''' <summary>
    ''' 半角カナを全角へ変換する
    ''' </summary>
    ''' <param name="m">Match</param>
    ''' <returns>全角に変換された文字</returns>
    ''' <remarks></remarks>
    Private Function HalfKanaReplacer(ByVal m As Match) As String
        ' Each matched run is converted in one call, so a run of several half-width characters
        ' becomes its full-width form as a whole.
        Return StrConv(m.ToString(), VbStrConv.Wide)
    End Function

#End Region

#Region "スケジュール作成 System者により作成されたファイルを基準に作成"
    ''' <summary>
    ''' スケジュールマスタへの作成
    ''' </summary>
    ''' <param name="strSelectField">処理指定文字列</param>
    ''' <param name="strCustNo">顧客番号</param>
    Private Shared Function ScheduleRequest(ByVal strSelectField As String, ByVal strCustNo As String) As Boolean
        ' Finds the rules whose fixed condition names the given last-send date field, and builds
        ' schedules for one customer from them. For each rule, MakeCustSchedule runs once per row
        ' that GetCondition returns, always with the rule itself and the current month as yyyy/MM.
        ' A rule with no condition rows produces no schedule. If DBConn is Nothing, nothing
        ' happens. Errors are logged and rethrown to StockMatchingDBProcess.
        Logger.LogWrite("【ScheduleRequest】START", Logger.MessageType.Debug)

        Dim db As New DBPro()
        If Not db.DBConn Is Nothing Then
            Try
                Dim listRule As List(Of RuleInfo) = db.GetFixedCondition(strSelectField)
                For Each rsRule As RuleInfo In listRule
                    Dim listRulePlusCondition As List(Of RuleInfo) = db.GetCondition(rsRule.RuleNo)
                    Dim strMonth As String = Format(Now, "yyyy/MM")

                    For Each rsRulePlusCondition As RuleInfo In listRulePlusCondition
                        MakeCustSchedule(rsRule, strMonth, strCustNo)
                    Next
                Next
            Catch ex As Exception
                Logger.LogWrite("【ScheduleRequest】" + ex.Message, Logger.MessageType.Err, ex)
                Throw ex
            Finally
                db.DBClose()
                db.Dispose()
                db = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' 個人スケジュール登録処理
    ''' </summary>
    ''' <param name="rsRule"></param>
    ''' <param name="strMonth"></param>
    ''' <param name="strSelectCustNo"></param>
    Private Shared Sub MakeCustSchedule(ByVal rsRule As RuleInfo, _
                                        ByVal strMonth As String, _
                                        ByVal strSelectCustNo As String)

        ' Runs the rule's ObjectSql with " AND 顧客番号=n" appended, so ObjectSql must already contain
        ' a WHERE clause. For each customer returned, it builds a comma-separated date list in
        ' strSchKey according to Classification, then saves every date that passes the range
        ' check. An empty ObjectSql or a missing connection makes it do nothing. strMonDay holds
        ' the month's last day as text, for example "30".
        Logger.LogWrite("【MakeCustSchedule】START", Logger.MessageType.Debug)
        Dim db As New DBPro()
        Try
            Dim i As Integer
            Dim j As Integer
            Dim strDay As String
            Dim strVal As String
            Dim strSelDate As String
            Dim strMonDay As String
            Dim strListDay() As String
            Dim strPlace As String
            Dim strWork As String
            Dim strWorkUnit As String
            Dim strWorkVal As String
            Dim strSchKey As String
            Dim strServerKey As String
            If rsRule.ObjectSql & "" <> "" Then
                If Not db.DBConn Is Nothing Then
                    Dim listCust As List(Of CustInfo) = Nothing
                    listCust = db.ObjectSqlExec(rsRule.ObjectSql & IIf(strSelectCustNo <> "", " AND 顧客番号=" & strSelectCustNo, "").ToString)
                    If listCust.Count >= 1 Then
                        For Each rsCust As CustInfo In listCust
                            strSchKey = ""
                            strMonDay = DateTime.DaysInMonth(CInt(Left(strMonth, 4)), CInt(Right(strMonth, 2))).ToString
                            Select Case rsRule.Classification
                                ' Case 0 repeats weekly. strDay first moves to the month's first
                                ' Sunday. SpecificationWeek is then read as seven flags, from
                                ' character 1 for Sunday to character 7 for Saturday, where "1"
                                ' means that weekday is selected.
                                Case 0
                                    strDay = strMonth & "/01"
                                    'スケジュールの月の最初の日曜日を求める
                                    While Format(strDay, "dddd") <> "Sunday"
                                        strDay = Format(DateAdd("d", 1, strDay), "yyyy/MM/dd")
                                        i += 1
                                    End While
                                    ' i served as a day counter in the While loop and is reset
                                    ' here so it can index the weekday flags.
                                    i = 1
                                    '曜日ごとの繰り返し
                                    Do
                                        ' Both branches move strDay forward by one day, so strDay
                                        ' stays on weekday i whether or not that weekday was
                                        ' selected.
                                        If Mid(rsRule.SpecificationWeek & "", i, 1) = "1" Then
                                            ' Walking forward from the first Sunday can pass the
                                            ' 7th. Stepping back 7 days then gives that weekday's
                                            ' first date in the month. For example, if the first
                                            ' Sunday is the 5th, Saturday falls on the 11th and
                                            ' becomes the 4th.
                                            If Val(Right(strDay, 2)) > 7 Then
                                                strDay = Format(DateAdd("d", -7, strDay), "yyyy/MM/dd")
                                            End If
                                            '毎月の第１週から第５週まで繰り返し
                                            For j = 0 To 4
                                                '７日毎の月日をセットする
                                                strSelDate = Format(DateAdd("d", 7 * j, strDay), "yyyy/MM/dd")
                                                '指定した月の末日を超えないようにする
                                                If Format(strSelDate, "dd") <= strMonDay Then
                                                    ' Up to five dates, seven days apart, are appended
                                                    ' for each selected weekday. The dd check compares
                                                    ' two-digit strings with strMonDay. A fifth date
                                                    ' that spills into the next month has a small day
                                                    ' number and passes here. The later range check
                                                    ' drops it, because its yyyy/MM/dd text sorts after
                                                    ' the month's last day.
                                                    strSchKey = IIf(strSchKey = "", "", strSchKey & ",").ToString & strSelDate
                                                End If
                                            Next
                                            strDay = Format(DateAdd("d", 1, strDay), "yyyy/MM/dd")
                                        Else
                                            strDay = Format(DateAdd("d", 1, strDay), "yyyy/MM/dd")
                                        End If
                                        i += 1
                                    Loop Until i > 7
                                Case 1
                                    ' Case 1 repeats monthly: one date on SpecificationDay of the
                                    ' current month, padded to two digits. For example, 5 gives
                                    ' the 05th.
                                    strSchKey = strMonth & "/" & Format(rsRule.SpecificationDay, "00")
                                Case 2
                                    'サーバ処理******************************
                                    i = InStr(1, rsRule.FixedConditions & "", " ==> ")
                                    If i <> 0 Then
                                        strPlace = Left(rsRule.FixedConditions & "", i - 1)
                                        strServerKey = Mid(rsRule.FixedConditions & "", i + 5, Len(rsRule.FixedConditions & "") - (i + 4))

                                        strVal = ""
                                        Select Case strPlace
                                            Case "最終帯送信日"
                                                strVal = rsCust.LastObiSendDay & ""
                                            Case "最終図面送信日"
                                                strVal = rsCust.LastZumenSendDay & ""
                                            Case "最終原紙送信日"
                                                strVal = rsCust.LastGenshiSendDay & ""
                                            Case "最終間取送信日"
                                                strVal = rsCust.LastMadoriSendDay & ""
                                            Case "最終写真送信日"
                                                strVal = rsCust.LastPhotoSendDay & ""
                                            Case "最終地図送信日"
                                                strVal = rsCust.LastMapSendDay & ""
                                        End Select
                                        i = InStr(1, strServerKey, " ")

                                        'スケジュール間隔期間数
                                        strWork = Left(strServerKey, i - 1)
                                        strWorkVal = ""
                                        'スケジュール間隔期間単位
                                        strWorkUnit = Mid(strServerKey, i + 1, Len(strServerKey) - i)

                                        ' Each unit word maps to the interval code passed to
                                        ' DateAdd. For example, "3 日後" with a last-send date gives
                                        ' that date plus three days, formatted as yyyy/MM/dd.
                                        Select Case strWorkUnit
                                            Case "日後"
                                                strWorkVal = "d"
                                            Case "週間後"
                                                strWorkVal = "ww"
                                            Case "ヶ月後"
                                                strWorkVal = "M"
                                            Case "年後"
                                                strWorkVal = "yyyy"
                                        End Select
                                        ' If the chosen last-send date is empty, strSchKey is left
                                        ' empty.
                                        If strVal <> "" Then strSchKey = Format(DateAdd(strWorkVal, Double.Parse(strWork), strVal), "yyyy/MM/dd") Else strSchKey = strVal
                                    End If
                            End Select

                            ' A date is saved when it lies between today and the month's last day,
                            ' compared as yyyy/MM/dd strings. And binds tighter than Or, so
                            ' Classification 2 dates bypass both bounds.
                            strListDay = Split(strSchKey, ",")
                            For i = 0 To UBound(strListDay)
                                '日付範囲指定
                                If strListDay(i) >= Format(Now, "yyyy/MM/dd") And strListDay(i) <= strMonth & "/" & strMonDay Or rsRule.Classification = 2 Then
                                    SaveSchedule(rsRule, rsCust.CustNo, strListDay(i))
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.LogWrite("【MakeCustSchedule】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        Finally
            If Not db Is Nothing Then
                db.DBClose()
                db.Dispose()
                db = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' スケジュールを追加する
    ''' </summary>
    ''' <param name="uRule"></param>
    ''' <param name="lngCustNo"></param>
    ''' <param name="strSchedule"></param>
    Private Shared Sub SaveSchedule(ByVal uRule As RuleInfo, ByVal lngCustNo As Long, ByVal strSchedule As String)
        ' Inserts one schedule row for the customer, rule and date unless CheckSchedule already
        ' finds one. It then starts any step-mail scenarios tied to the rule on the same
        ' connection. Its own DBPro is opened and closed here, so each saved date uses one
        ' connection.
        Logger.LogWrite("【SaveSchedule】START", Logger.MessageType.Debug)

        Dim db As New DBPro()
        If Not db.DBConn Is Nothing Then
            Try
                'スケジュールに登録している
                If db.CheckSchedule(lngCustNo, uRule.RuleNo, strSchedule) = False Then

                    ' The value from GetMaxScheduleNo is used as the new row's number as returned.
                    ' The same number is later passed to UpdateCustScheduleMemo to find this row.
                    Dim newScheduleNo As Integer = db.GetMaxScheduleNo(lngCustNo)

                    ' スケジュールデータ設定
                    Dim scheduleInfo As New ScheduleInfo
                    With scheduleInfo
                        .RuleNo = uRule.RuleNo
                        .ScheduleNo = newScheduleNo
                        .ScheduleName = uRule.RuleName
                        .CustNo = lngCustNo
                        .SpecificationTime = uRule.SpecificationTime
                        .ActionNo = uRule.ActionNo
                        .ScheduledDay = strSchedule
                        .CorrespondenceDay = ""
                        .Memo = uRule.Memo
                        .ContentsTransmittingHousing = SendResultDataSet.GetStockFields("StockNo")
                    End With

                    db.InsertSchedule(scheduleInfo)

                    Dim scheduleDate As New Date

                    ' If strSchedule is not a date, scheduleDate stays at Date.MinValue. A
                    ' scenario that starts from the schedule date then gets NULL step send times
                    ' and no memo, because those steps treat Date.MinValue as no start.
                    If IsDate(strSchedule) = True Then
                        scheduleDate = CDate(strSchedule)
                    End If

                    '【ステップメール対応】ルールが発動しスケジュールが作成された場合、ステップメール処理を登録する。
                    SaveRuleStepmailRequest(db.DBConn, _
                                            scheduleInfo.RuleNo, _
                                            lngCustNo, _
                                            scheduleInfo.ScheduleNo, _
                                            scheduleDate)
                End If
            Catch ex As Exception
                Logger.LogWrite("【SaveSchedule】" + ex.Message, Logger.MessageType.Err, ex)
                Throw ex
            Finally
                db.DBClose()
                db.Dispose()
                db = Nothing
            End Try
        End If
    End Sub

#End Region

#Region "ステップメール対応"
    ''' <summary>
    ''' SQLデータを取得する
    ''' </summary>
    ''' <param name="Cn">接続してるデータベースインスタンス</param>
    ''' <param name="strSql">SQL文</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Private Shared Function GetDataFromSql(ByVal Cn As OleDbConnection, ByVal strSql As String) As DataTable

        ' Runs one query on the caller's open connection and returns the filled table. If the
        ' query fails, it logs the error and returns Nothing. Every caller here checks for Nothing
        ' before reading rows.
        Dim dtData As New DataTable

        Try
            Using Cmd As New OleDbCommand(strSql, Cn)
                Using Da As New OleDbDataAdapter(Cmd)
                    Da.Fill(dtData)
                End Using
            End Using

            Return dtData
        Catch ex As Exception
            Logger.LogWrite("【GetDataFromSql】" + ex.Message, Logger.MessageType.Err, ex)
            Return Nothing
        Finally
            dtData.Dispose()
            dtData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' ルールシナリオ情報から顧客情報とスケジュール情報と共にステップメールを作成する
    ''' </summary>
    ''' <param name="Cn">Connection</param>
    ''' <param name="ruleNo">ルールNo</param>
    ''' <param name="customerNo">顧客No</param>
    ''' <param name="scheduleNo">スケジュールNo</param>
    ''' <param name="scheduleDate">間隔・時期などの設定によるステップメール送信予定日時</param>
    Public Shared Function SaveRuleStepmailRequest(ByVal Cn As OleDbConnection, _
                                                   ByVal ruleNo As Integer, _
                                                   ByVal customerNo As Integer, _
                                                   ByVal scheduleNo As Integer, _
                                                   ByVal scheduleDate As Date) As Boolean

        ' Loads every active scenario linked to the rule within the current partition. Val of
        ' SelectNumber is used, so an empty number becomes 0. For each scenario that
        ' CanSaveRuleStepmailData does not block, the customer is registered with the scenario's
        ' 配信フラグ and the rule's 開始時期. Errors are logged and rethrown up to SaveSchedule.
        Logger.LogWrite("【SaveRuleStepmailRequest】START", Logger.MessageType.Debug)
        Dim dtScenario As DataTable = Nothing

        Dim ret As Boolean
        Dim strSql As String = String.Empty
        Dim scenarioId As Integer = 0
        Dim scenarioName As String = String.Empty
        Dim scenarioFlg As Boolean = False
        Dim duplicateFlg As Boolean = False
        Dim startTrigger As Integer = 0

        Try
            strSql = "SELECT ルールシナリオ.ルールNo,ルールシナリオ.開始時期,シナリオマスタ.*" & _
                     " FROM ルールシナリオ INNER JOIN シナリオマスタ ON ルールシナリオ.シナリオID=シナリオマスタ.シナリオID" & _
                     " WHERE シナリオマスタ.削除フラグ=False AND シナリオマスタ.分割番号=" & Val(SystemProperty.SelectNumber) & " AND ルールシナリオ.ルールNo=" & ruleNo.ToString

            dtScenario = GetDataFromSql(Cn, strSql)

            If Not dtScenario Is Nothing Then
                For Each dtRow As DataRow In dtScenario.Rows

                    scenarioId = CInt(dtRow("シナリオID"))                  'シナリオID
                    duplicateFlg = CBool(dtRow("重複登録"))

                    ' CanSaveRuleStepmailData returns True to block, so False here means the
                    ' customer is registered for this scenario.
                    If CanSaveRuleStepmailData(Cn, customerNo, scenarioId, duplicateFlg) = False Then
                        scenarioName = dtRow("シナリオ名").ToString
                        scenarioFlg = CBool(dtRow("配信フラグ"))            'シナリオ配信フラグ
                        startTrigger = CInt(dtRow("開始時期"))
                        SaveRuleStepmailData(Cn, ruleNo, customerNo, scheduleNo, scenarioId, scenarioFlg, scenarioName, startTrigger, scheduleDate)
                    End If

                Next
            End If

            ret = True
        Catch ex As Exception
            Logger.LogWrite("【SaveRuleStepmailRequest】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        Finally
            If Not dtScenario Is Nothing Then
                dtScenario.Dispose()
                dtScenario = Nothing
            End If
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' 登録データがルール・シナリオの重複設定と補って、既に存在するかチェックする。
    ''' </summary>
    ''' <param name="Cn">Connection</param>
    ''' <param name="customerNo">顧客No</param>
    ''' <param name="scenarioId">シナリオID</param>
    ''' <param name="duplicateflg">重複登録チェック</param>
    ''' <returns>True:保存しません、False:保存します。</returns>
    ''' <remarks></remarks>
    Private Shared Function CanSaveRuleStepmailData(ByVal Cn As OleDbConnection, _
                                             ByVal customerNo As Integer, _
                                             ByVal scenarioId As Integer, _
                                             ByVal duplicateflg As Boolean) As Boolean

        ' Finds the customer's non-deleted list rows for this scenario and partition, and decides
        ' from the first row returned. With no row, it returns False and the customer is saved. If
        ' that row's 配信フラグ is 2, saving happens only when the scenario allows duplicate
        ' registration. With any other value, it returns True and nothing is saved. For example,
        ' with duplicates allowed and an existing flag of 1, it returns True.
        Logger.LogWrite("【CanSaveRuleStepmailData】START", Logger.MessageType.Debug)
        Dim dtCustList As DataTable = Nothing

        Dim ret As Boolean = False
        Dim strSql As String = String.Empty

        Try
            strSql = "SELECT 顧客リストID,シナリオID,登録日時,開始日時,登録フラグ,ルールNo,分割番号,配信フラグ,削除フラグ"                 '配信顧客リストID
            strSql = strSql & " FROM 配信顧客リスト WHERE 削除フラグ=False AND 分割番号=" & Val(SystemProperty.SelectNumber) & " AND シナリオID=" & scenarioId & " AND 顧客番号=" & customerNo.ToString

            dtCustList = GetDataFromSql(Cn, strSql)

            If Not dtCustList Is Nothing AndAlso dtCustList.Rows.Count > 0 Then
                If CInt(dtCustList.Rows(0).Item("配信フラグ")) = 2 Then
                    If duplicateflg = False Then
                        ret = True
                    End If
                Else
                    ret = True
                End If
            End If

            Return ret

        Catch ex As Exception
            Logger.LogWrite("【CanSaveRuleStepmailData】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        Finally
            If Not dtCustList Is Nothing Then
                dtCustList.Dispose()
                dtCustList = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' ルール送信リクエストと配信待機中の場合、配信顧客リスト、配信顧客スケジュールを登録
    ''' </summary>
    ''' <param name="Cn">Connection</param>
    ''' <param name="ruleNo">ルールNo</param>
    ''' <param name="customerNo">顧客No</param>
    ''' <param name="scheduleNo">スケジュールNo</param>
    ''' <param name="scenarioId">シナリオID</param>
    ''' <param name="scenarioflg">配信フラグ</param>
    ''' <param name="scenarioName">シナリオ名</param>
    ''' <param name="startTrigger">開始トリガー</param>
    ''' <param name="scheduleDate">間隔・時期などの設定によるステップメール送信予定日時</param>
    ''' <returns>True:保存成功、False:保存失敗</returns>
    ''' <remarks></remarks>
    Private Shared Function SaveRuleStepmailData(ByVal Cn As OleDbConnection, _
                                            ByVal ruleNo As Integer, _
                                            ByVal customerNo As Integer, _
                                            ByVal scheduleNo As Integer, _
                                            ByVal scenarioId As Integer, _
                                            ByVal scenarioflg As Boolean, _
                                            ByVal scenarioName As String, _
                                            ByVal startTrigger As Integer, _
                                            ByVal scheduleDate As Date) As Boolean

        ' Only passes the call on to SaveCustomer and returns its False as False. Exceptions are
        ' logged and rethrown.
        Logger.LogWrite("【SaveRuleStepmailData】START", Logger.MessageType.Debug)
        Try
            If SaveCustomer(Cn, ruleNo, customerNo, scheduleNo, scenarioId, scenarioflg, scenarioName, startTrigger, scheduleDate) = False Then
                Return False
            End If

        Catch ex As Exception
            Logger.LogWrite("【SaveRuleStepmailData】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try

        Return True

    End Function

    ''' <summary>
    ''' 配信顧客リストに登録する
    ''' </summary>
    ''' <param name="Cn">Connection</param>
    ''' <param name="ruleNo">ルールNo</param>
    ''' <param name="customerNo">顧客No</param>
    ''' <param name="scheduleNo">スケジュールNo</param>
    ''' <param name="scenarioId">シナリオID</param>
    ''' <param name="scenarioflg">配信フラグ</param>
    ''' <param name="scenarioName">シナリオ名</param>
    ''' <param name="startTrigger">開始トリガー</param>
    ''' <param name="scheduleDate">間隔・時期などの設定によるステップメール送信予定日時</param>
    ''' <returns>True:保存成功、False:保存失敗</returns>
    ''' <remarks></remarks>
    Private Shared Function SaveCustomer(ByVal Cn As OleDbConnection, _
                                         ByVal ruleNo As Integer, _
                                         ByVal customerNo As Integer, _
                                         ByVal scheduleNo As Integer, _
                                         ByVal scenarioId As Integer, _
                                         ByVal scenarioflg As Boolean, _
                                         ByVal scenarioName As String, _
                                         ByVal startTrigger As Integer, _
                                         ByVal scheduleDate As Date) As Boolean

        ' Inserts the customer into 配信顧客リスト and reads back the new ID. It then plans one 配信予定リスト
        ' row per step through the step-mail SaveSchedule overload. When a start date exists, it
        ' writes the plan into the schedule memo. All commands run one after another on the
        ' caller's connection. Exceptions are logged and rethrown.
        Logger.LogWrite("【SaveCustomer】START", Logger.MessageType.Debug)
        Dim Cmd As OleDbCommand = Nothing
        Dim scCmd As OleDbCommand = Nothing
        Dim dtData As DataTable = Nothing

        Dim ret As Boolean
        Dim custlistId As Integer = 0
        Dim strSql As String = String.Empty
        Dim startDate As Date = Date.MinValue
        Dim isAutoEntry As Boolean = False
        Dim memo As String = String.Empty

        Dim firstCntSchedule As Date
        Dim lastCntSchedule As Date
        Dim maxCntSchedule As Integer

        Try
            ' When the scenario's 配信フラグ is off, startDate stays at its initial Date.MinValue,
            ' which later means "no start date". 開始日時 and every 送信日時 are then
            ' stored as NULL, and no memo is written. When it is on, 開始時期 0 starts from the rule
            ' schedule's date and any other value starts from today.
            If scenarioflg = True Then
                ' 開始時期の設定により、開始日時を設定
                If startTrigger = 0 Then
                    startDate = scheduleDate
                Else
                    startDate = Date.Today
                End If

                isAutoEntry = True
            End If

            Cmd = Cn.CreateCommand()
            Cmd.CommandType = CommandType.Text

            ' Values are put in by replacing the %name% markers in the text. # marks date literals
            ' in this SQL dialect, which is why the unset-start case replaces the marker together
            ' with its # signs. Only 更新者 is bound as a parameter, through the positional ?.
            strSql = "INSERT INTO 配信顧客リスト " & _
                                "(顧客番号,シナリオID,登録日時,開始日時,登録フラグ,ルールNo,配信フラグ,削除フラグ,メモ,分割番号,更新日時,更新者) " & _
                            "VALUES " & _
                                "(%顧客番号%,%シナリオID%,#%登録日時%#,#%開始日時%#,%登録フラグ%,%ルールNo%,%配信フラグ%,%削除フラグ%,'%メモ%',%分割番号%,#%更新日時%#,?)"

            strSql = Replace(strSql, "%顧客番号%", customerNo.ToString)
            strSql = Replace(strSql, "%シナリオID%", scenarioId.ToString)
            ' 登録日時 keeps only the date, while 更新日時 includes the time. InvariantInfo keeps / as the
            ' separator whatever the machine's culture.
            strSql = Replace(strSql, "%登録日時%", DateTime.Now.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo))
            If isAutoEntry Then
                strSql = Replace(strSql, "%開始日時%", startDate.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo)) '開始日時
            Else
                strSql = Replace(strSql, "#%開始日時%#", "NULL") '開始日時
            End If
            ' 登録フラグ and 配信フラグ are always written as 1 and メモ is left empty, whatever the
            ' scenario's own 配信フラグ was.
            strSql = Replace(strSql, "%登録フラグ%", "1")
            strSql = Replace(strSql, "%ルールNo%", ruleNo.ToString)
            strSql = Replace(strSql, "%配信フラグ%", "1")
            strSql = Replace(strSql, "%削除フラグ%", "False")
            strSql = Replace(strSql, "%メモ%", String.Empty)
            strSql = Replace(strSql, "%分割番号%", Val(SystemProperty.SelectNumber).ToString)
            strSql = Replace(strSql, "%更新日時%", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", DateTimeFormatInfo.InvariantInfo))

            Cmd.CommandText = strSql
            Cmd.Parameters.AddWithValue("@更新者", SystemProperty.UniqueName & "")        '更新者
            Cmd.ExecuteNonQuery()

            scCmd = Cn.CreateCommand()
            scCmd.CommandType = CommandType.Text

            ' @@IDENTITY is read right after the INSERT on the same connection, which ties
            ' custlistId to the row just added.
            scCmd.CommandText = "SELECT @@IDENTITY"
            custlistId = CInt(scCmd.ExecuteScalar())

            '各登録するスケジュールの番号(シリアル)を連番で登録する
            SaveSchedule(Cn, scenarioId, custlistId, startDate, maxCntSchedule, firstCntSchedule, lastCntSchedule)

            '開始日時が設定されている場合、スケジュールマスタのメモにステップメールの配信計画を書き込む
            If IsDate(startDate) AndAlso Date.Compare(startDate, Date.MinValue) > 0 Then
                ' The maxCnt, first and last values are filled by SaveSchedule only when a start
                ' date exists, which is exactly when this update runs. IsDate on a Date value is
                ' always True, so only the comparison with Date.MinValue decides.
                UpdateCustScheduleMemo(Cn, ruleNo, customerNo, scheduleNo, scenarioName, maxCntSchedule, firstCntSchedule, lastCntSchedule)
            End If

            ret = True
        Catch ex As Exception
            Logger.LogWrite("【SaveCustomer】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        Finally
            If Not Cmd Is Nothing Then
                Cmd.Dispose()
            End If

            If Not scCmd Is Nothing Then
                scCmd.Dispose()
            End If

            If Not dtData Is Nothing Then
                dtData.Dispose()
                dtData = Nothing
            End If
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' 配信顧客リストマスタから配信を行うため、配信予定リストマスタにステップメールの配信予定日時を算出して登録する。
    ''' </summary>
    ''' <param name="Cn">Connection</param>
    ''' <param name="custlistId"></param>
    ''' <param name="scenarioId"></param>
    ''' <param name="srcDate"></param>
    ''' <param name="maxCnt">ステップメールの送信回数</param>
    ''' <param name="firstDate">ステップメール一番最初の送信日時</param>
    ''' <param name="lastDate">ステップメール一番最後の送信日時</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SaveSchedule(ByVal Cn As OleDbConnection, _
                                         ByVal scenarioId As Integer, _
                                         ByVal custlistId As Integer, _
                                         ByVal srcDate As Date, _
                                         ByRef maxCnt As Integer, _
                                         ByRef firstDate As Date, _
                                         ByRef lastDate As Date) As Boolean

        ' Reads the scenario's active steps in ステップNo order and inserts one 配信予定リスト row for each,
        ' with シリアルNo counting 1, 2, 3 and so on. Each step's time is computed from the previous
        ' step's time, not from the start, so intervals add up. For example, from day D, steps of
        ' 0 days at 10 and 3 days at 10 give D 10:00 and D+3 10:00. Without a start date, every
        ' 送信日時 is NULL and the ByRef results keep the caller's values.
        Logger.LogWrite("【SaveSchedule_Stepmail】START", Logger.MessageType.Debug)
        Dim Cmd As OleDbCommand = Nothing
        Dim dtData As DataTable = Nothing

        Dim ret As Boolean
        Dim strSql As String = String.Empty
        Dim serialNo As Integer = 1
        Dim stepScheduleDate As Date
        Dim stepmailCnt As Integer = 0
        Dim intervalCnt As Integer = 0
        Dim stepmailIntervalUnit As Integer = 0
        Dim stepmailTime As Integer = 0

        Dim isSettingStartDate As Boolean = False

        Try
            isSettingStartDate = False
            ' A start date counts only when it is later than Date.MinValue, the value SaveCustomer
            ' leaves when no start is set.
            If IsDate(srcDate) And Date.Compare(srcDate, Date.MinValue) > 0 Then
                isSettingStartDate = True
            End If

            serialNo = 1
            strSql = "SELECT * FROM ステップマスタ WHERE 削除フラグ = False AND シナリオID=" & scenarioId.ToString & " ORDER BY ステップNo"
            dtData = GetDataFromSql(Cn, strSql)

            If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then

                Cmd = Cn.CreateCommand
                Cmd.CommandType = CommandType.Text

                For Each dtRow As DataRow In dtData.Rows

                    stepmailCnt = CInt(dtRow.Item("ステップNo"))
                    intervalCnt = CInt(dtRow.Item("間隔"))
                    stepmailIntervalUnit = CInt(dtRow.Item("間隔単位"))
                    stepmailTime = CInt(dtRow.Item("配信時間"))

                    stepScheduleDate = GetStepIntervalDate(srcDate, intervalCnt, stepmailIntervalUnit, stepmailTime)
                    strSql = "INSERT INTO 配信予定リスト " & _
                                        "(顧客リストID,シリアルNo,ステップNo,送信日時,送信済フラグ,分割番号,更新日時,更新者) " & _
                                    "VALUES " & _
                                        "(%顧客リストID%,%シリアルNo%,%ステップNo%,#%送信日時%#,FALSE,%分割番号%,#%更新日時%#,?)"

                    strSql = Replace(strSql, "%顧客リストID%", custlistId.ToString)
                    strSql = Replace(strSql, "%シリアルNo%", serialNo.ToString)
                    strSql = Replace(strSql, "%ステップNo%", stepmailCnt.ToString)
                    If isSettingStartDate Then
                        strSql = Replace(strSql, "%送信日時%", stepScheduleDate.ToString("yyyy/MM/dd HH:mm:ss", DateTimeFormatInfo.InvariantInfo)) '開始日時
                    Else
                        strSql = Replace(strSql, "#%送信日時%#", "NULL") '開始日時
                    End If
                    strSql = Replace(strSql, "%分割番号%", Val(SystemProperty.SelectNumber).ToString)
                    strSql = Replace(strSql, "%更新日時%", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", DateTimeFormatInfo.InvariantInfo))

                    Cmd.CommandText = strSql
                    ' The same command is reused for every step, so its parameters are cleared
                    ' before 更新者 is bound again. Without this, the list would grow by one value
                    ' per step.
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("@更新者", SystemProperty.UniqueName & "")        '更新者
                    Cmd.ExecuteNonQuery()

                    If isSettingStartDate Then

                        If serialNo = 1 Then
                            firstDate = stepScheduleDate
                        End If

                        lastDate = stepScheduleDate
                        ' maxCnt counts the rows: with step numbers 1, 2 and 5, the rows get シリアルNo
                        ' 1, 2 and 3, and the schedule memo shows 3 as the total.
                        maxCnt = serialNo
                    End If
                    srcDate = stepScheduleDate
                    serialNo = serialNo + 1
                Next

            End If
            ret = True

        Catch ex As Exception
            Logger.LogWrite("【SaveSchedule_Stepmail】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        Finally
            If Not Cmd Is Nothing Then
                Cmd.Dispose()
            End If

            If Not dtData Is Nothing Then
                dtData.Dispose()
                dtData = Nothing
            End If
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' ステップメール実行回数の間隔期待・単位・配信時間で間隔日時を算出して返す
    ''' </summary>
    ''' <param name="srcDate">算出基づく日時</param>
    ''' <param name="stepCnt">間隔期待</param>
    ''' <param name="stepUnit">間隔単位</param>
    ''' <param name="stepTime">配信時間</param>
    ''' <returns>間隔日時</returns>
    Public Shared Function GetStepIntervalDate(ByVal srcDate As Date, _
                                               ByVal stepCnt As Integer, _
                                               ByVal stepUnit As Integer, _
                                               ByVal stepTime As Integer) As Date

        '間隔単位（ 0:日, 1:週, 2:月, 3:年 ）
        Dim calUnit As String = String.Empty
        ' Unit codes 0 to 3 map to the day, week, month and year intervals, and the type comment
        ' above lists the same mapping. The base is first formatted as yyyy/MM/dd, which drops its
        ' time. The interval is added, and then stepTime hours are added on top. For example, a
        ' 15:30 source with stepCnt 2, unit 1 and stepTime 9 gives the date two weeks later at
        ' 09:00. A stepTime of 30 lands at 06:00 on the following day.
        Select Case stepUnit
            Case 0
                calUnit = "d"
            Case 1
                calUnit = "ww"
            Case 2
                calUnit = "m"
            Case 3
                calUnit = "yyyy"
        End Select

        Return DateAdd("h", stepTime, DateAdd(calUnit, stepCnt, Format(srcDate, "yyyy/MM/dd")))

    End Function

    ''' <summary>
    ''' 自動登録した配信顧客のスケジュールにステップメール計画のメモを記録する
    ''' </summary>
    ''' <param name="Cn">Connection</param>
    ''' <param name="ruleNo"></param>
    ''' <param name="customerNo">顧客番号</param>
    ''' <param name="scheduleNo">スケジュールNo.</param>
    ''' <param name="scenarioName">シナリオ名</param>
    ''' <param name="maxCnt">ステップメール送信の合計回数</param>
    ''' <param name="firstDate">ステップメール配信予定日時一番初めの日時</param>
    ''' <param name="lastDate">ステップメール配信予定日時一番最後の日時</param>
    ''' <returns>True:成功、False:失敗</returns>
    Public Shared Function UpdateCustScheduleMemo(ByVal Cn As OleDbConnection, _
                                                  ByVal ruleNo As Integer, _
                                                  ByVal customerNo As Integer, _
                                                  ByVal scheduleNo As Integer, _
                                                  ByVal scenarioName As String, _
                                                  ByVal maxCnt As Integer, _
                                                  ByVal firstDate As Date, _
                                                  ByVal lastDate As Date) As Boolean


        ' Writes a one-line summary of the step-mail plan into the memo of the schedule row that
        ' started it. The table name gets the partition number as a suffix, for example スケジュールマスタ3
        ' for SelectNumber "3", and no suffix when SelectNumber is empty. A scheduleNo of 0 picks
        ' the row with the highest schedule number for this rule and customer. If no row matches,
        ' nothing is written and True is still returned.
        Logger.LogWrite("【UpdateCustScheduleMemo】START", Logger.MessageType.Debug)

        Dim Cmd As OleDbCommand = Nothing
        Dim dtData As DataTable = Nothing

        Dim ret As Boolean
        Dim strSql As String = String.Empty
        Dim strItemName As String = "ステップメール「" & scenarioName & "」の配信を開始"
        Dim dbMemo As String = String.Empty
        Dim schMemo As String = String.Empty

        Try
            ' The summary reads ステップメール「name」の配信を開始（計 n回 first～last）, with both dates in
            ' yyyy/MM/dd form.
            schMemo = strItemName & "（計 " & maxCnt & "回 " & Format(firstDate, "yyyy/MM/dd") & "～" & Format(lastDate, "yyyy/MM/dd") & "）"
            ' スケジュールマスタから該当データのメモを取得
            strSql = "SELECT スケジュールNo,メモ " & _
                                "FROM スケジュールマスタ%num% " & _
                                "WHERE ルールNo=" & ruleNo & _
                                " AND 顧客番号=" & customerNo
            If scheduleNo > 0 Then
                strSql = strSql & " AND スケジュールNo=" & scheduleNo
            Else
                strSql = strSql & " ORDER BY スケジュールNo DESC"
            End If

            If SystemProperty.SelectNumber <> String.Empty Then
                strSql = Replace(strSql, "%num%", Val(SystemProperty.SelectNumber).ToString)
            Else
                strSql = Replace(strSql, "%num%", "")
            End If

            dtData = GetDataFromSql(Cn, strSql)

            If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
                If scheduleNo = 0 Then
                    scheduleNo = dtData.Rows(0).Item("スケジュールNo")
                End If
                dbMemo = Trim(dtData.Rows(0).Item("メモ").ToString)

                If dbMemo <> "" Then
                    ' The pattern matches an earlier line for the same scenario, from its escaped
                    ' prefix to the end of that line, with optional newlines on either side.
                    ' Registering the same scenario again therefore replaces the old summary
                    ' instead of adding a second one, and the rest of the memo is kept. IgnoreCase
                    ' only matters for Latin letters in the scenario name.
                    Dim reg As New Regex("(\n?" & Regex.Escape(strItemName) & ".*\n?)", RegexOptions.IgnoreCase)
                    If (reg.IsMatch(dbMemo)) Then
                        dbMemo = reg.Replace(dbMemo, vbCrLf & schMemo & vbCrLf)
                    Else
                        dbMemo = dbMemo & vbCrLf & schMemo & vbCrLf
                    End If
                Else
                    dbMemo = schMemo & vbCrLf
                End If

                ' スケジュールマスタのメモを更新
                Cmd = Cn.CreateCommand
                Cmd.CommandType = CommandType.Text

                strSql = "UPDATE スケジュールマスタ%num% " & _
                              "SET メモ=?" & _
                            " WHERE ルールNo=" & ruleNo & _
                              " AND 顧客番号=" & customerNo & _
                              " AND スケジュールNo=" & scheduleNo

                If SystemProperty.SelectNumber <> String.Empty Then
                    strSql = Replace(strSql, "%num%", Val(SystemProperty.SelectNumber).ToString)
                Else
                    strSql = Replace(strSql, "%num%", "")
                End If

                Cmd.CommandText = strSql
                ' The memo is bound as a long Unicode text parameter rather than placed in the SQL
                ' text, so quotes in it need no escaping. It is the only ? in the statement.
                Cmd.Parameters.Add("@メモ", OleDbType.LongVarWChar).Value = dbMemo
                Cmd.ExecuteNonQuery()

            End If

            ret = True

        Catch ex As Exception
            Logger.LogWrite("【UpdateCustScheduleMemo】" + ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        Finally
            If Not Cmd Is Nothing Then
                Cmd.Dispose()
            End If
            If Not dtData Is Nothing Then
                dtData.Dispose()
                dtData = Nothing
            End If
        End Try

        Return ret

    End Function
#End Region


End Class
