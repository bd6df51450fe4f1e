' Runs a background report scheduler: it hides the console window, runs one pass at once, then
' repeats the pass on a five-minute timer until the process ends. Each pass reads due rows from
' Reportschedulers in three groups: one-off rows, rows tied to a day of the month, and rows tied
' to a day of the week. It hands each row, one at a time, to GetReport. GetReport turns the row's
' parameter slots into name and value lists, asks Tools.PortalReport for the report, mails it
' through Tools.SendMail and writes the outcome back to the same row. The Sent flag links the
' steps: GetReport sets it after a successful mail, and the reset queries in RunSchedule clear it
' for recurring rows once their day has passed.
Imports System.Timers
Imports System.Threading
Imports System.IO
Module Module1
    ''' <summary>
    ''' Passed to ShowWindow, 0 is the Win32 SW_HIDE command, which hides the window while the
    ''' process keeps running.
    ''' </summary>
    Const SW_HIDE As Integer = 0

    ''' <summary>
    ''' These Win32 calls are used only at startup, to find this process's console window and hide
    ''' it.
    ''' </summary>
    Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Private Declare Auto Function GetConsoleWindow Lib "kernel32.dll" () As IntPtr
    ''' <summary>
    ''' One instance serves every pass. Passes never overlap, because the first finishes before the
    ''' timer starts and tick stops the timer while its pass runs, so Tools is used by one pass at a
    ''' time.
    ''' </summary>
    Dim Tools As New FunctionBas
    Dim aTimer As New System.Timers.Timer
    ''' <summary>
    ''' If anything throws during setup, the empty catch swallows it and Main returns, which ends
    ''' the process and the timer with it.
    ''' </summary>
    Sub Main()

        Try
            Dim hWnd As IntPtr = GetConsoleWindow()
            ShowWindow(hWnd, SW_HIDE)

            ' The first pass runs synchronously before the timer is started, so rows already due
            ' at startup go out without waiting a full interval.
            RunSchedule()
            ' 300000 ms is five minutes, counted from the end of one pass, because tick restarts
            ' the timer only after its pass finishes. A due row is therefore picked up within
            ' about five minutes of its ReportTime, plus the length of any pass already running.
            Dim TimeOut As Integer = 300000
            ' On its own, AutoReset would raise Elapsed every interval even while a pass is still
            ' running; tick's Stop and Start calls prevent that.
            aTimer.AutoReset = True
            aTimer.Interval = TimeOut

            ' Elapsed is raised on a thread-pool thread, not on the main thread, which stays
            ' blocked in ReadKey.
            AddHandler aTimer.Elapsed, New ElapsedEventHandler(AddressOf tick)
            aTimer.Start()
            ' Blocks the main thread so the process stays alive for the timer; once a key is read,
            ' Main returns and the process ends.
            Console.ReadKey()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stopping first means no second Elapsed can start a pass while this one runs, and Start
    ''' afterwards begins a fresh five-minute interval.
    ''' </summary>
    Private Sub tick(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        aTimer.Stop()
        RunSchedule()
        GC.Collect()
        aTimer.Start()
    End Sub

    ''' <summary>
    ''' Runs three selects in a fixed order: one-offs, then month-day rows, then week-day rows. Any
    ''' exception, from a query or escaping GetReport's own catch, is swallowed here and skips every
    ''' later step of this pass. The next tick starts again from the first select.
    ''' </summary>
    Private Sub RunSchedule()
        Try
            Dim MyClient = "PelleRio"
            Dim Rs As ADODB.Recordset
            ' One-off rows need only Once=1 and Sent=0, with no day or time test, so a new one-off
            ' row is sent on the first pass after it is saved. Rows come in Title then WeekDay
            ' order, and each finishes before the next is read.
            Rs = Tools.RecordsetCreator("SELECT  Reportschedulers.[IDReportschedulers],[Title] ,[MonthDay] ,[WeekDay],[ReportTime] ,[ReportType] ,[MailBCC],[Parm1],[Value1] ,[Parm2],[Value2],[Parm3],[Value3],[Parm4],[Value4],[Parm5],[Value5],[Parm6],[Value6],[Days],[TotalDays],[MailGroup],Site FROM Reportschedulers inner join ScheduledReports on Reportschedulers.IDSchedule=ScheduledReports.IDSchedule inner join ReportsView on ScheduledReports.IDReport=ReportsView.IDReport where [Once]=1 and Sent=0 order by [Title],[WeekDay]", MyClient)
            If Not Rs.EOF Then
                ' These locals are reused for each row. Every one is overwritten before GetReport
                ' is called, so no value carries over from the previous row.
                Dim ReportName = ""
                Dim MailBCC = ""
                Dim Parm1 = ""
                Dim Value1 = ""
                Dim Parm2 = ""
                Dim Value2 = ""
                Dim Parm3 = ""
                Dim Value3 = ""
                Dim Parm4 = ""
                Dim Value4 = ""
                Dim Parm5 = ""
                Dim Value5 = ""
                Dim Parm6 = ""
                Dim Value6 = ""
                Dim Days = ""
                Dim TotalDays = ""
                Dim MailGroup = ""
                Dim Site = ""
                Do While Not Rs.EOF
                    ' Appending an empty string turns a database null into "", so a null column
                    ' reaches GetReport as an empty string. A null TotalDays then fails CInt
                    ' there.
                    ReportName = Rs.Fields("Title").Value & ""
                    MailBCC = Rs.Fields("MailBCC").Value & ""
                    Parm1 = Rs.Fields("Parm1").Value & ""
                    Value1 = Rs.Fields("Value1").Value & ""
                    Parm2 = Rs.Fields("Parm2").Value & ""
                    Value2 = Rs.Fields("Value2").Value & ""
                    Parm3 = Rs.Fields("Parm3").Value & ""
                    Value3 = Rs.Fields("Value3").Value & ""
                    Parm4 = Rs.Fields("Parm4").Value & ""
                    Value4 = Rs.Fields("Value4").Value & ""
                    Parm5 = Rs.Fields("Parm5").Value & ""
                    Value5 = Rs.Fields("Value5").Value & ""
                    Parm6 = Rs.Fields("Parm6").Value & ""
                    Value6 = Rs.Fields("Value6").Value & ""
                    Days = Rs.Fields("Days").Value & ""
                    TotalDays = Rs.Fields("TotalDays").Value & ""
                    MailGroup = Rs.Fields("MailGroup").Value & ""
                    Site = Rs.Fields("Site").Value & ""
                    ' Passing Once as "1" makes GetReport keep FromDate values as stored and label
                    ' the mail One Off.
                    GetReport(MyClient, ReportName, MailBCC, Parm1, Value1, Parm2, Value2, Parm3, Value3, Parm4, Value4, Parm5, Value5, Parm6, Value6, Rs.Fields("IDReportschedulers").Value, Days, "1", TotalDays, MailGroup, Site)
                    Rs.MoveNext()
                Loop
            End If
            Rs.Close()

            ' Rearms monthly rows: any recurring row with WeekDay 0 whose MonthDay is not today's
            ' day gets Sent=0. A row sent on its day keeps Sent=1 for the rest of that day, so
            ' later passes skip it. The first pass of any other day clears it.
            Tools.ExecuteCommand("Update Reportschedulers set Sent=0 where MonthDay<>DAY(getdate()) and weekday=0 and [Once]=0", MyClient)
            ' Monthly rows are due when MonthDay equals today's day of the month and ReportTime's
            ' time of day has passed on the server clock. Example: with MonthDay 15 and ReportTime
            ' 08:00, the first pass after 08:00 on the 15th selects the row and a successful send
            ' sets Sent=1, so later passes that day no longer match.
            Rs = Tools.RecordsetCreator("SELECT  Reportschedulers.[IDReportschedulers] ,[Title] ,[MonthDay] ,[WeekDay],[ReportTime] ,[ReportType],[MailBCC],[Parm1],[Value1] ,[Parm2],[Value2],[Parm3],[Value3],[Parm4],[Value4],[Parm5],[Value5],[Parm6],[Value6],[Days],[TotalDays],[MailGroup],Site FROM Reportschedulers inner join ScheduledReports on Reportschedulers.IDSchedule=ScheduledReports.IDSchedule inner join ReportsView on ScheduledReports.IDReport=ReportsView.IDReport where MonthDay=DAY(getdate()) and weekday=0 and CAST([ReportTime] as time) < CAST(getdate() as time) and Sent=0 order by [Title],[WeekDay]", MyClient)
            If Not Rs.EOF Then
                Dim ReportName = ""
                Dim MailBCC = ""
                Dim Parm1 = ""
                Dim Value1 = ""
                Dim Parm2 = ""
                Dim Value2 = ""
                Dim Parm3 = ""
                Dim Value3 = ""
                Dim Parm4 = ""
                Dim Value4 = ""
                Dim Parm5 = ""
                Dim Value5 = ""
                Dim Parm6 = ""
                Dim Value6 = ""
                Dim Days = ""
                Dim TotalDays = ""
                Dim MailGroup = ""
                Dim Site = ""
                Do While Not Rs.EOF
                    ReportName = Rs.Fields("Title").Value & ""
                    MailBCC = Rs.Fields("MailBCC").Value & ""
                    Parm1 = Rs.Fields("Parm1").Value & ""
                    Value1 = Rs.Fields("Value1").Value & ""
                    Parm2 = Rs.Fields("Parm2").Value & ""
                    Value2 = Rs.Fields("Value2").Value & ""
                    Parm3 = Rs.Fields("Parm3").Value & ""
                    Value3 = Rs.Fields("Value3").Value & ""
                    Parm4 = Rs.Fields("Parm4").Value & ""
                    Value4 = Rs.Fields("Value4").Value & ""
                    Parm5 = Rs.Fields("Parm5").Value & ""
                    Value5 = Rs.Fields("Value5").Value & ""
                    Parm6 = Rs.Fields("Parm6").Value & ""
                    Value6 = Rs.Fields("Value6").Value & ""
                    Days = Rs.Fields("Days").Value & ""
                    TotalDays = Rs.Fields("TotalDays").Value & ""
                    MailGroup = Rs.Fields("MailGroup").Value & ""
                    Site = Rs.Fields("Site").Value & ""
                    ' Recurring rows pass Once as "0", so GetReport rebuilds FromDate and EndDate
                    ' from the current date according to Days.
                    GetReport(MyClient, ReportName, MailBCC, Parm1, Value1, Parm2, Value2, Parm3, Value3, Parm4, Value4, Parm5, Value5, Parm6, Value6, Rs.Fields("IDReportschedulers").Value, Days, "0", TotalDays, MailGroup, Site)
                    Rs.MoveNext()
                Loop
            End If
            Rs.Close()

            ' Rearms weekly rows the same way: recurring rows with MonthDay 0 get Sent=0 on any
            ' day whose DATEPART(dw) differs from their WeekDay. DATEPART(dw) numbers days 1 to 7
            ' from the server's DATEFIRST setting, so WeekDay must be stored in that numbering.
            Tools.ExecuteCommand("Update Reportschedulers set Sent=0 where weekday <> DATEPART(dw,GETDATE()) and MonthDay=0 and [Once]=0", MyClient)
            ' Weekly rows are due when WeekDay matches today's DATEPART(dw) and ReportTime has
            ' passed, with the same Sent=0 guard as the monthly select.
            Rs = Tools.RecordsetCreator("SELECT  Reportschedulers.[IDReportschedulers] ,[Title] ,[MonthDay] ,[WeekDay],[ReportTime] ,[ReportType] ,[MailBCC],[Parm1],[Value1] ,[Parm2],[Value2],[Parm3],[Value3],[Parm4],[Value4],[Parm5],[Value5],[Parm6],[Value6],[Days],[TotalDays],[MailGroup],Site FROM Reportschedulers inner join ScheduledReports on Reportschedulers.IDSchedule=ScheduledReports.IDSchedule inner join ReportsView on ScheduledReports.IDReport=ReportsView.IDReport  where weekday=DATEPART(dw,GETDATE()) and MonthDay=0 and CAST([ReportTime] as time) < CAST(getdate() as time) and Sent=0 order by [Title],[WeekDay]", MyClient)
            If Not Rs.EOF Then
                Dim ReportName = ""
                Dim MailBCC = ""
                Dim Parm1 = ""
                Dim Value1 = ""
                Dim Parm2 = ""
                Dim Value2 = ""
                Dim Parm3 = ""
                Dim Value3 = ""
                Dim Parm4 = ""
                Dim Value4 = ""
                Dim Parm5 = ""
                Dim Value5 = ""
                Dim Parm6 = ""
                Dim Value6 = ""
                Dim Days = ""
                Dim TotalDays = ""
                Dim MailGroup = ""
                Dim Site = ""
                Do While Not Rs.EOF
                    ReportName = Rs.Fields("Title").Value & ""
                    MailBCC = Rs.Fields("MailBCC").Value & ""
                    Parm1 = Rs.Fields("Parm1").Value & ""
                    Value1 = Rs.Fields("Value1").Value & ""
                    Parm2 = Rs.Fields("Parm2").Value & ""
                    Value2 = Rs.Fields("Value2").Value & ""
                    Parm3 = Rs.Fields("Parm3").Value & ""
                    Value3 = Rs.Fields("Value3").Value & ""
                    Parm4 = Rs.Fields("Parm4").Value & ""
                    Value4 = Rs.Fields("Value4").Value & ""
                    Parm5 = Rs.Fields("Parm5").Value & ""
                    Value5 = Rs.Fields("Value5").Value & ""
                    Parm6 = Rs.Fields("Parm6").Value & ""
                    Value6 = Rs.Fields("Value6").Value & ""
                    Days = Rs.Fields("Days").Value & ""
                    TotalDays = Rs.Fields("TotalDays").Value & ""
                    MailGroup = Rs.Fields("MailGroup").Value & ""
                    Site = Rs.Fields("Site").Value & ""
                    ' Only this group marks a row as in progress before its report runs, clearing
                    ' Message and SentTime. Each outcome path in GetReport, its catch included,
                    ' writes Progress='0' again.
                    Tools.ExecuteCommand("Update Reportschedulers set Message='-',SentTime='',Progress='1' where IDReportschedulers='" & Rs.Fields("IDReportschedulers").Value & "'", MyClient)
                    GetReport(MyClient, ReportName, MailBCC, Parm1, Value1, Parm2, Value2, Parm3, Value3, Parm4, Value4, Parm5, Value5, Parm6, Value6, Rs.Fields("IDReportschedulers").Value, Days, "0", TotalDays, MailGroup, Site)
                    Rs.MoveNext()
                Loop
            End If
            Rs.Close()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds parallel ';'-separated name and value lists from up to six Parm/Value slots, in slot
    ''' order. Slots whose Parm is not one of the names below add nothing. Days 0 means daily, 7
    ''' means weekly, anything else means monthly. Any exception, including CInt on a non-numeric
    ''' TotalDays or Days, ends the call, and its message goes to the row as for a failed report.
    ''' </summary>
    Private Sub GetReport(ByVal MyClient As String, ByVal ReportName As String, ByVal MailBCC As String, ByVal Parm1 As String, ByVal Value1 As String, ByVal Parm2 As String, ByVal Value2 As String, ByVal Parm3 As String, ByVal Value3 As String, ByVal Parm4 As String, ByVal Value4 As String, ByVal Parm5 As String, ByVal Value5 As String, ByVal Parm6 As String, ByVal Value6 As String, ByVal IDReportschedulers As String, ByVal Days As String, ByVal Once As String, ByVal TotalDays As String, ByVal MailGroup As String, ByVal Site As String)
        Try
            Dim Reports As New ReportingService.SiloFunctions
            ' The report path joins a fixed folder with the value Tools.RetrieveValue returns from
            ' ReportsView for this title. The path and fname are what Tools.PortalReport receives.
            Dim Path = "C:\Reports\VelraNo\" & Tools.RetrieveValue("ReportsView", "Title", "Path", ReportName, MyClient)
            Dim Parms = ""
            Dim Vals = ""

            ' This conversion runs before any slot is read, so a row whose TotalDays is empty
            ' fails here even if it has no FromDate slot. The number is added to today's date: -1
            ' gives yesterday and 0 gives today.
            Dim CountDays = CInt(TotalDays)
            ' Each slot takes at most one branch by exact match on its Parm name. Every branch
            ' that adds a name to Parms also adds exactly one value to Vals, which keeps the two
            ' lists in step.
            If Parm1 = "IDSite" Then
                Parms = Parms & "IDSite;"
                Vals = Vals & Value1 & ";"
            ElseIf Parm1 = "FromDate" Then
                Parms = Parms & "FromDate;"

                ' One-off rows keep the stored FromDate as it is, date included.
                If Once = "1" Then
                    Value1 = Value1
                Else
                    ' Daily and weekly rows keep only the time of day from the stored value and
                    ' replace the date with today plus TotalDays.
                    If CInt(Days) = 0 Then
                        Dim Val1 = Value1
                        ' InStr is 1-based, so Left(Val1, j1) takes the date together with its
                        ' trailing space. Example: "<date> 06:00:00" with TotalDays -1 becomes
                        ' yesterday in yyyy-MM-dd form followed by " 06:00:00". With no space, j1
                        ' is 0, so the whole value is removed and the result is the date followed
                        ' by a lone space.
                        Dim j1 = InStr(Val1, " ")
                        If j1 Then Val1 = Left(Val1, j1)
                        Value1 = Value1.Replace(Val1, "")
                        Value1 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value1
                    ElseIf CInt(Days) = 7 Then
                        Dim Val1 = Value1
                        Dim j1 = InStr(Val1, " ")
                        If j1 Then Val1 = Left(Val1, j1)
                        Value1 = Value1.Replace(Val1, "")
                        Value1 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value1
                    Else
                        ' Monthly rows start at 00:00:01 on the first day of the previous month,
                        ' so a run in March yields 1 February. CDate returns a Date, which is
                        ' turned back into the String Value1 in the current culture's date format,
                        ' not the yyyy-MM-dd form the other branches use.
                        Value1 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01")
                    End If
                End If
                Vals = Vals & Value1 & ";"
            ElseIf Parm1 = "EndDate" Then
                ' Daily EndDate is today's date with the stored time of day. Unlike FromDate, it
                ' ignores both TotalDays and Once.
                If CInt(Days) = 0 Then
                    Dim Val1 = Value1
                    Dim j1 = InStr(Val1, " ")
                    If j1 Then Val1 = Left(Val1, j1)
                    Value1 = Value1.Replace(Val1, "")
                    Parms = Parms & "EndDate;"
                    Value1 = Date.Now().ToString("yyyy-MM-dd") & " " & Value1
                    Vals = Vals & Value1 & ";"
                Else
                    Value1 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddDays(-1).ToString("yyyy-MM-dd") & " 00:00:00")
                End If
            ElseIf Parm1 = "IDClient" Then
                Parms = Parms & "IDClient;"
                Vals = Vals & Value1 & ";"
            ElseIf Parm1 = "IDAsset" Then
                Parms = Parms & "IDAsset;"
                Vals = Vals & Value1 & ";"
            ElseIf Parm1 = "OSM" Then
                Parms = Parms & "OSM;"
                Vals = Vals & Value1 & ";"
            End If
            ' Slots 2 to 6 follow slot 1's rules with their own Parm and Value, and their pairs
            ' are appended in slot order after slot 1's.
            If Parm2 = "IDSite" Then
                Parms = Parms & "IDSite;"
                Vals = Vals & Value2 & ";"
            ElseIf Parm2 = "FromDate" Then
                Parms = Parms & "FromDate;"

                If Once = "1" Then
                    Value2 = Value2
                Else
                    If CInt(Days) = 0 Then
                        Dim Val2 = Value2
                        Dim j2 = InStr(Val2, " ")
                        If j2 Then Val2 = Left(Val2, j2)
                        Value2 = Value2.Replace(Val2, "")
                        Value2 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value2
                    ElseIf CInt(Days) = 7 Then
                        Dim Val2 = Value2
                        Dim j2 = InStr(Val2, " ")
                        If j2 Then Val2 = Left(Val2, j2)
                        Value2 = Value2.Replace(Val2, "")
                        Value2 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value2
                    Else
                        Value2 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01")
                    End If
                End If
                Vals = Vals & Value2 & ";"
            ElseIf Parm2 = "EndDate" Then
                If CInt(Days) = 0 Then
                    Dim Val2 = Value2
                    Dim j2 = InStr(Val2, " ")
                    If j2 Then Val2 = Left(Val2, j2)
                    Value2 = Value2.Replace(Val2, "")
                    Parms = Parms & "EndDate;"
                    Value2 = Date.Now().ToString("yyyy-MM-dd") & " " & Value2
                    Vals = Vals & Value2 & ";"
                Else
                    Value2 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddDays(-1).ToString("yyyy-MM-dd") & " 00:00:00")
                End If
            ElseIf Parm2 = "IDClient" Then
                Parms = Parms & "IDClient;"
                Vals = Vals & Value2 & ";"
            ElseIf Parm2 = "IDAsset" Then
                Parms = Parms & "IDAsset;"
                Vals = Vals & Value2 & ";"
            ElseIf Parm2 = "OSM" Then
                Parms = Parms & "OSM;"
                Vals = Vals & Value2 & ";"
            End If
            If Parm3 = "IDSite" Then
                Parms = Parms & "IDSite;"
                Vals = Vals & Value3 & ";"
            ElseIf Parm3 = "FromDate" Then
                Parms = Parms & "FromDate;"

                If Once = "1" Then
                    Value3 = Value3
                Else
                    If CInt(Days) = 0 Then
                        Dim Val3 = Value3
                        Dim j3 = InStr(Val3, " ")
                        If j3 Then Val3 = Left(Val3, j3)
                        Value3 = Value3.Replace(Val3, "")
                        Value3 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value3
                    ElseIf CInt(Days) = 7 Then
                        Dim Val3 = Value3
                        Dim j3 = InStr(Val3, " ")
                        If j3 Then Val3 = Left(Val3, j3)
                        Value3 = Value3.Replace(Val3, "")
                        Value3 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value3
                    Else
                        Value3 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01")
                    End If
                End If
                Vals = Vals & Value3 & ";"
            ElseIf Parm3 = "EndDate" Then
                If CInt(Days) = 0 Then
                    Dim Val3 = Value3
                    Dim j3 = InStr(Val3, " ")
                    If j3 Then Val3 = Left(Val3, j3)
                    Value3 = Value3.Replace(Val3, "")
                    Parms = Parms & "EndDate;"
                    Value3 = Date.Now().ToString("yyyy-MM-dd") & " " & Value3
                    Vals = Vals & Value3 & ";"
                Else
                    Value3 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddDays(-1).ToString("yyyy-MM-dd") & " 00:00:00")
                End If
            ElseIf Parm3 = "IDClient" Then
                Parms = Parms & "IDClient;"
                Vals = Vals & Value3 & ";"
            ElseIf Parm3 = "IDAsset" Then
                Parms = Parms & "IDAsset;"
                Vals = Vals & Value3 & ";"
            ElseIf Parm3 = "OSM" Then
                Parms = Parms & "OSM;"
                Vals = Vals & Value3 & ";"
            End If
            If Parm4 = "IDSite" Then
                Parms = Parms & "IDSite;"
                Vals = Vals & Value4 & ";"
            ElseIf Parm4 = "FromDate" Then
                Parms = Parms & "FromDate;"

                If Once = "1" Then
                    Value4 = Value4
                Else
                    If CInt(Days) = 0 Then
                        Dim Val4 = Value4
                        Dim j4 = InStr(Val4, " ")
                        If j4 Then Val4 = Left(Val4, j4)
                        Value4 = Value4.Replace(Val4, "")
                        Value4 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value4
                    ElseIf CInt(Days) = 7 Then
                        Dim Val4 = Value4
                        Dim j4 = InStr(Val4, " ")
                        If j4 Then Val4 = Left(Val4, j4)
                        Value4 = Value4.Replace(Val4, "")
                        Value4 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value4
                    Else
                        Value4 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01")
                    End If
                End If
                Vals = Vals & Value4 & ";"
            ElseIf Parm4 = "EndDate" Then
                If CInt(Days) = 0 Then
                    Dim Val4 = Value4
                    Dim j4 = InStr(Val4, " ")
                    If j4 Then Val4 = Left(Val4, j4)
                    Value4 = Value4.Replace(Val4, "")
                    Parms = Parms & "EndDate;"
                    Value4 = Date.Now().ToString("yyyy-MM-dd") & " " & Value4
                    Vals = Vals & Value4 & ";"
                Else
                    Value4 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddDays(-1).ToString("yyyy-MM-dd") & " 00:00:00")
                End If
            ElseIf Parm4 = "IDClient" Then
                Parms = Parms & "IDClient;"
                Vals = Vals & Value4 & ";"
            ElseIf Parm4 = "IDAsset" Then
                Parms = Parms & "IDAsset;"
                Vals = Vals & Value4 & ";"
            ElseIf Parm4 = "OSM" Then
                Parms = Parms & "OSM;"
                Vals = Vals & Value4 & ";"
            End If
            If Parm5 = "IDSite" Then
                Parms = Parms & "IDSite;"
                Vals = Vals & Value5 & ";"
            ElseIf Parm5 = "FromDate" Then
                Parms = Parms & "FromDate;"

                If Once = "1" Then
                    Value5 = Value5
                Else
                    If CInt(Days) = 0 Then
                        Dim Val5 = Value5
                        Dim j5 = InStr(Val5, " ")
                        If j5 Then Val5 = Left(Val5, j5)
                        Value5 = Value5.Replace(Val5, "")
                        Value5 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value5
                    ElseIf CInt(Days) = 7 Then
                        Dim Val5 = Value5
                        Dim j5 = InStr(Val5, " ")
                        If j5 Then Val5 = Left(Val5, j5)
                        Value5 = Value5.Replace(Val5, "")
                        Value5 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value5
                    Else
                        Value5 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01")
                    End If
                End If
                Vals = Vals & Value5 & ";"
            ElseIf Parm5 = "EndDate" Then
                If CInt(Days) = 0 Then
                    Dim Val5 = Value5
                    Dim j5 = InStr(Val5, " ")
                    If j5 Then Val5 = Left(Val5, j5)
                    Value5 = Value5.Replace(Val5, "")
                    Parms = Parms & "EndDate;"
                    Value5 = Date.Now().ToString("yyyy-MM-dd") & " " & Value5
                    Vals = Vals & Value5 & ";"
                Else
                    Value5 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddDays(-1).ToString("yyyy-MM-dd") & " 00:00:00")
                End If
            ElseIf Parm5 = "IDClient" Then
                Parms = Parms & "IDClient;"
                Vals = Vals & Value5 & ";"
            ElseIf Parm5 = "IDAsset" Then
                Parms = Parms & "IDAsset;"
                Vals = Vals & Value5 & ";"
            ElseIf Parm5 = "OSM" Then
                Parms = Parms & "OSM;"
                Vals = Vals & Value5 & ";"
            End If
            If Parm6 = "IDSite" Then
                Parms = Parms & "IDSite;"
                Vals = Vals & Value6 & ";"
            ElseIf Parm6 = "FromDate" Then
                Parms = Parms & "FromDate;"

                If Once = "1" Then
                    Value6 = Value6
                Else
                    If CInt(Days) = 0 Then
                        Dim Val6 = Value6
                        Dim j6 = InStr(Val6, " ")
                        If j6 Then Val6 = Left(Val6, j6)
                        Value6 = Value6.Replace(Val6, "")
                        Value6 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value6
                    ElseIf CInt(Days) = 7 Then
                        Dim Val6 = Value6
                        Dim j6 = InStr(Val6, " ")
                        If j6 Then Val6 = Left(Val6, j6)
                        Value6 = Value6.Replace(Val6, "")
                        Value6 = Date.Now().AddDays(CountDays).ToString("yyyy-MM-dd") & " " & Value6
                    Else
                        Value6 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddMonths(-1).ToString("yyyy-MM-dd") & " 00:00:01")
                    End If
                End If
                Vals = Vals & Value6 & ";"
            ElseIf Parm6 = "EndDate" Then
                If CInt(Days) = 0 Then
                    Dim Val6 = Value6
                    Dim j6 = InStr(Val6, " ")
                    If j6 Then Val6 = Left(Val6, j6)
                    Value6 = Value6.Replace(Val6, "")
                    Parms = Parms & "EndDate;"
                    Value6 = Date.Now().ToString("yyyy-MM-dd") & " " & Value6
                    Vals = Vals & Value6 & ";"
                Else
                    Value6 = CDate((New Date(Date.Now().Year, Date.Now().Month, 1)).AddDays(-1).ToString("yyyy-MM-dd") & " 00:00:00")
                End If
            ElseIf Parm6 = "IDClient" Then
                Parms = Parms & "IDClient;"
                Vals = Vals & Value6 & ";"
            ElseIf Parm6 = "IDAsset" Then
                Parms = Parms & "IDAsset;"
                Vals = Vals & Value6 & ";"
            ElseIf Parm6 = "OSM" Then
                Parms = Parms & "OSM;"
                Vals = Vals & Value6 & ";"
            End If

            ' Trim, then drop the final ';'. If no slot matched, Parms is empty, and Left with
            ' length -1 throws ArgumentException, which the catch below records on the row.
            Parms = Trim(Parms)
            Vals = Trim(Vals)

            Parms = Left(Parms, Len(Parms) - 1)
            Vals = Left(Vals, Len(Vals) - 1)

            Dim ret = ""
            ' The file name is the title with spaces turned into underscores, then the local time
            ' as ddMMyyyyHHmmss. For example, "Daily Summary" run at 08:05:30 gives Daily_Summary_
            ' followed by day, month, year and 080530.
            Dim fname = ReportName.Replace(" ", "_") & "_" & Format(Now(), "ddMMyyyyHHmmss")
            ret = Tools.PortalReport(Path, fname, Parms, Vals)

            ' Failure is detected by text alone. Any return that contains "error" in any letter
            ' case is treated as a failed report and written to Message; anything else is passed
            ' on to SendMail.
            If Not ret.ToUpper().Contains("ERROR") Then
                Dim ReportType = ""
                ' The label follows the same order of cases as the date rules: Once first, then
                ' Days 0, then Days 7, then every other value.
                If Once = "1" Then
                    ReportType = "One Off"
                ElseIf CInt(Days) = 0 Then
                    ReportType = "Dialy"
                ElseIf CInt(Days) = 7 Then
                    ReportType = "Weekly"
                Else
                    ReportType = "Monthly"
                End If

                ' SendMail receives the row's MailGroup and MailBCC, a body naming the report
                ' type, a subject with the title and site, the row ID, and ret with its web export
                ' prefix replaced by a local folder path. The result is compared with the exact
                ' text "OK" below.
                Dim Mailed = Tools.SendMail(MailGroup, MailBCC, "Please view a " & ReportType & " scheduled report from PelleRio Portal" & "<br>" & "Regards,", "PelleRio " & ReportName & " for Site: " & Site, IDReportschedulers, MyClient, ret.Replace("http://192.168.10.21:81/Exports/", "D:\Projects\ActiveTrack\Exports\"))
                ' Sent=1 keeps the row out of later passes until its reset query clears it.
                ' One-offs are never reset, since both resets require Once=0. A mail that did not
                ' go out is recorded like a failed report.
                If Mailed = "OK" Then
                    ' SentTime is written as local time in yyyy-MM-dd HH:mm:ss form, and
                    ' Progress='0' ends the in-progress mark that the weekly pass sets.
                    Tools.ExecuteCommand("Update Reportschedulers set Sent=1,Message='-',SentTime='" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "',Progress='0' where IDReportschedulers='" & IDReportschedulers & "'", MyClient)
                Else
                    ' Sent is not touched, so it stays 0 and the row matches again on the next
                    ' pass while it is still due.
                    Tools.ExecuteCommand("Update Reportschedulers set Message='" & Tools.CleanString(Mailed, False, False, False) & "',SentTime='" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "',Progress='0' where IDReportschedulers='" & IDReportschedulers & "'", MyClient)
                End If
            Else
                ' A report error also leaves Sent at 0. A recurring row is then retried every pass
                ' until it succeeds or its day passes, and a one-off row is retried on every pass.
                Tools.ExecuteCommand("Update Reportschedulers set Message='" & Tools.CleanString(ret, False, False, False) & "',SentTime='" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "',Progress='0' where IDReportschedulers='" & IDReportschedulers & "'", MyClient)
            End If

            GC.Collect()
        Catch ex As Exception
            ' If this update also throws, the exception leaves GetReport and RunSchedule's catch
            ' ends the whole pass, so the remaining rows wait for the next tick.
            Tools.ExecuteCommand("Update Reportschedulers set Message='" & Tools.CleanString(ex.Message, False, False, False) & "',SentTime='" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "',Progress='0' where IDReportschedulers='" & IDReportschedulers & "'", MyClient)
        End Try
    End Sub
End Module
