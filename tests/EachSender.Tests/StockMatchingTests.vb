''' <summary>Jobs 2 and 3: stock matching (CallFormNumber 0), with and without rule schedules.</summary>
Public Class StockMatchingTests

    ''' <summary>
    ''' Customer 10 enables its first and third PC addresses and two mobile addresses, but the
    ''' second mobile address is a blank; customer 14 enables only a blank and an empty address;
    ''' customers 11 and 12 already have rank Z sent rows for stock 500 with 賃料 '1'.
    ''' </summary>
    Private Const Customers As String =
        "INSERT INTO 顧客マスタ (顧客番号, 氏名, Email, Email送信, Email2, Email送信2, Email3, Email送信3, 携帯Email, 携帯送信, 携帯Email2, 携帯送信2, 接客履歴) VALUES " &
        "(10, '山田 太郎', 'a@example.com', 1, 'b@example.com', 0, 'c@example.com', 1, 'm@example.jp', 1, ' ', 1, '前回'), " &
        "(11, '鈴木 一郎', 'ichiro@example.com', 1, NULL, 0, NULL, 0, NULL, 0, NULL, 0, ''), " &
        "(12, '佐藤 花子', 'hanako@example.com', 1, NULL, 0, NULL, 0, NULL, 0, NULL, 0, ''), " &
        "(13, '田中 次郎', 'jiro@example.com', 1, NULL, 0, NULL, 0, NULL, 0, NULL, 0, ''), " &
        "(14, '無効 宛先', 'x@example.com', 0, ' ', 1, NULL, 0, '', 1, NULL, 0, '');" &
        "INSERT INTO 送信済みリスト (顧客番号, 物件番号, ランク, 賃料) VALUES (11, 500, 'Z', '1'), (12, 500, 'Z', '1');"

    ''' <summary>Rules on 最終帯送信日 in four units and one on 最終図面送信日 for all; rule 1 starts scenario 100 of two live steps.</summary>
    Private Const Rules As String =
        "INSERT INTO ルールマスタ VALUES (1, '帯フォロー', 2, '10:00', 'フォロー', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 = 10', '最終帯送信日 ==> 3 日後', 7), " &
        "(2, '週', 2, '', '', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 = 10', '最終帯送信日 ==> 2 週間後', 7), " &
        "(3, '月', 2, '', '', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 = 10', '最終帯送信日 ==> 1 ヶ月後', 7), " &
        "(4, '年', 2, '', '', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 = 10', '最終帯送信日 ==> 1 年後', 7), " &
        "(5, '図面', 2, '', '', 'SELECT * FROM 顧客マスタ WHERE 1 = 1', '最終図面送信日 ==> 1 日後', 7);" &
        "INSERT INTO ルールシナリオ VALUES (1, 100, 0);" &
        "INSERT INTO シナリオマスタ VALUES (100, 'ご案内', 1, 0, 0, 0);" &
        "INSERT INTO ステップマスタ VALUES (100, 1, 1, 0, 10, 0), (100, 2, 2, 1, 9, 0), (100, 3, 1, 0, 9, 1);"

    ''' <summary>Writes the three list files; types: 10 send, 11 resend, 12 price change, 13 not sent, 14 send.</summary>
    Private Shared Sub WriteLists(ByVal app As AppFolder, ByVal smtp As SmtpSink)
        ' The second SendResult argument is the send type per customer (0, 2, 3, 1, 0); the dates
        ' given feed the date columns and sent rows checked later.
        app.Write("SSendResultList.xml", DataSet(
            SendResult(10, 0, "帯送信(自動) 物件No-500", obiDate:="2026/12/01"),
            SendResult(11, 2, "図面送信(自動) 物件No-500", zumenDate:="2026/12/02"),
            SendResult(12, 3, "賃料変更帯送信(自動) 物件No-500", obiDate:="2026/12/03", changeCount:="2", changeFlag:="1"),
            SendResult(13, 1, ""), SendResult(14, 0, "帯送信(自動) 物件No-500", obiDate:="2026/12/01"),
            Stock(500, 2)))
        ' CustMailList is not read in this mode: the addresses come from 顧客マスタ.
        app.Write("SPCSendMailList.xml", DataSet(MailInfoTable(smtp.Port, "物件のご案内", "[[ %顧客名% ]]様"), Customer(99, "x", "nobody@example.com")))
        ' The mobile list has no Customer table, since the addresses come from 顧客マスタ.
        app.Write("SMobileSendMailList.xml", DataSet(MailInfoTable(smtp.Port, "携帯版", "[[ %顧客名% ]]様")))
    End Sub

    ''' <summary>
    ''' Starts EachSender, waits up to 60 seconds for the result window, closes it the way its close
    ''' box would, and then waits for the process to end.
    ''' </summary>
    Private Shared Sub Run(ByVal app As AppFolder, ByVal ParamArray args() As String)
        Dim p = app.Start(args)
        Dim result As String = WaitWindow("送信結果")
        Assert.NotNull(result)
        CloseWindow(result)
        WaitExit(p)
    End Sub

    <Fact>
    Public Sub MailsEnabledAddressesOfMatchedCustomersAndRecordsEachResult()
        Using app As New AppFolder(), smtp As New SmtpSink()
            app.Sql("db/C7ProDB.mdb", Customers & Rules)
            WriteLists(app, smtp)
            ' Form 0, prefix S to match the list files, an empty division, and a last argument of
            ' 0, under which no schedules are written.
            Run(app, "0", "S", "num:", "0", "0")

            Dim rcpts As String() = Nothing
            ' Four messages: customer 10's PC and mobile mail, plus 11 and 12. Customer 13 is the
            ' not-sent type, and 14 has no usable enabled address.
            Assert.Equal(4, smtp.Count)
            Assert.Equal("物件のご案内", smtp.MessageTo("a@example.com", rcpts).Subject)
            ' Customer 10's PC mail is one envelope to the two addresses flagged 1; the address
            ' flagged 0 is left out.
            Assert.Equal({"a@example.com", "c@example.com"}, rcpts)
            ' The mobile mail is a separate envelope to the first mobile address only; the second
            ' is a single space even though it is flagged.
            Assert.Equal({"m@example.jp"}, If(smtp.MessageTo("m@example.jp", rcpts) IsNot Nothing, rcpts, Nothing))
            Assert.NotNull(smtp.MessageTo("ichiro@example.com"))
            Assert.NotNull(smtp.MessageTo("hanako@example.com"))
            Assert.Null(smtp.MessageTo("jiro@example.com"))
            Assert.Null(smtp.MessageTo("x@example.com"))

            ' The substr takes the 接客履歴 text from character 16 up to the first CR; types 0 and 3
            ' stamp 最終帯送信日, type 2 stamps 最終図面送信日, and 13 and 14 get neither.
            Dim t As String = AppFolder.Today
            Assert.Equal({"10|帯送信(自動) 物件No-500|" & t & "||", "11|図面送信(自動) 物件No-500||" & t & "|",
                          "12|賃料変更帯送信(自動) 物件No-500|" & t & "||", "13||||", "14||||"},
                         app.Rows("db/C7ProDB.mdb", "SELECT 顧客番号, substr(接客履歴, 16, instr(接客履歴, char(13)) - 16), 最終帯送信日, 最終図面送信日, 最終メール送信日 FROM 顧客マスタ ORDER BY 1;"))
            ' Rows for 11 and 12 already existed at rank Z and now read A; 10 and 13 are added, 14
            ' is not, and 12 takes the count and flag from its list entry.
            Assert.Equal({"10|500|A|2026/12/01||0|0", "11|500|A||2026/12/02|0|0", "12|500|A|2026/12/03||2|1", "13|500|A|||0|0"},
                         app.Rows("db/C7ProDB.mdb", "SELECT 顧客番号, 物件番号, ランク, 帯送信, 図面送信, 賃料変更送信回数, 賃料変更Flg FROM 送信済みリスト ORDER BY 1;"))
            ' Rules exist, but a schedule argument of 0 writes no schedule rows.
            Assert.Equal("0", app.Sql("db/C7ProDB.mdb", "SELECT count(*) FROM スケジュールマスタ;"))
            ' One mail folder row per message sent.
            Assert.Equal(4, app.Rows("db/C7ProMailDB.mdb", "SELECT GOID FROM メールフォルダ;").Length)
            Assert.False(app.Exists("SSendResultList.xml") OrElse app.Exists("SPCSendMailList.xml") OrElse app.Exists("SMobileSendMailList.xml"))
            ' The logged action is the price-change one, with the stock number taken from the
            ' list's stock.
            Assert.Equal("賃料変更帯送信(自動)|物件マスタ|顧客マッチング|物件No-500",
                         app.Sql(app.LogDb, "SELECT [Action], Func01, Func02, Func04 FROM LogData;"))
        End Using
    End Sub

    <Fact>
    Public Sub RulesOnTheSentFieldGiveOneScheduleADateAndRegisterTheStepMail()
        Using app As New AppFolder(), smtp As New SmtpSink()
            app.Sql("db/C7ProDB.mdb", Customers & Rules)
            WriteLists(app, smtp)
            ' The lists are written again and the run repeated; the rows below still show one
            ' schedule per rule for customer 10, so the second run adds no duplicates.
            Run(app, "0", "S", "num:", "0", "1")
            WriteLists(app, smtp)
            Run(app, "0", "S", "num:", "0", "1")

            Dim today As Date = Date.Today
            Dim d = Function(x As Date) x.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
            ' Due dates are today plus 3 days, 2 weeks, 1 month and 1 year, as each rule's
            ' condition says; only rule 1 sets a time, and each row names stock 500.
            Assert.Equal({"1|1|" & d(today.AddDays(3)) & "|10:00|500", "2|2|" & d(today.AddDays(14)) & "||500",
                          "3|3|" & d(today.AddMonths(1)) & "||500", "4|4|" & d(today.AddYears(1)) & "||500"},
                         app.Rows("db/C7ProDB.mdb", "SELECT ルールNo, スケジュールNo, 予定日, 指定時間, 送信物件番号 FROM スケジュールマスタ WHERE 顧客番号 = 10 ORDER BY 1;"))
            ' Rule 5 selects every customer, yet only one customer other than 10 gets a row, due
            ' one day ahead.
            Assert.Equal({"5|1|" & d(today.AddDays(1))},
                         app.Rows("db/C7ProDB.mdb", "SELECT ルールNo, スケジュールNo, 予定日 FROM スケジュールマスタ WHERE 顧客番号 <> 10;"))
            Dim start As Date = today.AddDays(3)
            Assert.Equal("1|100|" & d(start) & "|1|1|0|S",
                         app.Sql("db/C7ProDB.mdb", "SELECT ルールNo, シナリオID, 開始日時, 登録フラグ, 配信フラグ, 削除フラグ, 更新者 FROM 配信顧客リスト;"))
            ' Step 1 (1 day, hour 10) falls one day after the start, and step 2 (2 weeks, hour 9)
            ' is counted from step 1's date; step 3 is not registered, so the plan shows two
            ' mails.
            Dim first As Date = start.AddDays(1)
            Dim last As Date = first.AddDays(14)
            Assert.Equal({"1|1|" & d(first) & " 10:00:00|0", "2|2|" & d(last) & " 09:00:00|0"},
                         app.Rows("db/C7ProDB.mdb", "SELECT シリアルNo, ステップNo, 送信日時, 送信済フラグ FROM 配信予定リスト ORDER BY 1;"))
            ' The memo is rule 1's text followed by a line giving the step count and date range;
            ' line endings are turned into CRLF before comparing.
            Assert.Equal("フォロー" & vbCrLf & "ステップメール「ご案内」の配信を開始（計 2回 " & d(first) & "～" & d(last) & "）" & vbCrLf,
                         app.Sql("db/C7ProDB.mdb", "SELECT メモ FROM スケジュールマスタ WHERE ルールNo = 1;").Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf) & vbCrLf)
        End Using
    End Sub

    <Fact>
    Public Sub ADivisionNumberMailsFromItsOwnCustomerTableAndTheScheduleArgumentMayBeLeftOut()
        Using app As New AppFolder(), smtp As New SmtpSink()
            ' Division 2 has tables of its own, where customer 11 has another address.
            app.Sql("db/C7ProDB.mdb", Customers & "CREATE TABLE 顧客マスタ2 AS SELECT * FROM 顧客マスタ; CREATE TABLE 送信済みリスト2 AS SELECT * FROM 送信済みリスト;" &
                    "UPDATE 顧客マスタ2 SET Email = 'div2@example.com' WHERE 顧客番号 = 11;")
            app.Sql("db/C7ProMailDB.mdb", "CREATE TABLE メールフォルダ2 AS SELECT * FROM メールフォルダ;")
            WriteLists(app, smtp)
            ' num:2 selects division 2, and the schedule argument is left out, giving four
            ' arguments.
            Run(app, "0", "S", "num:2", "0")

            Assert.NotNull(smtp.MessageTo("div2@example.com"))
            Assert.Null(smtp.MessageTo("ichiro@example.com"))
            ' The sent rows land in division 2's own table.
            Assert.Equal({"10", "11", "12", "13"}, app.Rows("db/C7ProDB.mdb", "SELECT 顧客番号 FROM 送信済みリスト2 ORDER BY 1;"))
        End Using
    End Sub

    <Fact>
    Public Sub WithNoCustomerToMailTheNotSentOnesAreStillRecorded()
        Using app As New AppFolder(), smtp As New SmtpSink()
            app.Sql("db/C7ProDB.mdb", Customers)
            ' Both customers are the not-sent type, and there is no mobile list at all.
            app.Write("SSendResultList.xml", DataSet(SendResult(10, 1, ""), SendResult(13, 1, ""), Stock(500, 2)))
            app.Write("SPCSendMailList.xml", DataSet(MailInfoTable(smtp.Port)))
            Run(app, "0", "S", "num:", "0", "0")

            Assert.Equal(0, smtp.Count)
            ' The 賃料 <> '1' filter hides the existing rows for 11 and 12; customers 10 and 13 are
            ' recorded even though no mail went out.
            Assert.Equal({"10|500", "13|500"}, app.Rows("db/C7ProDB.mdb", "SELECT 顧客番号, 物件番号 FROM 送信済みリスト WHERE 賃料 <> '1' ORDER BY 1;"))
        End Using
    End Sub
End Class
