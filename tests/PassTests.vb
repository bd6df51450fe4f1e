Imports System.IO
Imports Xunit

Public Class PassTests
    <Fact>
    Public Sub FirstPassSendsADueOneOffWithItsStoredParameters()
        ' Schedule inserts a report, its schedule and a scheduler row with Once set to 1, and the
        ' stored parameter values must reach the export unchanged.
        Dim Title = Schedule("IDSite;FromDate", "Parm1, Value1, Parm2, Value2, Site", "'IDSite', '5', 'FromDate', '2026-12-01 06:00:00', 'North'", "Once, MailGroup", "1, 'ops@example.com'")
        RunOnce()
        ' After a successful send the row holds Sent 1, Message "-" and Progress 0.
        Assert.Equal({"1", "-", "0"}, Row(Title))
        Dim Lines = Export(Title)
        Assert.Contains("IDSite: 5", Lines)
        Assert.Contains("FromDate: 2026-12-01 06:00:00", Lines)
        ' X-RcptTo is added by the test SMTP receiver and lists the envelope recipients, so this
        ' proves the group's address got the mail.
        Assert.Contains("X-RcptTo: ops@example.com" & vbLf, Mail(Title))
    End Sub

    <Fact>
    Public Sub MonthlyRowIsSentOnItsMonthDayFromTheFirstOfThePreviousMonthAndReArmedOnOtherDays()
        Dim Due = Schedule("FromDate", "Parm1, Value1, Days, Site", "'FromDate', '2020-01-01 06:00:00', 30, 'North'", "MonthDay, MailGroup", Today.Day & ", 'ops@example.com'")
        ' (Today.Day Mod 28) + 1 is always a valid day other than today: day 5 gives 6, 28 gives 1
        ' and 31 gives 4; this row starts as sent, so the pass must reset Sent to 0.
        Dim Other = Schedule("FromDate", "Parm1, Value1, Days, Site", "'FromDate', '2020-01-01 06:00:00', 30, 'North'", "MonthDay, Sent, MailGroup", (Today.Day Mod 28) + 1 & ", 1, 'ops@example.com'")
        RunOnce()
        Assert.Equal({"1", "-", "0"}, Row(Due))
        ' The stored 2020 date is ignored: a run on 15 March gives 1 February at 00:00:01 instead
        ' of the stored 06:00.
        Assert.Contains("FromDate: " & New Date(Today.Year, Today.Month, 1).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01", Export(Due))
        Assert.Equal("0", Row(Other)(0))
    End Sub

    <Fact>
    Public Sub WeeklyRowIsSentOnItsWeekdayFromTodayPlusTotalDaysAtItsStoredTime()
        ' DayOfWeek counts Sunday as 0, while the WeekDay column counts it as 1, hence the +1 that
        ' makes today the due weekday.
        Dim Title = Schedule("FromDate", "Parm1, Value1, Days, TotalDays, Site", "'FromDate', '2020-01-01 06:30:00', 7, -7, 'North'", "WeekDay, MailGroup", CInt(Today.DayOfWeek) + 1 & ", 'ops@example.com'")
        RunOnce()
        Assert.Equal({"1", "-", "0"}, Row(Title))
        ' TotalDays -7 moves the date back a week from today, while the time of day is kept from
        ' the stored 06:30.
        Assert.Contains("FromDate: " & Today.AddDays(-7).ToString("yyyy-MM-dd") & " 06:30:00", Export(Title))
    End Sub

    <Fact>
    Public Sub DaysZeroTakesFromDateAndEndDateFromTodayWithTheStoredTimes()
        ' With Days 0 and TotalDays -1, FromDate becomes yesterday at its stored 06:00 and EndDate
        ' today at its stored 18:00.
        Dim Title = Schedule("FromDate;EndDate", "Parm1, Value1, Parm2, Value2, Days, TotalDays, Site", "'FromDate', '2020-01-01 06:00:00', 'EndDate', '2020-01-01 18:00:00', 0, -1, 'North'", "WeekDay, MailGroup", CInt(Today.DayOfWeek) + 1 & ", 'ops@example.com'")
        RunOnce()
        Dim Lines = Export(Title)
        Assert.Contains("FromDate: " & Today.AddDays(-1).ToString("yyyy-MM-dd") & " 06:00:00", Lines)
        Assert.Contains("EndDate: " & Today.ToString("yyyy-MM-dd") & " 18:00:00", Lines)
    End Sub

    <Fact>
    Public Sub MissingReportFileKeepsTheRowUnsentWithItsError()
        ' Passing missing.rpt as the path means no report file is written, so loading fails and
        ' the row must keep the error text in Message.
        Dim Title = Schedule("", "Parm1, Value1, Site", "'IDSite', '5', 'North'", "Once, MailGroup", "1, 'ops@example.com'", "missing.rpt")
        ' This report file exists but is empty, so it declares no parameters, and the row must
        ' still stay unsent with Progress 0.
        Dim NoParameter = Schedule("", "Parm1, Value1, Days, Site", "'Other', '5', 7, 'North'", "WeekDay, MailGroup", CInt(Today.DayOfWeek) + 1 & ", 'ops@example.com'")
        RunOnce()
        Dim Result = Row(Title)
        Assert.Equal("0", Result(0))
        Assert.StartsWith("REPORT ERROR 8: ", Result(1))
        Assert.Equal("0", Result(2))
        Result = Row(NoParameter)
        Assert.Equal("0", Result(0))
        Assert.Contains("'Length'", Result(1))
        Assert.Equal("0", Result(2))
    End Sub

    <Fact>
    Public Sub MailGoesToEachAddressOfTheGroupWithBccAndTheExportAttached()
        Dim Title = Schedule("IDSite", "Parm1, Value1, Site", "'IDSite', '5', 'North'", "Once, MailGroup, MailBCC", "1, 'a@example.com;b@example.com', 'boss@example.com'")
        ' An address without @ fails the mail with a FormatException, which is stored in Message,
        ' while the other row in the same pass is still sent.
        Dim BadAddress = Schedule("IDSite", "Parm1, Value1, Site", "'IDSite', '5', 'North'", "Once, MailGroup", "1, 'ops.example.com'")
        RunOnce()
        Dim Failed = Row(BadAddress)
        Assert.Equal("0", Failed(0))
        Assert.Contains("FormatException", Failed(1))
        Dim Text = Mail(Title)
        Assert.Contains("Subject: PelleRio " & Title & " for Site: North" & vbLf, Text)
        ' The group's semicolon-separated list becomes a comma-separated To header.
        Assert.Contains("To: a@example.com, b@example.com" & vbLf, Text)
        Assert.Contains("X-RcptTo: a@example.com, b@example.com, boss@example.com" & vbLf, Text)
        ' The Bcc address must not appear anywhere before X-Peer, so it is delivered without
        ' showing in To or any other header there.
        Assert.DoesNotContain("boss@example.com", Text.Substring(0, Text.IndexOf("X-Peer")))
        ' Removing line feeds joins the wrapped base64 lines of the attachment, so the encoded
        ' export file can be matched as one string.
        Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(ExportFile(Title))), Text.Replace(vbLf, ""))
    End Sub
End Class
