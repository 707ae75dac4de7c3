Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Jobs 5 and 6: the result window, and the log database entry it writes when it opens.</summary>
Public Class ResultWindowTests

    ''' <summary>
    ''' Builds a MailInfo that carries only the customer number, name, status and result text these
    ''' tests set; a Nothing result is how an unsent entry is given below.
    ''' </summary>
    Private Shared Function Info(ByVal no As Integer, ByVal name As String, ByVal status As MailInfo.SendStatus, ByVal result As String) As MailInfo
        Return New MailInfo With {.CustNo = no, .CustName = name, .Status = status, .SendResult = result}
    End Function

    ''' <summary>
    ''' Searches the whole control tree (searchAllChildren True), and Single throws unless exactly
    ''' one control has that name, so a renamed or duplicated control fails the test instead of
    ''' being picked by mistake.
    ''' </summary>
    Private Shared Function Control(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub ListsEveryLineColouredAndFiltersThemAndLogsTheFailedAndUnsentOnClose()
        Using app As New AppFolder()
            ' SystemProperty is shared state, so each test sets it again; UniqueName R is the user
            ' expected in the logged row, and CallFormNumber 1 selects the bulk-send action name
            ' asserted at the end.
            SystemProperty.AppPath = app.Path
            SystemProperty.CallFormNumber = 1
            SystemProperty.UniqueName = "R"
            SharedMailParameter.AddPCSendList(Info(1, "山田 太郎", MailInfo.SendStatus.OK, "[PC] 顧客番号1 山田 太郎様：メール送信完了"))
            SharedMailParameter.AddPCSendList(Info(2, "鈴木 一郎", MailInfo.SendStatus.NG, "[PC] 顧客番号2 鈴木 一郎様：メール送信失敗"))
            ' Status None with no result text: the window must write the unsent line for customer
            ' 3 itself, as the assert on lines(3) checks.
            SharedMailParameter.AddPCSendList(Info(3, "佐藤 花子", MailInfo.SendStatus.None, Nothing))
            SharedMailParameter.AddMobileSendList(Info(4, "田中 次郎", MailInfo.SendStatus.OK, "[携帯] 顧客番号4 田中 次郎様：メール送信完了"))

            ' The header ends in CRLF, and the box text is split on LF only, so lines may keep a
            ' trailing CR; this is why the asserts Trim.
            Using form As New frmSendMailResult("送信処理が終了しました。" & vbCrLf)
                form.Show()
                Dim box = Control(Of RichTextBox)(form, "rtbResult")
                Dim lines = box.Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                ' Header plus four customer lines: the three PC entries, then the one mobile
                ' entry.
                Assert.Equal(5, lines.Length)
                Assert.Equal("送信処理が終了しました。", lines(0).Trim())
                Assert.EndsWith("[PC] 顧客番号3 佐藤 花子様：未送信", lines(3).Trim())
                ' Selects the first occurrence of the word at or after position at and reads its
                ' colour; starting at customer 4's number reaches the mobile line's success text
                ' instead of customer 1's.
                Dim colour = Function(word As String, at As Integer) As Color
                                 box.Select(box.Text.IndexOf(word, at), word.Length)
                                 Return box.SelectionColor
                             End Function
                Assert.Equal(Color.Blue.ToArgb(), colour("メール送信完了", 0).ToArgb())
                Assert.Equal(Color.Blue.ToArgb(), colour("メール送信完了", box.Text.IndexOf("顧客番号4")).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), colour("メール送信失敗", 0).ToArgb())
                Assert.Equal(Color.Green.ToArgb(), colour("未送信", 0).ToArgb())

                ' Each radio button refilters the same box: OK keeps customers 1 and 4 from both
                ' lists, NG keeps only 2, None keeps only 3, and All restores all five lines; the
                ' single-digit regex is enough for numbers 1 to 4.
                Control(Of RadioButton)(form, "rbnOK").Checked = True
                Assert.Equal({"顧客番号1", "顧客番号4"}, Regex.Matches(box.Text, "顧客番号\d").Cast(Of Match).Select(Function(m) m.Value))
                Control(Of RadioButton)(form, "rbnNG").Checked = True
                Assert.Equal({"顧客番号2"}, Regex.Matches(box.Text, "顧客番号\d").Cast(Of Match).Select(Function(m) m.Value))
                Control(Of RadioButton)(form, "rbnNone").Checked = True
                Assert.Equal({"顧客番号3"}, Regex.Matches(box.Text, "顧客番号\d").Cast(Of Match).Select(Function(m) m.Value))
                Control(Of RadioButton)(form, "rbnAll").Checked = True
                Assert.Equal(5, box.Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)

                form.Close()
            End Using
            ' Lets Mono take the closed window off the display, where it would cover the next test's windows.
            Application.DoEvents()
            ' Titles lists visible X windows, so the result window must be gone from the display
            ' once closed.
            Assert.DoesNotContain("送信結果", Titles().Values)
            ' The file log holds only the failed and unsent lines; a success line must not appear.
            Dim logged = app.ReadShiftJis("EachSender_SendMailResult.log")
            Assert.Contains("顧客番号2 鈴木 一郎様：メール送信失敗", logged)
            Assert.Contains("顧客番号3 佐藤 花子様：未送信", logged)
            Assert.DoesNotContain("メール送信完了", logged)
            ' Both counts are 1: the PC list has three entries but only one with status OK, and
            ' the mobile list has one OK entry.
            Assert.Equal("R|一括メール送信(自動)|[PC送信人数]1人[携帯送信人数]1人", app.Sql(app.LogDb, "SELECT [User], [Action], Func03 FROM LogData;"))
        End Using
    End Sub

    <Fact>
    Public Sub LogEntryNamesTheStockActionAndIsSkippedWithoutThisMonthsFile()
        ' withLogDb False leaves no log database, so DreamLogWrite returns False and, as the empty
        ' DayLog shows, says nothing about the skip.
        Using app As New AppFolder(withLogDb:=False)
            SystemProperty.AppPath = app.Path
            SystemProperty.UniqueName = "R"
            ' Form number 0 selects the stock action name and the 物件マスタ and 顧客マッチング fields in the
            ' logged row, unlike form 1 above.
            SystemProperty.CallFormNumber = 0
            ' The stock number 700 read from this file is what appears as 物件No-700 in Func04.
            app.Write("result.xml", DataSet(SendResult(1, 0, ""), Stock(700, 3)))
            Assert.True(SendResultDataSet.ReadXML(IO.Path.Combine(app.Path, "result.xml")))
            Assert.False(DBdreamLog.DreamLogWrite("x"))
            Assert.Equal("", app.DayLog())

            ' With the database present, the same call succeeds and puts its argument x into
            ' Func03.
            app.CreateLogDb()
            Assert.True(DBdreamLog.DreamLogWrite("x"))
            Assert.Equal("R|賃料変更画像送信(自動)|物件マスタ|顧客マッチング|x|物件No-700",
                         app.Sql(app.LogDb, "SELECT [User], [Action], Func01, Func02, Func03, Func04 FROM LogData;"))
        End Using
    End Sub
End Class
