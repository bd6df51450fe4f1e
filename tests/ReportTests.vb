Imports System.IO
Imports Xunit

Public Class ReportTests
    Private ReadOnly Tools As New FunctionBas

    <Fact>
    Public Sub EncryptedTextDecryptsToItself()
        Dim Sql = "Select * From ReportsView Where Title = 'Site Summary'"
        ' The same key text is used both ways, and the check that the sealed text differs from the
        ' SQL rules out a pass-through.
        Dim Sealed = Tools.EncryptTripleDES(Sql, "<encryption-key>")
        Assert.NotEqual(Sql, Sealed)
        Assert.Equal(Sql, Tools.DecryptTripleDES(Sealed, "<encryption-key>"))
    End Sub

    <Fact>
    Public Sub PortalReportExportsWithItsParameters()
        ' The report file lists its parameter names one per line, and each of them needs a value
        ' for the export to succeed.
        Dim Report = Path.GetFullPath("portal-test.rpt")
        File.WriteAllText(Report, "IDSite" & vbLf & "FromDate" & vbLf & "OSM")
        Dim Name = "Portal_" & Guid.NewGuid().ToString("N")
        ' Names and values pair up by position in the two semicolon lists, giving IDSite 12,
        ' FromDate 2026-03-01 06:00:00 and OSM North.
        Dim Ret = Tools.PortalReport(Report, Name, "IDSite;FromDate;OSM", "12;2026-03-01 06:00:00;North")
        ' The return value is the export's web URL built from the name, while the file itself is
        ' written under the local exports folder.
        Assert.Equal("http://192.168.10.21:81/Exports/" & Name & ".pdf", Ret)
        Dim Export = File.ReadAllLines("D:\Projects\ActiveTrack\Exports\" & Name & ".pdf")
        Assert.Contains("Report: " & Report, Export)
        Assert.Contains("IDSite: 12", Export)
        Assert.Contains("FromDate: 2026-03-01 06:00:00", Export)
        Assert.Contains("OSM: North", Export)
    End Sub

    <Fact>
    Public Sub PortalReportAnswersErrorsForMissingFileAndBadDate()
        Dim Missing = Tools.PortalReport(Path.GetFullPath("no-such-report.rpt"), "Missing", "IDSite", "1")
        Assert.StartsWith("REPORT ERROR 8: ", Missing)
        File.WriteAllText("date-test.rpt", "FromDate")
        ' An unparsable date for FromDate gives the same REPORT ERROR 8 prefix as a missing file
        ' instead of an exception.
        Dim BadDate = Tools.PortalReport(Path.GetFullPath("date-test.rpt"), "BadDate", "FromDate", "not a date")
        Assert.StartsWith("REPORT ERROR 8: ", BadDate)
    End Sub
End Class
