''' <summary>Job 8: a start that cannot go on shows its message, logs why, deletes the lists and ends.</summary>
Public Class StartErrorTests

    ''' <summary>Starts EachSender, answers each dialog in turn with OK and waits for the end.</summary>
    Private Shared Sub StartAndAnswer(ByVal app As AppFolder, ByVal args As String, ByVal ParamArray dialogs() As String)
        ' Arguments are split on single spaces, so "1 E num:" gives three arguments, and num: with
        ' nothing after it stays one argument.
        Dim p = app.Start(args.Split(" "c))
        ' The dialogs must come in the order given; each one is answered with Return, and Answer
        ' fails the test if one does not appear within 30 seconds.
        For Each title As String In dialogs
            Answer(title, "Return")
        Next
        WaitExit(p)
        ' The lock file must be gone after every exit, including error exits.
        Assert.False(app.Exists("eachsenderlock"))
    End Sub

    <Fact>
    Public Sub EachStartErrorShowsItsMessageLogsTheReasonDeletesTheListsAndEnds()
        Using app As New AppFolder()
            ' With only three arguments, the logged reason is the argument shortage.
            StartAndAnswer(app, "1 E num:", "パラメータ無し")
            Assert.Contains("コマンドライン引数不足", app.DayLog())

            ' Four arguments, but no list file exists yet.
            StartAndAnswer(app, "1 E num: 0", "パラメータ無し")
            Assert.Contains("送信XMLが存在しない", app.DayLog())

            app.Write("EPCSendMailList.xml", DataSet(MailInfoTable(25, email:="", smtp:=""), Customer(1, "山田 太郎", "taro@example.com")))
            app.Write("EMobileSendMailList.xml", DataSet(MailInfoTable(25), Customer(2, "鈴木 一郎", "ichiro@example.com")))
            ' The PC list has an empty address and SMTP server, so the account dialog and then a
            ' warning appear, and both list files are deleted.
            StartAndAnswer(app, "1 E num: 0", "メールアカウント未設定", "警告")
            Assert.Contains("メールアカウント情報不足", app.DayLog())
            Assert.False(app.Exists("EPCSendMailList.xml") OrElse app.Exists("EMobileSendMailList.xml"))

            app.Write("EPCSendMailList.xml", DataSet(MailInfoTable(25), Customer(1, "山田 太郎", "taro@example.com")))
            ' Form 0 with five arguments and only a PC list: the missing sent-result file is
            ' logged, and the PC list is still deleted.
            StartAndAnswer(app, "0 E num: 0 0", "パラメータ無し")
            Assert.Contains("送信済みリストXMLが存在しない", app.DayLog())
            Assert.False(app.Exists("EPCSendMailList.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnexpectedErrorDeletesTheListsAndShowsTheSystemError()
        Using app As New AppFolder()
            ' A list without its MailInfo table cannot be read.
            app.Write("EPCSendMailList.xml", DataSet(Customer(1, "山田 太郎", "taro@example.com")))
            app.Write("EMobileSendMailList.xml", DataSet(MailInfoTable(25), Customer(2, "鈴木 一郎", "ichiro@example.com")))
            ' Passes the same four arguments as "1 E num: 0", one string each.
            Dim p = app.Start("1", "E", "num:", "0")
            Answer("システムエラー", "Return")
            ' The list files are checked after the dialog is answered but before the process is
            ' waited for.
            Assert.False(app.Exists("EPCSendMailList.xml") OrElse app.Exists("EMobileSendMailList.xml"))
            Assert.Contains("システムエラー", app.DayLog())
            WaitExit(p)
        End Using
    End Sub
End Class
