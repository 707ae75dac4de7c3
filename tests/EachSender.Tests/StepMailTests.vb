''' <summary>The step-mail dates that job 3 rests on.</summary>
Public Class StepMailTests

    <Fact>
    Public Sub StepDateAddsTheIntervalInItsUnitToTheDayAndSetsTheHour()
        Dim from As New Date(2026, 1, 31, 15, 30, 0)
        ' Arguments are the start, the interval, the unit (0 days, 1 weeks, 2 months, 3 years) and
        ' the hour, with minutes set to zero; a day-31 start plus one month is clamped to day 28,
        ' and unit 4 throws.
        Assert.Equal(New Date(2026, 2, 3, 9, 0, 0), MailSend.GetStepIntervalDate(from, 3, 0, 9))
        Assert.Equal(New Date(2026, 2, 14, 0, 0, 0), MailSend.GetStepIntervalDate(from, 2, 1, 0))
        Assert.Equal(New Date(2026, 2, 28, 23, 0, 0), MailSend.GetStepIntervalDate(from, 1, 2, 23))
        Assert.Equal(New Date(2027, 1, 31, 10, 0, 0), MailSend.GetStepIntervalDate(from, 1, 3, 10))
        Assert.ThrowsAny(Of ArgumentException)(Function() MailSend.GetStepIntervalDate(from, 1, 4, 10))
    End Sub
End Class
