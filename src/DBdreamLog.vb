' Appends one audit row to a password-protected Jet database that lives in the application's log
' folder. Each month has its own file, and the file name ends in the current year and month. If
' that month's file does not exist, nothing is written and the method returns False.
' SystemProperty.CallFormNumber chooses between a send-history row and a bulk-mail row. The user
' name and caller text are bound as positional OleDb parameters, and the connection is closed on
' every exit.
Imports System.Data.OleDb
Imports System.IO.File

Public Class DBdreamLog

    Public Shared Function DreamLogWrite(ByVal arg As String) As Boolean

        Dim myConnection As New OleDbConnection()

        Dim strDBPath As String

        Dim strPassWord As String = "<DB_PASSWORD>"

        ' The application path goes through Utils.AddBackslashEndsWith with "\" before the log
        ' subfolder and the fixed file prefix are appended.
        strDBPath = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & "log\C_2000-"

        Try
            ' "yyyyMM" yields a six-digit suffix (four-digit year, two-digit month), so rows for a
            ' new month go to a different file.
            strDBPath = strDBPath & Format(Now, "yyyyMM") & ".log"

            ' The file is never created here, so a missing monthly file silently skips logging.
            If Not Exists(strDBPath) Then
                Return False
            End If

            ' Jet 4.0 opens the file as an Access database despite its ".log" extension, using the
            ' database password set above.
            Dim strConnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;"
            strConnect = strConnect & "Data Source=" & strDBPath & ";"
            strConnect = strConnect & "Jet OLEDB:Database Password=" & strPassWord

            myConnection.ConnectionString = strConnect
            myConnection.Open()

            Dim StrInsert As String
            Dim logtype As Integer
            Dim logaction As String
            Dim stock As String
            Dim paramValues As String()
            ' Zero selects the send-history shape; every other value selects the bulk-mail shape.
            If SystemProperty.CallFormNumber = 0 Then
                '送信履歴
                logtype = SendResultDataSet.GetStockFields("ActionLogType")
                logaction = String.Empty
                ' A log type outside 0–3 leaves Action empty, but the row is still inserted.
                Select Case logtype
                    Case 0
                        logaction = "帯送信(自動)"
                    Case 1
                        logaction = "画像送信(自動)"
                    Case 2
                        logaction = "賃料変更帯送信(自動)"
                    Case 3
                        logaction = "賃料変更画像送信(自動)"
                End Select

                stock = "物件No-" & SendResultDataSet.GetStockFields("StockNo")
                ' OleDb binds "?" by position, so paramValues must follow placeholder order:
                ' UniqueName fills User, arg fills Func03, stock fills Func04.
                StrInsert = "INSERT INTO LogData ([Date], [User], [Action], " & _
                     "[Func01], [Func02], [Func03], [Func04], [Func05], [Func06], " & _
                     "[Func07], [Func08], [Func09], [Func10]) " & _
                     "VALUES ('" & Format(Now, "yy/MM/dd HH:mm:ss") & "', " & _
                     "?, '" & logaction & "', '物件マスタ', '顧客マッチング', " & _
                     "?, ?, '', '', '', '', '', '')"
                paramValues = New String() {SystemProperty.UniqueName, arg, stock}

            Else
                '一括メール処理
                StrInsert = "INSERT INTO LogData ([Date], [User], [Action], " & _
                      "[Func01], [Func02], [Func03], [Func04], [Func05], [Func06], " & _
                      "[Func07], [Func08], [Func09], [Func10]) " & _
                      "VALUES ('" & Format(Now, "yy/MM/dd HH:mm:ss") & "', " & _
                      "?, '一括メール送信(自動)', '顧客カルテ', '顧客情報検索', " & _
                      "?, '', '', '', '', '', '', '')"
                ' Only two placeholders here: User and Func03.
                paramValues = New String() {SystemProperty.UniqueName, arg}
            End If

            Dim AddCommand As New OleDbCommand(StrInsert, myConnection)

            Using AddCommand
                For Each paramValue As String In paramValues
                    ' Nothing values are bound as empty strings.
                    AddCommand.Parameters.AddWithValue("?", If(paramValue, String.Empty))
                Next
                Dim result As Integer = AddCommand.ExecuteNonQuery()
                ' True only when the insert reports at least one affected row.
                If result > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using

        Catch Excp As Exception
            ' Errors are logged and swallowed, so callers see only False.
            Logger.LogWrite("【DreamLogWrite】" & Excp.Message, Logger.MessageType.Err, Excp)

            Return False
        Finally
            ' Finally also runs after the early False return and the Returns inside Using, so the
            ' connection is released on every path.
            If Not myConnection Is Nothing Then
                myConnection.Close()
                myConnection.Dispose()
                myConnection = Nothing
            End If
        End Try
    End Function
End Class
