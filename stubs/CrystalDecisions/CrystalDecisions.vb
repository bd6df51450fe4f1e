' Plain stand-in for the Crystal Reports runtime (a renderer, not rebuilt here): the members
' PortalReport calls. A report file here is a text file that names its parameters, one a line.
' ExportToDisk refuses a report with a parameter left without a value, and otherwise writes a small
' text file naming the report and each parameter with its values (a date as yyyy-MM-dd HH:mm:ss), in
' place of the rendered document.
Imports System.Collections.Generic
Imports System.IO

Namespace [Shared]

    Public Enum ExportFormatType
        PortableDocFormat
    End Enum

End Namespace

Namespace CrystalReports.Engine

    Public Class ParameterValues
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddValue(Value As Object)
            Values.Add(Value)
        End Sub
    End Class

    Public Class ParameterField
        Public ReadOnly Property CurrentValues As New ParameterValues
    End Class

    Public Class ReportDocument
        Private FileName As String
        Private Declared As String()
        Private ReadOnly Fields As New Dictionary(Of String, ParameterField)

        Public Sub Load(Path As String)
            Declared = File.ReadAllLines(Path).Select(Function(Line) Line.Trim()).Where(Function(Line) Line <> "").ToArray()
            FileName = Path
        End Sub

        Public Sub SetDatabaseLogon(User As String, Password As String)
        End Sub

        Public ReadOnly Property ParameterFields(Name As String) As ParameterField
            Get
                If Not Fields.ContainsKey(Name) Then Fields(Name) = New ParameterField
                Return Fields(Name)
            End Get
        End Property

        Public Sub ExportToDisk(FormatType As [Shared].ExportFormatType, Path As String)
            If FileName Is Nothing Then Throw New InvalidOperationException("Load report failed.")
            For Each Name In Declared
                If ParameterFields(Name).CurrentValues.Values.Count = 0 Then
                    Throw New InvalidOperationException("Missing parameter values: " & Name)
                End If
            Next
            Dim Lines As New List(Of String) From {"Report: " & FileName, "Format: " & FormatType.ToString()}
            For Each Item In Fields
                Lines.Add(Item.Key & ": " & String.Join(";", Item.Value.CurrentValues.Values.Select(Function(Value) If(TypeOf Value Is Date, CDate(Value).ToString("yyyy-MM-dd HH:mm:ss"), Value))))
            Next
            File.WriteAllLines(Path, Lines)
        End Sub

        Public Sub Close()
            FileName = Nothing
        End Sub

        Public Sub Dispose()
            Fields.Clear()
        End Sub
    End Class

End Namespace
