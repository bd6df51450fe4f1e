Imports Xunit

Public Class PassTests
    <Fact>
    Public Sub FirstPassSendsADueOneOffWithItsStoredParameters()
        Dim Title = Schedule("IDSite;FromDate", "Parm1, Value1, Parm2, Value2, Site", "'IDSite', '5', 'FromDate', '2026-12-01 06:00:00', 'North'", "Once, MailGroup", "1, 'ops@example.com'")
        RunOnce()
        Assert.Equal({"1", "-", "0"}, Row(Title))
        Dim Lines = Export(Title)
        Assert.Contains("IDSite: 5", Lines)
        Assert.Contains("FromDate: 2026-12-01 06:00:00", Lines)
    End Sub
End Class
