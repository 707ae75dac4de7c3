Imports System.Text

''' <summary>
''' Builds and runs SQL text against tables whose names all carry the SystemProperty.SelectNumber
''' suffix. It covers the sent list, customer master, rule master and schedule master, plus a
''' customer lookup for mail sending. Every statement is assembled in a StringBuilder with literal
''' values concatenated in: text goes through EscapeSql and is quoted, numbers go in unquoted. The
''' finished text is handed to the inherited ExecuteNonQuery, ExecuteReader or AdapterFill. Reader
''' methods follow one pattern: ExecuteReader, then Read with the Get...Field accessors on the
''' current row, then ReaderClose in a Finally. The INSERT and UPDATE methods, GetCustHistory,
''' CheckSchedule and GetMaxScheduleNo log and rethrow failures; the other lookups log and return an
''' empty list, or Nothing for GetSchedule and GetMailSendCustData.
''' </summary>
Public Class DBPro
    Inherits DBWrapper

#Region "New, Dispose"
       ''' <summary>
       ''' コンストラクタ
       ''' </summary>
       ''' <param name="conn">データベース接続</param>
       ''' <remarks></remarks>
       Public Sub New(Optional ByVal conn As System.Data.OleDb.OleDbConnection = Nothing, Optional ByVal tran As System.Data.OleDb.OleDbTransaction = Nothing)
           'DB接続開始
           MyBase.New(conn, tran)
       End Sub

#End Region

#Region "DB操作"

#Region "共通"
       ''' <summary>
       ''' dbclose処理
       ''' </summary>
       ''' <remarks></remarks>
       Public Sub DBClose()
           ' Delegates all cleanup to the inherited AllClose; this class declares no fields of its
           ' own, so nothing else needs releasing here.
           Call AllClose()
       End Sub

       ''' <summary>
       ''' DB接続取得
       ''' </summary>
       ''' <remarks></remarks>
       Public ReadOnly Property DBConn() As System.Data.OleDb.OleDbConnection
           Get
               ' Returns the inherited Conn as is, letting callers reuse the connection this
               ' instance works on.
               Return Me.Conn
           End Get
       End Property

       ''' <summary>
       ''' SQL文字列エスケープ
       ''' </summary>
       ''' <param name="value">文字列</param>
       ''' <returns>エスケープ済み文字列</returns>
       ''' <remarks></remarks>
       Private Shared Function EscapeSql(ByVal value As String) As String
           ' A Nothing value passes through unchanged; when a caller concatenates it into a quoted
           ' literal, Visual Basic treats Nothing as an empty string, so the column receives ''.
           If value Is Nothing Then
               Return value
           End If
           ' Doubling each single quote keeps the value inside its quoted SQL literal, e.g. O'Hara
           ' becomes O''Hara and is stored as O'Hara. Only quotes are touched, and every caller
           ' must still wrap the result in single quotes itself.
           Return value.Replace("'", "''")
       End Function

#End Region

