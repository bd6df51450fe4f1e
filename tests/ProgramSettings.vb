Imports System.Configuration

''' <summary>
''' The test host has no entry assembly, so under Mono the program's My.Settings fall back to their
''' defaults here. This loads them from the program's own ReportScheduling.exe.config, as the
''' program itself does.
''' </summary>
Friend Module ProgramSettings
    Private Loaded As Boolean

    Sub Load()
        SyncLock GetType(ProgramSettings)
            If Loaded Then Return
            Dim Program = GetType(FunctionBas).Assembly
            Dim Group = ConfigurationManager.OpenExeConfiguration(Program.Location).GetSectionGroup("applicationSettings")
            Dim Settings = CType(Program.GetType("ReportScheduling.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
            For Each Setting As SettingElement In CType(Group.Sections("ReportScheduling.My.MySettings"), ClientSettingsSection).Settings
                Settings(Setting.Name) = Convert.ChangeType(Setting.Value.ValueXml.InnerText, Settings.Properties(Setting.Name).PropertyType)
            Next
            Loaded = True
        End SyncLock
    End Sub
End Module
