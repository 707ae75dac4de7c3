''' <summary>Job 1: bulk mail (CallFormNumber not 0), started as the calling program starts it.</summary>
Public Class BulkMailTests

    <Fact>
    Public Sub MailsEachCustomerOnceAtAllAddressesAndRecordsEverySend()
        Using app As New AppFolder(), smtp As New SmtpSink()
            app.Write("案内.txt", "資料")
            ' Customer 1 has two addresses in the PC list, which make one customer. The attachment
            ' text joins two paths with "<>", and the second path does not exist.
            app.Write("TPCSendMailList.xml", DataSet(
                MailInfoTable(smtp.Port, "[[ %顧客名% ]]様へのご案内", "[[ %顧客名(姓)% ]]様 担当[[ %担当者% ]] ｺﾞｱﾝﾅｲ",
                         attachments:=IO.Path.Combine(app.Path, "案内.txt") & "<>" & "/no/such/file.pdf", notification:="1"),
                Customer(1, "山田 太郎", "taro@example.com"), Customer(1, "山田 太郎", "taro@example.net"),
                Customer(2, "ﾔﾏﾓﾄ ﾊﾅｺ", "hanako@example.com")))
            ' Customer 1 is also in the mobile list, so it is mailed from both lists. This list
            ' keeps the default notification "0".
            app.Write("TMobileSendMailList.xml", DataSet(
                MailInfoTable(smtp.Port, "携帯", "[[ %顧客名% ]]様"),
                Customer(1, "山田 太郎", "taro@example.jp"), Customer(3, "佐藤 次郎", "jiro@example.jp")))
            app.Sql("db/C7ProDB.mdb", "INSERT INTO 顧客マスタ (顧客番号, 接客履歴) VALUES (1, '前回'), (2, ''), (3, '');")

            Dim p = app.Start("1", "T", "num:", "0")
            Dim result As String = WaitWindow("送信結果")
            Assert.NotNull(result)

            ' Four messages are sent: one to customer 1 at both PC addresses, one to customer 2,
            ' and one each to customers 1 and 3 from the mobile list.
            Assert.Equal(4, smtp.Count)
            Dim rcpts As String() = Nothing
            Dim taro = smtp.MessageTo("taro@example.com", rcpts)
            Assert.Equal({"taro@example.com", "taro@example.net"}, rcpts)
            Assert.Equal("山田 太郎様へのご案内", taro.Subject)
            ' 顧客名(姓) gives the part of the name before the space, and 担当者 gives the default
            ' PersonCharge 鈴木. The half-width ｺﾞｱﾝﾅｲ comes out as full-width ゴアンナイ.
            Assert.Equal("山田様 担当鈴木 ゴアンナイ", taro.TextBody.Trim())
            ' The path that does not exist is left out, and the mail is still sent with the one
            ' file.
            Assert.Equal("案内.txt", taro.Attachments.Single().ContentDisposition.FileName)
            Dim receipt = MimeKit.MailboxAddress.Parse(taro.Headers("Disposition-Notification-To"))
            Assert.Equal("サンプル不動産", receipt.Name)
            Assert.Equal("sales@example.com", receipt.Address)
            Dim hanako = smtp.MessageTo("hanako@example.com")
            ' The half-width name is widened, and " 様" is added to the display name.
            Assert.Equal("ヤマモト ハナコ 様", CType(hanako.To.Single(), MimeKit.MailboxAddress).Name)
            Assert.Equal("ヤマモト ハナコ様へのご案内", hanako.Subject)
            Dim jiro = smtp.MessageTo("jiro@example.jp")
            Assert.Equal("佐藤 次郎様", jiro.TextBody.Trim())
            Assert.Null(jiro.Headers("Disposition-Notification-To"))

            Assert.Equal(4, Directory.GetFiles(IO.Path.Combine(app.Path, "mail", "送信済フォルダ"), "{*}.eml").Length)
            ' Customer 1 has one row for each of the two lists it was mailed from.
            Assert.Equal({"1", "1", "2", "3"}, app.Rows("db/C7ProMailDB.mdb", "SELECT 顧客番号 FROM メールフォルダ ORDER BY 顧客番号;"))
            Dim custs = app.Rows("db/C7ProDB.mdb", "SELECT 顧客番号, replace(接客履歴, char(13), ''), 最終メール送信日 FROM 顧客マスタ ORDER BY 1;")
            Dim stamp As String = " 一括メール送信(自動)"
            ' The new history line goes ahead of 前回. Because that history holds a newline, sqlite3
            ' prints the row over two lines, so custs(0) and custs(1) are joined again here.
            Assert.Matches("^1\|\d\d/\d\d/\d\d \d\d:\d\d" & Regex.Escape(stamp) & "\n前回\|" & AppFolder.Today & "$", custs(0) & ControlChars.Lf & custs(1))
            Assert.False(app.Exists("TPCSendMailList.xml") OrElse app.Exists("TMobileSendMailList.xml"))
            ' Each list counts two people, though the PC list has three rows.
            Assert.Equal("T|一括メール送信(自動)|[PC送信人数]2人[携帯送信人数]2人",
                         app.Sql(app.LogDb, "SELECT [User], [Action], Func03 FROM LogData;"))

            CloseWindow(result)
            WaitExit(p)
        End Using
    End Sub

    <Fact>
    Public Sub PopLoginFirstWithNoPop3ServerFailsEachMailAndRecordsNothing()
        Using app As New AppFolder(), smtp As New SmtpSink()
            app.Write("TPCSendMailList.xml", DataSet(
                MailInfoTable(smtp.Port, auth:=3, popPort:=SmtpSink.ClosedPort()),
                Customer(1, "山田 太郎", "taro@example.com"), Customer(2, "鈴木 一郎", "ichiro@example.com")))
            app.Sql("db/C7ProDB.mdb", "INSERT INTO 顧客マスタ (顧客番号, 接客履歴) VALUES (1, ''), (2, '');")

            Dim p = app.Start("1", "T", "num:", "0")
            Dim result As String = WaitWindow("送信結果")
            Assert.NotNull(result)
            Assert.Equal(0, smtp.Count)
            ' No send succeeded, so the mail folder is not even created.
            Assert.False(Directory.Exists(IO.Path.Combine(app.Path, "mail")))
            Assert.Equal("0", app.Sql("db/C7ProMailDB.mdb", "SELECT count(*) FROM メールフォルダ;"))
            Assert.Equal("0", app.Sql("db/C7ProDB.mdb", "SELECT count(*) FROM 顧客マスタ WHERE 接客履歴 <> '';"))

            CloseWindow(result)
            WaitExit(p)
            ' The result log is read only after the process has exited.
            Dim failed = app.ReadShiftJis("EachSender_SendMailResult.log")
            Assert.Contains("顧客番号1 山田 太郎様：メール送信失敗", failed)
            Assert.Contains("顧客番号2 鈴木 一郎様：メール送信失敗", failed)
        End Using
    End Sub
End Class
