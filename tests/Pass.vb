Imports System.IO

''' <summary>
''' Runs the built program for one pass, as the start command does, on rows a test inserts through
''' the program's own FunctionBas, and reads back the rows, the exports and the mail.
''' </summary>
Friend Module Pass
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Friend ReadOnly Work As String = Path.Combine(Root, "work")
    Private ReadOnly Tools As New FunctionBas

    ''' <summary>Adds a report file naming its parameters, the report, its schedule and a scheduler row.</summary>
    Function Schedule(Parameters As String, ScheduleColumns As String, ScheduleValues As String, SchedulerColumns As String, SchedulerValues As String, Optional Path As String = Nothing) As String
        ProgramSettings.Load()
        Dim Title = "Pass " & Guid.NewGuid().ToString("N")
        If Path Is Nothing Then
            Path = Title & ".rpt"
            File.WriteAllText(IO.Path.Combine(Work, "C:\Reports\VelraNo\" & Path), Parameters.Replace(";", vbLf))
        End If
        Dim Answer = Tools.ExecuteCommand("insert into ReportsView (Title, Path) values ('" & Title & "', '" & Path & "');" &
            "insert into ScheduledReports (IDReport, " & ScheduleColumns & ") values (LAST_INSERT_ID(), " & ScheduleValues & ");" &
            "insert into Reportschedulers (IDSchedule, " & SchedulerColumns & ") values (LAST_INSERT_ID(), " & SchedulerValues & ")")
        If Answer <> "OK" Then Throw New InvalidOperationException(Answer)
        Return Title
    End Function

    ''' <summary>Runs the program with the win32 stand-in preloaded and stdin closed: one pass, then it ends.</summary>
    Sub RunOnce()
        Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportScheduling.exe") & """") With {
            .WorkingDirectory = Work, .UseShellExecute = False, .RedirectStandardInput = True}
        Start.EnvironmentVariables("LD_PRELOAD") = IO.Path.Combine(Root, "stubs", "win32", "libuser32.so")
        Using Program = Process.Start(Start)
            Program.StandardInput.Close()
            If Not Program.WaitForExit(120000) Then Program.Kill()
        End Using
    End Sub

    ''' <summary>Sent, Message and Progress of the title's scheduler row.</summary>
    Function Row(Title As String) As String()
        Dim Rs = Tools.RecordsetCreator("select Sent, Message, Progress from Reportschedulers inner join ScheduledReports on Reportschedulers.IDSchedule=ScheduledReports.IDSchedule inner join ReportsView on ScheduledReports.IDReport=ReportsView.IDReport where Title='" & Title & "'")
        Return {Rs.Fields("Sent").Value, Rs.Fields("Message").Value, Rs.Fields("Progress").Value}
    End Function

    ''' <summary>The path of the title's export.</summary>
    Function ExportFile(Title As String) As String
        Return Directory.GetFiles(Work, "D:\Projects\ActiveTrack\Exports\" & Title.Replace(" ", "_") & "_*.pdf").Single()
    End Function

    ''' <summary>The lines of the title's export.</summary>
    Function Export(Title As String) As String()
        Return File.ReadAllLines(ExportFile(Title))
    End Function

    ''' <summary>The whole text of the one mail in the SMTP receiver's maildir whose subject names the title.</summary>
    Function Mail(Title As String) As String
        Return Directory.GetFiles(Path.Combine(Work, "mail", "new")).Select(Function(F) File.ReadAllText(F)).Single(Function(Text) Text.Contains(" " & Title & " for Site: "))
    End Function
End Module
