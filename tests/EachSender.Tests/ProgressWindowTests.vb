Imports System.Threading

''' <summary>Jobs 4 and 7: the progress window, its Cancel, and the lock file while it is open.</summary>
Public Class ProgressWindowTests

    ''' <summary>
    ''' Sets the sink's Delay to 700 so the run stays open long enough to use its windows. The
    ''' list's L prefix matches the second argument, as TPCSendMailList.xml goes with "T" in
    ''' BulkMailTests.
    ''' </summary>
    Private Shared Function SlowRun(ByVal app As AppFolder, ByVal smtp As SmtpSink, ByVal customers As Integer) As Diagnostics.Process
        smtp.Delay = 700
        Dim rows As New List(Of String) From {MailInfoTable(smtp.Port)}
        For i As Integer = 1 To customers
            rows.Add(Customer(i, "顧客" & i, "c" & i & "@example.com"))
        Next
        app.Write("LPCSendMailList.xml", DataSet(rows.ToArray()))
        Return app.Start("1", "L", "num:", "0")
    End Function

    ''' <summary>
    ''' The condition is checked before each 200 ms sleep, so a condition that is already true
    ''' returns at once. Assert fails the test once the limit has passed.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer, ByVal what As String)
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        While Not condition()
            Assert.True(Date.Now < limit, "timed out waiting for " & what)
            Thread.Sleep(200)
        End While
    End Sub

    <Fact>
    Public Sub ShowsProgressAndCancelStopsBeforeTheNextCustomerOnlyWhenConfirmed()
        Using app As New AppFolder(), smtp As New SmtpSink()
            Dim p = SlowRun(app, smtp, 15)
            ' The progress window's title is a percentage such as 40%.
            Dim progress As String = WaitWindow(Function(t) Regex.IsMatch(t, "^\d+%$"))
            Assert.NotNull(progress)
            Dim shown = Titles().Values
            Assert.Contains(shown, Function(t) Regex.IsMatch(t, "^\d+/15$"))
            Assert.Contains(shown, Function(t) t.EndsWith("様にメール送信開始") OrElse t.EndsWith("様にメールを送信しました"))

            ' Cancel, then Cancel on the question: sending goes on.
            Click(WaitWindow("Cancel"))
            Answer("確認", "Escape")
            Dim sent As Integer = smtp.Count
            ' At least two more messages must arrive, which shows that the run went on after the
            ' question.
            WaitFor(Function() smtp.Count > sent + 1, 20, "sending to go on")

            ' Cancel, then OK: the customer being sent finishes and no other follows.
            Click(WaitWindow("Cancel"))
            Answer("確認", "Return")
            Dim result As String = WaitWindow("送信結果")
            Assert.NotNull(result)
            sent = smtp.Count
            ' At least three messages were sent and at most 14, so the run stopped before the last
            ' of the 15 customers.
            Assert.InRange(sent, 3, 14)
            Thread.Sleep(1500)
            ' No message arrives in the next 1.5 seconds, so no further customer was started.
            Assert.Equal(sent, smtp.Count)
            CloseWindow(result)
            WaitExit(p)
            ' Each customer was either mailed or is listed as not sent.
            Dim unsent = Regex.Matches(app.ReadShiftJis("EachSender_SendMailResult.log"), "顧客番号(\d+) 顧客\d+様：未送信").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value))
            ' The unmailed customers must equal the 未送信 lines in the same ascending order, because
            ' Assert.Equal compares the sequences item by item.
            Assert.Equal(Enumerable.Range(1, 15).Where(Function(n) smtp.MessageTo("c" & n & "@example.com") Is Nothing), unsent)
        End Using
    End Sub

    <Fact>
    Public Sub LockFileIsRewrittenWhileOpenAndDeletedWhenTheWindowCloses()
        Using app As New AppFolder(), smtp As New SmtpSink()
            Dim p = SlowRun(app, smtp, 25)
            ' The file holds the time it was written and the UniqueName.
            Dim lock = Function() As String
                           Dim text As String = ""
                           Try
                               text = app.ReadShiftJis("eachsenderlock")
                           Catch ex As IOException
                           End Try
                           ' Gives "" unless the file holds a whole timestamp line, a CRLF and L.
                           ' An IOException while the file is being written counts as not there
                           ' yet.
                           Return If(Regex.IsMatch(text, "^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\r\nL$"), text, "")
                       End Function
            WaitFor(Function() lock() <> "", 30, "the lock file")
            Dim first As String = lock()
            ' The timestamp has whole seconds, so a rewrite shows as a change only once a second
            ' or more has passed.
            WaitFor(Function() lock() <> "" AndAlso lock() <> first, 15, "the lock file to be rewritten")

            ' Closing the progress window asks too; OK stops the run.
            CloseWindow(WaitWindow(Function(t) Regex.IsMatch(t, "^\d+%$")))
            Answer("確認", "Return")
            Dim result As String = WaitWindow("送信結果")
            Assert.NotNull(result)
            Assert.True(smtp.Count < 25)
            ' The lock file stays while the result window is open and goes only after the process
            ' exits.
            Assert.True(app.Exists("eachsenderlock"))
            CloseWindow(result)
            WaitExit(p)
            Assert.False(app.Exists("eachsenderlock"))
        End Using
    End Sub
End Class