#Region "送信済みリストテーブル"
       ''' <summary>
       ''' AddSendList追加
       ''' </summary>
       ''' <param name="info">詳細表示情報クラス</param>
       ''' <remarks></remarks>
       Public Sub AddSendList(ByVal info As SendResultInfo)
           ' Builds one INSERT whose 33 column names and 33 values are matched by position, so
           ' adding a column means adding both a name and a value at the same place in each list.
           Dim sql As New StringBuilder

           ' SystemProperty.SelectNumber is appended to the table name, so the target table is
           ' chosen at run time by that value; every statement in this class follows the same
           ' rule.
           sql.AppendLine("INSERT INTO 送信済みリスト" & SystemProperty.SelectNumber & " ( ")
           sql.AppendLine("  顧客番号, ")
           sql.AppendLine("  顧客コード, ")
           sql.AppendLine("  氏名, ")
           sql.AppendLine("  物件番号, ")
           sql.AppendLine("  希望番号, ")
           sql.AppendLine("  物件種別, ")
           sql.AppendLine("  物件名, ")
           sql.AppendLine("  住所1, ")
           sql.AppendLine("  面積, ")
           sql.AppendLine("  賃料, ")
           sql.AppendLine("  業者名, ")
           sql.AppendLine("  業者Tel, ")
           sql.AppendLine("  特色, ")
           sql.AppendLine("  ランク, ")
           sql.AppendLine("  帯送信, ")
           sql.AppendLine("  図面送信, ")
           sql.AppendLine("  原紙送信, ")
           sql.AppendLine("  間取送信, ")
           sql.AppendLine("  写真送信, ")
           sql.AppendLine("  地図送信, ")
           sql.AppendLine("  物件コード, ")
           sql.AppendLine("  部屋止め送信, ")
           sql.AppendLine("  成約済送信, ")
           sql.AppendLine("  商談中送信, ")
           sql.AppendLine("  小学校区, ")
           sql.AppendLine("  中学校区, ")
           sql.AppendLine("  和暦築年月, ")
           sql.AppendLine("  西暦築年月, ")
           sql.AppendLine("  オーナー名, ")
           sql.AppendLine("  オーナーTel, ")
           sql.AppendLine("  評価点, ")
           sql.AppendLine("  会社_学校名, ")
           ' The last column has no trailing comma because it closes the column list.
           sql.AppendLine("  部署名")
           sql.AppendLine(") ")
           sql.AppendLine("VALUES ( ")
           ' Numeric fields are written unquoted through ToString, while text fields are escaped
           ' and quoted; from here the values follow the column list above one for one.
           sql.AppendLine("  " + info.CustNo.ToString + ", ")
           sql.AppendLine("  '" + EscapeSql(info.CustCode) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.CustName) + "', ")
           sql.AppendLine("  " + info.StockNo.ToString + ", ")
           sql.AppendLine("  " + info.HopeNum.ToString + ", ")
           sql.AppendLine("  " + info.StockClass.ToString + ", ")
           sql.AppendLine("  '" + EscapeSql(info.StockName) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Address) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Area) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Price) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Trader) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.TraderTel) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Feature) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Rank) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.ObiDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.ZumenDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.GenshiDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.MadoriDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.PhotoDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.MapDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.StockCode) + "', ")
           ' These three flags go in unquoted as their ToString text, so that text becomes the SQL
           ' literal for these columns.
           sql.AppendLine("  " + info.IsHeyadame.ToString + ", ")
           sql.AppendLine("  " + info.IsSeiyaku.ToString + ", ")
           sql.AppendLine("  " + info.IsSyodan.ToString + ", ")
           sql.AppendLine("  '" + EscapeSql(info.Syougaku) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.Chuugaku) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.JpDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.AdDate) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.OwnerName) + "', ")
           sql.AppendLine("  '" + EscapeSql(info.OwnerTel) + "', ")
           sql.AppendLine(" " + info.Point.ToString + ", ")
           sql.AppendLine("  '" + EscapeSql(info.Employment) + "', ")
           ' As with the column list, the last value has no trailing comma so the VALUES list
           ' closes cleanly.
           sql.AppendLine("  '" + EscapeSql(info.DepartmentName) + "'")
           sql.AppendLine(")")

           Try
               ExecuteNonQuery(sql.ToString)
           Catch ex As Exception
               ' Failures are logged with the method tag and then rethrown, so the caller still
               ' sees the exception.
               Logger.LogWrite("【AddSendList】" & ex.Message, Logger.MessageType.Err, ex)
               Throw ex
           End Try
       End Sub

       ''' <summary>
       ''' SendListテーブル更新処理
       ''' </summary>
       ''' <param name="info">詳細表示情報クラス</param>
       ''' <remarks></remarks>
       Public Sub UpdateSendList(ByVal info As SendResultInfo)
           Dim sql As New StringBuilder()

           ' Updates the sent-list row for one customer and property. The SET list is built piece
           ' by piece, so each optional line ends with a comma and relies on the unconditional 賃料
           ' assignment after it to keep the syntax valid.
           sql.AppendLine("UPDATE 送信済みリスト" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("SET")
           sql.AppendLine("  ランク = '" & EscapeSql(info.Rank) & "', ")
           ' IsGuide and the later flags are joined with & and written unquoted, so their string
           ' form becomes the SQL literal.
           sql.AppendLine("  案内 = " & info.IsGuide & ", ")
           ' A non-empty 帯送信 date takes precedence: when set, only that date is written and the
           ' five other send dates keep their stored values, even if info carries them. In Visual
           ' Basic a Nothing string compares equal to String.Empty, so Nothing also counts as
           ' empty here.
           If info.ObiDate <> String.Empty Then
               sql.AppendLine("  帯送信 = '" & EscapeSql(info.ObiDate) & "', ")
           Else
               ' Otherwise each of the five send dates is written only when it has a value, so an
               ' empty field never clears a stored date. For example, with only ZumenDate and
               ' PhotoDate filled, just 図面送信 and 写真送信 change.
               If info.ZumenDate <> String.Empty Then
                   sql.AppendLine("  図面送信 = '" & EscapeSql(info.ZumenDate) & "', ")
               End If
               If info.GenshiDate <> String.Empty Then
                   sql.AppendLine("  原紙送信 = '" & EscapeSql(info.GenshiDate) & "', ")
               End If
               If info.MadoriDate <> String.Empty Then
                   sql.AppendLine("  間取送信 = '" & EscapeSql(info.MadoriDate) & "', ")
               End If
               If info.PhotoDate <> String.Empty Then
                   sql.AppendLine("  写真送信 = '" & EscapeSql(info.PhotoDate) & "', ")
               End If
               If info.MapDate <> String.Empty Then
                   sql.AppendLine("  地図送信 = '" & EscapeSql(info.MapDate) & "', ")
               End If
           End If
           sql.AppendLine("  賃料 = '" & EscapeSql(info.Price) & "', ")
           sql.AppendLine("  業者名 = '" & EscapeSql(info.Trader) & "', ")
           sql.AppendLine("  業者Tel = '" & EscapeSql(info.TraderTel) & "', ")
           sql.AppendLine("  特色 = '" & EscapeSql(info.Feature) & "', ")
           sql.AppendLine("  オーナー名 = '" & EscapeSql(info.OwnerName) & "', ")
           sql.AppendLine("  オーナーTel = '" & EscapeSql(info.OwnerTel) & "', ")
           ' The change count and change flag columns are touched only for the ChangeSend result
           ' type; for any other type they keep their stored values.
           If info.SendResultType = SendResultInfo.DataType.ChangeSend Then
               sql.AppendLine("  賃料変更送信回数 = " & info.ChangeCount & ", ")
               sql.AppendLine("  賃料変更Flg = " & info.IsChangeFlag & ", ")
           End If
           sql.AppendLine("  部屋止め送信 = " & info.IsHeyadame & ", ")
           sql.AppendLine("  成約済送信 = " & info.IsSeiyaku & ", ")
           ' Last SET item, so it carries no comma before WHERE.
           sql.AppendLine("  商談中送信 = " & info.IsSyodan & "")
           sql.AppendLine("WHERE")
           ' The row is located by customer number and property number together, and every row
           ' matching both is updated.
           sql.AppendLine("  顧客番号 = " & info.CustNo & " AND")
           sql.AppendLine("  物件番号 = " & info.StockNo & "")
           Try
               ExecuteNonQuery(sql.ToString)
           Catch ex As Exception
               Logger.LogWrite("【UpdateSendList】" & ex.Message, Logger.MessageType.Err, ex)
               Throw ex
           End Try
       End Sub
#End Region

#Region "顧客マスタ"
       ''' <summary>
       ''' 顧客マスタ更新処理
       ''' </summary>
       ''' <param name="custId">顧客Id</param>
       ''' <remarks></remarks>
       Public Sub UpdateCustMastIsAllSend(ByVal custId As Long)
           Dim sql As New StringBuilder
           Dim history As String
           ' Reads the stored history first. GetCustHistory closes its reader in Finally before
           ' this method runs its UPDATE, and it returns Nothing when the customer row is missing.
           history = GetCustHistory(custId)
           ' The new entry is prepended, so the history reads newest first. The entry is a
           ' yy/MM/dd HH:mm timestamp, the fixed bulk-send text and a newline, followed by the old
           ' text; a Nothing history adds nothing after the newline.
           history = Format(Now, "yy/MM/dd HH:mm") & " 一括メール送信(自動)" & vbNewLine & history

           sql.AppendLine("UPDATE 顧客マスタ" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("SET")
           sql.AppendLine("  接客履歴 = '" & EscapeSql(history) & "', ")
           ' 最終メール送信日 receives today's date as yyyy/MM/dd text, quoted like any other string.
           sql.AppendLine("  最終メール送信日 = '" & Format(Now, "yyyy/MM/dd") & "'")
           sql.AppendLine("WHERE")
           ' custId is a Long, so it is written unquoted without escaping.
           sql.AppendLine("  顧客番号 = " & custId)
           Try
               ExecuteNonQuery(sql.ToString)
           Catch ex As Exception
               Logger.LogWrite("【UpdateCustMastIsAllSend】" & ex.Message, Logger.MessageType.Err, ex)
               Throw ex
           End Try
       End Sub

       ''' <summary>
       ''' 顧客マスタ更新処理(条件物件一致)
       ''' </summary>
       ''' <param name="custId">顧客Id</param>
       ''' <remarks></remarks>
       Public Sub UpdateCustMastIsStockMatching(ByVal custId As Long)
           Dim sql As New StringBuilder
           Dim history As String
           ' Same read-then-prepend pattern as UpdateCustMastIsAllSend. The text after the
           ' timestamp comes from the ReceptionHistory of the CustInfo returned by
           ' SendResultDataSet.GetCustInfo, not from a fixed phrase.
           history = GetCustHistory(custId)
           Dim custInfo As CustInfo = SendResultDataSet.GetCustInfo(custId)
           history = Format(Now, "yy/MM/dd HH:mm") & " " & custInfo.ReceptionHistory & vbNewLine & history

           sql.AppendLine("UPDATE 顧客マスタ" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("SET")
           ' When the last 帯 send day is set, only the history and that date are written and the
           ' other five last-send dates are skipped, the same precedence UpdateSendList applies.
           If custInfo.LastObiSendDay <> String.Empty Then
               sql.AppendLine("  接客履歴 = '" & EscapeSql(history) & "', ")
               sql.AppendLine("  最終帯送信日 = '" & EscapeSql(custInfo.LastObiSendDay) & "'")
           Else
               ' Otherwise each non-empty last-send date is written with a trailing comma, and the
               ' history assignment comes last without one. This keeps the SET list valid even
               ' when all five dates are empty and only the history changes.
               If custInfo.LastZumenSendDay <> String.Empty Then
                   sql.AppendLine("  最終図面送信日 = '" & EscapeSql(custInfo.LastZumenSendDay) & "', ")
               End If
               If custInfo.LastGenshiSendDay <> String.Empty Then
                   sql.AppendLine("  最終原紙送信日 = '" & EscapeSql(custInfo.LastGenshiSendDay) & "', ")
               End If
               If custInfo.LastMadoriSendDay <> String.Empty Then
                   sql.AppendLine("  最終間取送信日 ='" & EscapeSql(custInfo.LastMadoriSendDay) & "', ")
               End If
               If custInfo.LastPhotoSendDay <> String.Empty Then
                   sql.AppendLine("  最終写真送信日 ='" & EscapeSql(custInfo.LastPhotoSendDay) & "', ")
               End If
               If custInfo.LastMapSendDay <> String.Empty Then
                   sql.AppendLine("  最終地図送信日 = '" & EscapeSql(custInfo.LastMapSendDay) & "', ")
               End If
               sql.AppendLine("  接客履歴 = '" & EscapeSql(history) & "'")
           End If
           sql.AppendLine("WHERE")
           sql.AppendLine("  顧客番号 = " & custId)
           Try
               ExecuteNonQuery(sql.ToString)
           Catch ex As Exception
               Logger.LogWrite("【UpdateCustMastIsStockMatching】" & ex.Message, Logger.MessageType.Err, ex)
               Throw ex
           End Try
       End Sub

       ''' <summary>
       ''' 接客履歴取得
       ''' </summary>
       ''' <param name="custId">顧客Id</param>
       ''' <remarks></remarks>
       Private Function GetCustHistory(ByVal custId As Long) As String
           Dim sql As New StringBuilder

           ' Fetches only the history column of the one customer whose number matches.
           sql.AppendLine("SELECT 接客履歴 FROM 顧客マスタ" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("WHERE 顧客番号 = " & custId)
           Try
               ExecuteReader(sql.ToString)

               '一件取得
               If Read() Then
                   ' Only the first row is read; any further rows for the same number are ignored.
                   Return GetStringField("接客履歴")
               Else
                   ' No matching customer yields Nothing, which both callers concatenate as an
                   ' empty tail.
                   Return Nothing
               End If
           Catch ex As Exception
               Logger.LogWrite("【GetCustHistory】" & ex.Message, Logger.MessageType.Err, ex)
               ' The exception is logged and rethrown, so the calling update stops before building
               ' its statement.
               Throw ex
           Finally
               ' Finally runs even after the Return inside the Try, so the reader is closed on
               ' every path.
               ReaderClose()
           End Try
       End Function

#End Region

#Region "ルールマスタ"
       ''' <summary>
       ''' 固定条件取得
       ''' </summary>
       ''' <param name="selectField">固定条件</param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Function GetFixedCondition(ByVal selectField As String) As List(Of RuleInfo)
           Dim result As New List(Of RuleInfo)
           Dim sql As New StringBuilder
           sql.AppendLine("SELECT ")
           sql.AppendLine("  * ")
           sql.AppendLine("FROM ")
           sql.AppendLine("  ルールマスタ" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("WHERE  ")
           ' Substring match: every rule whose 固定条件 text contains selectField anywhere is
           ' returned. For example, selectField A matches condition text XAY. Single quotes are
           ' escaped; all other characters pass into the LIKE pattern unchanged.
           sql.AppendLine("  固定条件 Like '%" & EscapeSql(selectField) & "%' ")
           Try
               ExecuteReader(sql.ToString)
               While Read()
                   Dim ruleInfo As New RuleInfo
                   ' ルールNO
                   ruleInfo.RuleNo = GetLongField("ルールNo")
                   ' ルール名
                   ruleInfo.RuleName = GetStringField("ルール名")
                   ' 種別
                   ruleInfo.Classification = GetLongField("種別")
                   ' 指定時間
                   ruleInfo.SpecificationTime = GetStringField("指定時間")
                   ' メモ
                   ruleInfo.Memo = GetStringField("メモ")
                   ' 対象SQL
                   ruleInfo.ObjectSql = GetStringField("対象SQL")
                   ' 固定条件
                   ruleInfo.FixedConditions = GetStringField("固定条件")
                   ' アクションNO
                   ruleInfo.ActionNo = GetLongField("アクションNo")
                   ' Each row becomes a new RuleInfo carrying the eight fields copied above.
                   result.Add(ruleInfo)
               End While
               Return result
           Catch ex As Exception
               Logger.LogWrite("【GetFixedCondition】" & ex.Message, Logger.MessageType.Err, ex)
               ' A failed query returns an empty list after logging, so callers see the same
               ' result as when no rule matches.
               Return New List(Of RuleInfo)
           Finally
               ReaderClose()
           End Try
       End Function

       ''' <summary>
       ''' ルール条件取得
       ''' </summary>
       ''' <param name="ruleNo">ルールNo</param>
       ''' <returns>RuleInfo</returns>
       ''' <remarks></remarks>
       Public Function GetCondition(ByVal ruleNo As Long) As List(Of RuleInfo)
           Dim result As New List(Of RuleInfo)
           Dim sql As New StringBuilder
           sql.AppendLine("SELECT ")
           sql.AppendLine("  * ")
           sql.AppendLine("FROM ")
           sql.AppendLine("  ルールマスタ" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("WHERE  ")
           ' The rule is selected by its number, written unquoted from the Long.
           sql.AppendLine("  ルールNo = " & ruleNo.ToString)
           Try
               ExecuteReader(sql.ToString)
               While Read()
                   Dim ruleInfo As New RuleInfo
                   ' ルールNO
                   ruleInfo.RuleNo = GetLongField("ルールNo")

                   ' Unlike GetFixedCondition, only RuleNo is copied from each row; every other
                   ' RuleInfo field keeps its default. The list therefore mainly tells whether,
                   ' and how many, rows exist for the number.
                   result.Add(ruleInfo)
               End While
               Return result
           Catch ex As Exception
               Logger.LogWrite("【GetCondition】" & ex.Message, Logger.MessageType.Err, ex)
               ' Errors give an empty list, the same as no match.
               Return New List(Of RuleInfo)
           Finally
               ReaderClose()
           End Try
       End Function
#End Region

#Region "スケジュールマスタ"

#Region "取得処理"
       ''' <summary>
       ''' スケジュール取得
       ''' </summary>
       ''' <param name="sql">SQL</param>
       ''' <returns>ScheduleInfo</returns>
       ''' <remarks></remarks>
       Public Function GetSchedule(ByVal sql As String) As ScheduleInfo
           Dim sb As New StringBuilder
           Dim schedule As ScheduleInfo = Nothing

           sb.AppendLine("SELECT ")
           sb.AppendLine("  * ")
           sb.AppendLine("FROM ")
           sb.AppendLine("  スケジュールマスタ" & SystemProperty.SelectNumber & " ")
           sb.AppendLine("WHERE  ")
           ' The sql argument is the whole WHERE condition, inserted verbatim with no escaping, so
           ' callers must pass a complete condition such as 顧客番号 = 5 AND ルールNo = 2.
           sb.AppendLine("  " & sql & "  ")
           Try
               ExecuteReader(sb.ToString)
               ' Only the first matching row is read, and only its 対応日 is copied; the other
               ' ScheduleInfo fields stay at their defaults.
               If Read() Then
                   schedule = New ScheduleInfo
                   ' 対応日
                   schedule.CorrespondenceDay = GetStringField("対応日")
               End If

               ' schedule stays Nothing when no row matches, so a Nothing result means either no
               ' row or, from the Catch, a failure.
               Return schedule
           Catch ex As Exception
               Logger.LogWrite("【GetSchedule】" & ex.Message, Logger.MessageType.Err, ex)
               Return Nothing
           Finally
               ReaderClose()
           End Try
       End Function

       ''' <summary>
       ''' スケジュールチェック
       ''' </summary>
       ''' <param name="custNo">顧客No</param>
       ''' <param name="ruleNo">RuleNo</param>
       ''' <param name="reserveDay">予定日</param>
       ''' <returns>true：予定あり false：予定なし</returns>
       ''' <remarks></remarks>
       Public Function CheckSchedule(ByVal custNo As Long, ByVal ruleNo As Long, ByVal reserveDay As String) As Boolean
           Dim sb As New StringBuilder

           sb.AppendLine("SELECT ")
           sb.AppendLine("  * ")
           sb.AppendLine("FROM ")
           sb.AppendLine("  スケジュールマスタ" & SystemProperty.SelectNumber & " ")
           sb.AppendLine("WHERE  ")
           sb.AppendLine("  顧客番号 = " & custNo & " AND ")
           sb.AppendLine("  ルールNo = " & ruleNo & " AND ")
           ' Matches on customer, rule and scheduled day. reserveDay is compared as quoted text,
           ' so it must be in the same text form as the stored 予定日 to match.
           sb.AppendLine("  予定日 = '" & EscapeSql(reserveDay) & "'")
           Try
               ExecuteReader(sb.ToString)
               ' Existence check only: any matching row gives True, and its contents are never
               ' read.
               If Read() Then
                   Return True
               Else
                   Return False
               End If
           Catch ex As Exception
               Logger.LogWrite("【GetSchedule】" & ex.Message, Logger.MessageType.Err, ex)
               ' Plain Throw rethrows the original exception to the caller after logging.
               Throw
           Finally
               ReaderClose()
           End Try
       End Function

       ''' <summary>
       ''' スケジュールNo(MAX)取得
       ''' </summary>
       ''' <param name="custNo">顧客No</param>
       ''' <returns>新しいスケジュールNo</returns>
       ''' <remarks></remarks>
       Public Function GetMaxScheduleNo(ByVal custNo As Long) As Integer
           Dim sb As New StringBuilder
           sb.AppendLine("SELECT ")
           sb.AppendLine("  顧客番号, ")
           ' MAX within the single customer's group yields that customer's highest schedule
           ' number.
           sb.AppendLine("  MAX(スケジュールNo) AS 新スケジュールNo ")
           sb.AppendLine("FROM ")
           sb.AppendLine("  スケジュールマスタ" & SystemProperty.SelectNumber & " ")
           sb.AppendLine("WHERE  ")
           sb.AppendLine("  顧客番号 = " & custNo & " ")
           sb.AppendLine("GROUP BY ")
           sb.AppendLine("  顧客番号 ")

           Try
               ExecuteReader(sb.ToString)
               ' Because of GROUP BY, a customer with no schedules produces no group and so no
               ' row, which falls through to 1. Existing numbers 1, 2 and 5 give 6, so numbering
               ' continues from the highest and gaps are not reused.
               If Read() Then
                   Return GetIntegerField("新スケジュールNo") + 1
               Else
                   Return 1
               End If
           Catch ex As Exception
               Logger.LogWrite("【GetMaxScheduleNo】" & ex.Message, Logger.MessageType.Err, ex)
               Throw
           Finally
               ReaderClose()
           End Try
       End Function


       ''' <summary>
       ''' Runs a complete caller-supplied SELECT unchanged and maps each row to a CustInfo. The
       ''' result set must expose 顧客番号 and the six last-send-day columns, since each is fetched by
       ''' name.
       ''' </summary>
       Public Function ObjectSqlExec(ByVal sql As String) As List(Of CustInfo)
           Dim result As New List(Of CustInfo)

           Try
               ExecuteReader(sql)
               While Read()
                   Dim custInfo As New CustInfo
                   '顧客番号
                   custInfo.CustNo = GetLongField("顧客番号")
                   '最終帯送信日
                   custInfo.LastObiSendDay = GetStringField("最終帯送信日")
                   '最終図面送信日
                   custInfo.LastZumenSendDay = GetStringField("最終図面送信日")
                   '最終原紙送信日
                   custInfo.LastGenshiSendDay = GetStringField("最終原紙送信日")
                   '最終間取送信日
                   custInfo.LastMadoriSendDay = GetStringField("最終間取送信日")
                   '最終写真送信日
                   custInfo.LastPhotoSendDay = GetStringField("最終写真送信日")
                   '最終地図送信日
                   custInfo.LastMapSendDay = GetStringField("最終地図送信日")

                   ' Each row adds one CustInfo, so repeated customers in the result set give
                   ' repeated entries.
                   result.Add(custInfo)
               End While
               Return result
           Catch ex As Exception
               Logger.LogWrite("【ObjectSqlExec】" & ex.Message, Logger.MessageType.Err, ex)
               ' On any failure the error is logged and an empty list returned, indistinguishable
               ' from a query with no rows.
               Return New List(Of CustInfo)
           Finally
               ReaderClose()
           End Try
       End Function

#End Region

#Region "更新処理"

       ''' <summary>
       ''' スケジュールデータ作成
       ''' </summary>
       ''' <param name="scheduleInfo">スケジュール情報</param>
       ''' <remarks></remarks>
       Public Sub InsertSchedule(ByVal scheduleInfo As ScheduleInfo)
           Dim sql As New StringBuilder
           ' Ten column names are paired by position with the ten values below; keep both lists in
           ' the same order.
           sql.AppendLine("INSERT INTO スケジュールマスタ" & SystemProperty.SelectNumber & " (")
           sql.AppendLine(vbTab & "顧客番号,")
           sql.AppendLine("    ルールNo,")
           sql.AppendLine("    スケジュールNo,")
           sql.AppendLine("    スケジュール名,")
           sql.AppendLine("    予定日,")
           sql.AppendLine("    対応日,")
           sql.AppendLine("    指定時間,")
           sql.AppendLine("    アクションNo,")
           sql.AppendLine("    メモ,")
           sql.AppendLine("    送信物件番号")
           sql.AppendLine(") VALUES (")
           sql.AppendLine(vbTab & scheduleInfo.CustNo & ",")
           sql.AppendLine("  " & scheduleInfo.RuleNo & ",")
           ' ScheduleNo is stored as given; GetMaxScheduleNo computes the next number per customer
           ' for this column.
           sql.AppendLine("  " & scheduleInfo.ScheduleNo & ",")
           sql.AppendLine("  '" & EscapeSql(scheduleInfo.ScheduleName) & "',")
           sql.AppendLine("  '" & EscapeSql(scheduleInfo.ScheduledDay) & "',")
           sql.AppendLine("  '" & EscapeSql(scheduleInfo.CorrespondenceDay) & "',")
           sql.AppendLine(vbTab & "'" & EscapeSql(scheduleInfo.SpecificationTime) & "',")
           sql.AppendLine("  " & scheduleInfo.ActionNo & ",")
           sql.AppendLine("  '" & EscapeSql(scheduleInfo.Memo) & "',")
           ' Last value, so no trailing comma before the closing parenthesis.
           sql.AppendLine("  '" & EscapeSql(scheduleInfo.ContentsTransmittingHousing) & "'")
           sql.AppendLine(")")
           Try
               ExecuteNonQuery(sql.ToString)
           Catch ex As Exception
               Logger.LogWrite("【InsertSchedule】" & ex.Message, Logger.MessageType.Err, ex)
               Throw ex
           End Try
       End Sub

       ''' <summary>
       ''' スケジュールデータ更新
       ''' </summary>
       ''' <param name="scheduleInfo">スケジュール情報</param>
       ''' <remarks></remarks>
       Public Sub UpdateSchedule(ByVal scheduleInfo As ScheduleInfo, ByVal sql As String)
           Dim uSql As New StringBuilder
           ' Every column is overwritten from scheduleInfo, including the identifying 顧客番号, ルールNo
           ' and スケジュールNo.
           uSql.AppendLine("UPDATE スケジュールマスタ" & SystemProperty.SelectNumber & " SET")
           uSql.AppendLine(vbTab & "  顧客番号 = " & scheduleInfo.CustNo & ",")
           uSql.AppendLine("   ルールNo = " & scheduleInfo.RuleNo & ",")
           uSql.AppendLine("   スケジュールNo = " & scheduleInfo.ScheduleNo & ",")
           uSql.AppendLine("   スケジュール名 = '" & EscapeSql(scheduleInfo.ScheduleName) & "',")
           uSql.AppendLine("   予定日 = '" & EscapeSql(scheduleInfo.ScheduledDay) & "',")
           uSql.AppendLine("   対応日 = '" & EscapeSql(scheduleInfo.CorrespondenceDay) & "',")
           uSql.AppendLine(vbTab & "  指定時間 = '" & EscapeSql(scheduleInfo.SpecificationTime) & "',")
           uSql.AppendLine("   アクションNo = " & scheduleInfo.ActionNo & ",")
           uSql.AppendLine("   メモ = '" & EscapeSql(scheduleInfo.Memo) & "',")
           uSql.AppendLine("   送信物件番号 = '" & EscapeSql(scheduleInfo.ContentsTransmittingHousing) & "'")
           uSql.AppendLine("WHERE")
           ' The WHERE condition is the sql argument verbatim. Every row it matches receives the
           ' same ten values, key columns included.
           uSql.AppendLine("   " & sql)
           Try
               ExecuteNonQuery(uSql.ToString)
           Catch ex As Exception
               Logger.LogWrite("【UpdateSchedule]" & ex.Message, Logger.MessageType.Err, ex)
               Throw ex
           End Try
       End Sub

#End Region

#End Region

#Region "メール処理"
       ''' <summary>
       ''' 顧客マスタ情報取得(接頭辞付き)
       ''' </summary>
       ''' <param name="numbers">顧客Id(*で連結されている)</param>
       ''' <returns>顧客情報(DataTable)</returns>
       ''' <remarks></remarks>
       Public Function GetMailSendCustData(ByVal numbers As String) As DataTable
           Dim sql As New StringBuilder
           sql.AppendLine("SELECT")
           sql.AppendLine("  顧客番号, ")
           sql.AppendLine("  氏名, ")
           sql.AppendLine("  Email, ")
           sql.AppendLine("  Email2, ")
           sql.AppendLine("  Email3, ")
           sql.AppendLine("  携帯送信, ")
           sql.AppendLine("  携帯Email, ")
           sql.AppendLine("  会社_学校名, ")
           sql.AppendLine("  部署名, ")
           sql.AppendLine("  役職, ")
           sql.AppendLine("  担当者, ")
           sql.AppendLine("  Email送信, ")
           sql.AppendLine("  Email送信2, ")
           sql.AppendLine("  Email送信3, ")
           sql.AppendLine("  携帯Email2, ")
           sql.AppendLine("  携帯Email3, ")
           sql.AppendLine("  携帯送信2, ")
           sql.AppendLine("  携帯送信3")
           sql.AppendLine("FROM")
           sql.AppendLine("  顧客マスタ" & SystemProperty.SelectNumber & " ")
           sql.AppendLine("WHERE")
           ' WHERE is already appended above; the IN list follows only once every id parses. A
           ' Nothing argument compares equal to String.Empty in Visual Basic, so it also returns
           ' an empty table.
           Try
               ' No customer to look up gives an empty table.
               If numbers = String.Empty Then Return New DataTable
               ' Each comma-separated token is trimmed, parsed as a Long and printed back, so the
               ' IN list holds only integer text: " 12, 7" becomes 12,7. A token that is not an
               ' integer, including an empty one from a trailing comma, makes Long.Parse throw,
               ' and the method returns Nothing.
               Dim ids As New List(Of String)
               For Each token As String In numbers.Split(","c)
                   ids.Add(Long.Parse(token.Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
               Next
               sql.AppendLine("  顧客番号 IN (" & String.Join(",", ids) & ")")
               ' AdapterFill returns the matched customers as a DataTable with the eighteen
               ' selected columns.
               Return AdapterFill(sql.ToString)
           Catch ex As Exception
               Logger.LogWrite("GetMailSendCustData" & ex.Message, Logger.MessageType.Err, ex)
               ' Callers must tell Nothing, meaning failure, apart from an empty DataTable,
               ' meaning empty input.
               Return Nothing
           End Try
       End Function
#End Region

#End Region
   End Class
