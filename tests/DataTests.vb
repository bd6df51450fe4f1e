Imports Xunit

Public Class DataTests
    Private ReadOnly Tools As New FunctionBas

    Public Sub New()
        ProgramSettings.Load()
    End Sub

    <Fact>
    Public Sub RecordsetCreatorReadsEveryRowByFieldName()
        ' A fresh GUID in the title keeps each run's rows apart in the shared database, so the
        ' query sees only the two rows inserted here.
        Dim Title = "Data " & Guid.NewGuid().ToString("N")
        Assert.Equal("OK", Tools.ExecuteCommand("Insert into ReportsView (Title, Path) values ('" & Title & "', 'a.rpt'), ('" & Title & "', 'bé.rpt')"))
        ' Ordering by Path fixes the expected order, and the 'bé' row checks that non-ASCII text
        ' comes back intact.
        Dim Rs = Tools.RecordsetCreator("Select [Path] From ReportsView Where Title='" & Title & "' order by [Path]")
        Dim Paths As New List(Of String)
        Do While Not Rs.EOF
            ' The lowercase name checks that fields are found whatever the case of the column
            ' name.
            Paths.Add(Rs.Fields("path").Value)
            Rs.MoveNext()
        Loop
        Rs.Close()
        Assert.Equal({"a.rpt", "bé.rpt"}, Paths)
    End Sub

    <Fact>
    Public Sub ExecuteCommandAnswersTheDatabaseErrorForARefusedStatement()
        Dim Answer = Tools.ExecuteCommand("Update NoSuchTable set Sent=1")
        ' The database's error text comes back as the answer instead of an exception.
        Assert.StartsWith("Error 5532433: ", Answer)
        Assert.Contains("NoSuchTable", Answer)
    End Sub

    <Fact>
    Public Sub RetrieveValueFindsAReportFileByTitle()
        Dim Title = "Lookup " & Guid.NewGuid().ToString("N")
        Tools.ExecuteCommand("Insert into ReportsView (Title, Path) values ('" & Title & "', 'lookup.rpt')")
        Assert.Equal("lookup.rpt", Tools.RetrieveValue("ReportsView", "Title", "Path", Title, "PelleRio"))
        ' A title with no row gives the text "0", not Nothing or an error.
        Assert.Equal("0", Tools.RetrieveValue("ReportsView", "Title", "Path", Title & " missing", "PelleRio"))
    End Sub
End Class
