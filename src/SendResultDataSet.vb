' Loads a send-result XML file into one shared DataSet and answers queries against it: a "Stock"
' table read only at its first row, and a "CustSendResultList" table with one row per customer.
' ReadXML must succeed before any getter is called, because every getter reads the shared set
' directly. Getters find customer rows by CustNo or by SendResultType and pair them with the first
' Stock row. They return either single field text or filled SendResultInfo and CustInfo objects.
' Most getters catch every exception and fall back to an empty string or Nothing, so callers see
' missing tables, columns or rows only as empty results.
Imports System.Data
Public Class SendResultDataSet

    'データセット
    Private Shared dsMailResult As DataSet

    ''' <summary>
    ''' SendResultList.xmlを読込む
    ''' </summary>
    ''' <param name="path">MailXMLファイルパス</param>
    ''' <returns>正常終了:True / 異常終了:false</returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function ReadXML(ByVal path As String) As Boolean
        ' The DataSet is replaced only when the file exists, so a missing file returns False and
        ' leaves the previously loaded data in place. The new set is assigned before ReadXml runs,
        ' so a read that throws leaves an empty or partly filled set behind, and later getters
        ' then return empty results.
        Try
            '対象ファイル存在チェック
            If System.IO.File.Exists(path) Then
                dsMailResult = New DataSet()
                dsMailResult.ReadXml(path)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 在庫情報取得
    ''' </summary>
    ''' <param name="fieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetStockFields(ByVal fieldName As String) As String
        ' Always reads row 0 of "Stock". A missing table, missing column, empty table or unloaded
        ' set all give an empty string, the same as a field holding empty text, so callers cannot
        ' tell these cases apart.
        Try
            GetStockFields = dsMailResult.Tables("Stock").Rows(0).Item(fieldName).ToString
        Catch ex As Exception
            GetStockFields = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 全顧客Noを取得します.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllCustNumber() As String
        ' Unlike the other getters this one has no Try, so calling it before a successful ReadXML,
        ' or without a "CustSendResultList" table, throws to the caller.
        Dim custNo As String = String.Empty
        For count As Integer = 0 To dsMailResult.Tables("CustSendResultList").Rows.Count - 1
            ' Rows whose SendResultType text is "1" (NotSend) are skipped, and every other value,
            ' including empty, is kept. Example: rows 7/"0", 8/"1" and 9/"3" build "7,9," before
            ' the trim.
            If dsMailResult.Tables("CustSendResultList").Rows(count).Item("SendResultType").ToString <> "1" Then
                custNo = custNo & dsMailResult.Tables("CustSendResultList").Rows(count).Item("CustNo").ToString & ","
            End If
        Next
        ' Drops the final comma, turning "12,15," into "12,15". With no row passing the filter
        ' the result is an empty string.
        If custNo.Length > 0 Then custNo = custNo.Substring(0, custNo.Length - 1)
        Return custNo
    End Function

    ''' <summary>
    ''' 在庫情報取得
    ''' </summary>
    ''' <param name="custId"></param>
    ''' <param name="fieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSendResultFields(ByVal custId As Long, ByVal fieldName As String) As String
        ' The filter compares CustNo against a quoted text literal, so custId 42 becomes "CustNo =
        ' '42'". Only the first matching row is read. No match makes getRows(0) throw, which is
        ' caught and turns into an empty string, as does an unknown fieldName.
        Try
            Dim getRows() As DataRow
            getRows = dsMailResult.Tables("CustSendResultList").Select("CustNo = '" & custId & "'")
            '2012-4-19にお客様の再送メール機能を追加「已成功地新加了客户的重新发送邮件功能」
            Return getRows(0)(fieldName).ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' 送信対象情報を取得
    ''' </summary>
    ''' <param name="custId">顧客No</param>
    ''' <returns>送信対象情報</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSendResultInfo(ByVal custId As Long) As SendResultInfo
        ' Copies one customer row plus the first "Stock" row into a new SendResultInfo. Any
        ' failure is caught and yields Nothing rather than a partly filled object: no row for
        ' custId (getRows(0) throws on an empty array), a missing column, or text that cannot
        ' convert to a Long property.
        Dim info As New SendResultInfo
        Try
            Dim getRows() As DataRow
            getRows = dsMailResult.Tables("CustSendResultList").Select("CustNo = '" & custId & "'")
            If getRows IsNot Nothing Then
                Dim typeStr as string
                typeStr = getRows(0).Item("SendResultType").ToString
                ' There is no Case Else, so a type code other than "0" to "3" leaves
                ' SendResultType at its default, Send.
                Select Case typeStr
                    Case "0"
                        info.SendResultType = SendResultInfo.DataType.Send
                    Case "1"
                        info.SendResultType = SendResultInfo.DataType.NotSend
                    Case "2"
                        info.SendResultType = SendResultInfo.DataType.ReSend
                    Case "3"
                        info.SendResultType = SendResultInfo.DataType.ChangeSend
                End Select
                info.CustNo = getRows(0).Item("CustNo").ToString
                info.CustCode = getRows(0).Item("CustCode").ToString
                info.CustName = getRows(0).Item("CustName").ToString
                ' HopeNum is a Long, so its text is converted implicitly. Empty or non-numeric
                ' text throws, and the whole call returns Nothing.
                info.HopeNum = getRows(0).Item("HopeNum").ToString
                info.Rank = getRows(0).Item("Rank").ToString
                ' Each flag is True only for the exact text "1"; "0", "true" or empty all give
                ' False.
                info.IsGuide = IIf(getRows(0).Item("IsGuide").ToString = "1", True, False)
                info.IsReSend = IIf(getRows(0).Item("IsReSend").ToString = "1", True, False)
                ' IIf evaluates both branches. Empty text then gives 0 and anything else is
                ' converted to Long, so "3" gives 3 while "abc" throws and the call returns
                ' Nothing.
                info.ChangeCount = IIf(getRows(0).Item("ChangeCount").ToString = "", 0, getRows(0).Item("ChangeCount").ToString)
                info.IsChangeFlag = IIf(getRows(0).Item("IsChangeFlag").ToString = "1", True, False)
                info.ObiDate = getRows(0).Item("ObiDate").ToString
                info.GenshiDate = getRows(0).Item("GenshiDate").ToString
                info.ZumenDate = getRows(0).Item("ZumenDate").ToString
                info.MadoriDate = getRows(0).Item("MadoriDate").ToString
                info.PhotoDate = getRows(0).Item("PhotoDate").ToString
                info.MapDate = getRows(0).Item("MapDate").ToString
                info.IsSyodan = IIf(getRows(0).Item("IsSyodan").ToString = "1", True, False)
                info.IsSeiyaku = IIf(getRows(0).Item("IsSeiyaku").ToString = "1", True, False)
                info.IsHeyadame = IIf(getRows(0).Item("IsHeyadame").ToString = "1", True, False)
                info.Employment = getRows(0).Item("Employment").ToString
                info.DepartmentName = getRows(0).Item("DepartmentName").ToString
                ' StockNo and StockClass receive the raw column value rather than its text and
                ' rely on implicit conversion to Long, so a DBNull or non-numeric value throws.
                info.StockNo = dsMailResult.Tables("Stock").Rows(0).Item("StockNo")
                info.StockClass = dsMailResult.Tables("Stock").Rows(0).Item("StockClass")
                info.StockName = dsMailResult.Tables("Stock").Rows(0).Item("StockName").ToString
                info.Address = dsMailResult.Tables("Stock").Rows(0).Item("Address").ToString
                info.Area = dsMailResult.Tables("Stock").Rows(0).Item("Area").ToString
                info.Price = dsMailResult.Tables("Stock").Rows(0).Item("Price").ToString
                info.Trader = dsMailResult.Tables("Stock").Rows(0).Item("Trader").ToString
                info.TraderTel = dsMailResult.Tables("Stock").Rows(0).Item("TraderTel").ToString
                info.Feature = dsMailResult.Tables("Stock").Rows(0).Item("Feature").ToString
                info.StockCode = dsMailResult.Tables("Stock").Rows(0).Item("StockCode").ToString
                info.Syougaku = dsMailResult.Tables("Stock").Rows(0).Item("Syougaku").ToString
                info.Chuugaku = dsMailResult.Tables("Stock").Rows(0).Item("Chuugaku").ToString
                info.JpDate = dsMailResult.Tables("Stock").Rows(0).Item("JpDate").ToString
                info.AdDate = dsMailResult.Tables("Stock").Rows(0).Item("AdDate").ToString
                info.OwnerName = dsMailResult.Tables("Stock").Rows(0).Item("OwnerName").ToString
                info.OwnerTel = dsMailResult.Tables("Stock").Rows(0).Item("OwnerTel").ToString
                '重要度の出力方法
                'リストＦＥＰ３３４(4)の「重要度」を出力する場合は、超過した分を「重要度：★４個」として出力する。
                Dim dobOne As Double = 0
                ' TryParse writes 0 on failure, so "4.5" gives 4.5 while empty or non-numeric text
                ' gives 0 without an error.
                Double.TryParse(dsMailResult.Tables("Stock").Rows(0).Item("Point").ToString, dobOne)
                info.Point = dobOne
                Return info
            End If
            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 未送信対象情報を取得
    ''' </summary>
    ''' <returns>送信対象情報</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNoSendResultInfo() As List(Of SendResultInfo)
        ' Builds one SendResultInfo per customer row whose SendResultType is "1", in table order,
        ' each paired with the same first Stock row. No matching rows give an empty list.
        Dim info As SendResultInfo
        Dim noSendInfo As List(Of SendResultInfo)
        noSendInfo = New List(Of SendResultInfo)

        Dim getRows() As DataRow
        ' The Select sits outside the Try, so an unloaded set or missing table throws to the
        ' caller instead of returning Nothing.
        getRows = dsMailResult.Tables("CustSendResultList").Select("SendResultType = '1'")

        ' A failure on any row discards the entries already built and returns Nothing, not a
        ' partial list.
        Try
            For Each custRow As DataRow In getRows
                info = New SendResultInfo
                ' Set directly instead of mapped from text, since the filter only admits the code
                ' "1". HopeNum is not read in this method, so it keeps its default 0.
                info.SendResultType = SendResultInfo.DataType.NotSend
                info.CustNo = custRow.Item("CustNo").ToString
                info.CustCode = custRow.Item("CustCode").ToString
                info.CustName = custRow.Item("CustName").ToString
                info.Rank = custRow.Item("Rank").ToString
                info.IsGuide = IIf(custRow.Item("IsGuide").ToString = "1", True, False)
                info.IsReSend = IIf(custRow.Item("IsReSend").ToString = "1", True, False)
                info.ChangeCount = IIf(custRow.Item("ChangeCount").ToString = "", 0, custRow.Item("ChangeCount").ToString)

                info.IsChangeFlag = IIf(custRow.Item("IsChangeFlag").ToString = "1", True, False)
                info.ObiDate = custRow.Item("ObiDate").ToString
                info.GenshiDate = custRow.Item("GenshiDate").ToString
                info.ZumenDate = custRow.Item("ZumenDate").ToString
                info.MadoriDate = custRow.Item("MadoriDate").ToString
                info.PhotoDate = custRow.Item("PhotoDate").ToString
                info.MapDate = custRow.Item("MapDate").ToString
                info.IsSyodan = IIf(custRow.Item("IsSyodan").ToString = "1", True, False)
                info.IsSeiyaku = IIf(custRow.Item("IsSeiyaku").ToString = "1", True, False)
                info.IsHeyadame = IIf(custRow.Item("IsHeyadame").ToString = "1", True, False)
                info.Employment = custRow.Item("Employment").ToString
                info.DepartmentName = custRow.Item("DepartmentName").ToString
                ' Stock values are reread from row 0 for each customer, so every element of the
                ' list carries identical stock fields.
                info.StockNo = dsMailResult.Tables("Stock").Rows(0).Item("StockNo")
                info.StockClass = dsMailResult.Tables("Stock").Rows(0).Item("StockClass")
                info.StockName = dsMailResult.Tables("Stock").Rows(0).Item("StockName").ToString
                info.Address = dsMailResult.Tables("Stock").Rows(0).Item("Address").ToString
                info.Area = dsMailResult.Tables("Stock").Rows(0).Item("Area").ToString
                info.Price = dsMailResult.Tables("Stock").Rows(0).Item("Price").ToString
                info.Trader = dsMailResult.Tables("Stock").Rows(0).Item("Trader").ToString
                info.TraderTel = dsMailResult.Tables("Stock").Rows(0).Item("TraderTel").ToString
                info.Feature = dsMailResult.Tables("Stock").Rows(0).Item("Feature").ToString
                info.StockCode = dsMailResult.Tables("Stock").Rows(0).Item("StockCode").ToString
                info.Syougaku = dsMailResult.Tables("Stock").Rows(0).Item("Syougaku").ToString
                info.Chuugaku = dsMailResult.Tables("Stock").Rows(0).Item("Chuugaku").ToString
                info.JpDate = dsMailResult.Tables("Stock").Rows(0).Item("JpDate").ToString
                info.AdDate = dsMailResult.Tables("Stock").Rows(0).Item("AdDate").ToString
                info.OwnerName = dsMailResult.Tables("Stock").Rows(0).Item("OwnerName").ToString
                info.OwnerTel = dsMailResult.Tables("Stock").Rows(0).Item("OwnerTel").ToString
                '重要度の出力方法
                'リストＦＥＰ３３４(4)の「重要度」を出力する場合は、超過した分を「重要度：★４個」として出力する。
                Dim dobOne As Double = 0
                Double.TryParse(dsMailResult.Tables("Stock").Rows(0).Item("Point").ToString, dobOne)
                info.Point = dobOne

                noSendInfo.Add(info)
            Next
            Return noSendInfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 顧客情報を取得
    ''' </summary>
    ''' <param name="custId">顧客No</param>
    ''' <returns>送信対象情報</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCustInfo(ByVal custId As Long) As CustInfo
        ' Builds a CustInfo for one customer and stamps today's date, as yyyy/MM/dd, on each
        ' send-day field whose date column in the row is non-empty. A missing row or column
        ' returns Nothing.
        Dim info As New CustInfo
        Try
            Dim getRows() As DataRow
            getRows = dsMailResult.Tables("CustSendResultList").Select("CustNo = '" & custId & "'")

            info.CustNo = getRows(0).Item("CustNo").ToString
            info.ReceptionHistory = getRows(0).Item("CustHistory").ToString
            ' A non-empty ObiDate takes priority: only LastObiSendDay is set and the other five
            ' date columns are ignored. Example: ObiDate and MapDate both filled set only
            ' LastObiSendDay, while ObiDate empty with MapDate and PhotoDate filled sets
            ' LastMapSendDay and LastPhotoSendDay.
            If getRows(0).Item("ObiDate").ToString <> String.Empty Then
                ' The stamped value is the current local date, not the date text held in the row.
                info.LastObiSendDay = Format(Now, "yyyy/MM/dd")
            Else
                If getRows(0).Item("GenshiDate").ToString <> String.Empty Then
                    info.LastGenshiSendDay = Format(Now, "yyyy/MM/dd")
                End If
                If getRows(0).Item("ZumenDate").ToString <> String.Empty Then
                    info.LastZumenSendDay = Format(Now, "yyyy/MM/dd")
                End If
                If getRows(0).Item("MadoriDate").ToString <> String.Empty Then
                    info.LastMadoriSendDay = Format(Now, "yyyy/MM/dd")
                End If
                If getRows(0).Item("PhotoDate").ToString <> String.Empty Then
                    info.LastPhotoSendDay = Format(Now, "yyyy/MM/dd")
                End If
                If getRows(0).Item("MapDate").ToString <> String.Empty Then
                    info.LastMapSendDay = Format(Now, "yyyy/MM/dd")
                End If
            End If
            Return info
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
