' Stand-in for ADO (a COM library, Windows only): the members FunctionBas calls, over ADO's
' persisted XML format (s:Schema field list, one z:row element a row).
Imports System.Collections.Generic
Imports System.Xml

''' <summary>
''' This stub's Connection is empty, while ADO's Connection has members such as Open and Execute.
''' </summary>
Public Class Connection
End Class

Public Class Stream
    Private Text As New System.Text.StringBuilder

    Public Property Position As Integer

    Public Sub Open()
        Text.Clear()
        Position = 0
    End Sub

    Public Sub WriteText(Data As String)
        Text.Append(Data)
        Position = Text.Length
    End Sub

    Friend Function ReadText() As String
        Return Text.ToString(Position, Text.Length - Position)
    End Function

    Public Sub Close()
        Text.Clear()
    End Sub
End Class

Public Class Field
    Public Property Value As Object
End Class

Public Class Recordset
    Private Names As New List(Of String)
    Private Rows As List(Of Dictionary(Of String, Object))
    Private Index As Integer

    Public Sub Open(Source As Stream)
        Const SchemaNs As String = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00C04FD7ACC3"
        Dim Doc As New XmlDocument
        Doc.LoadXml(Source.ReadText())
        Names.Clear()
        For Each Attribute As XmlElement In Doc.GetElementsByTagName("AttributeType", SchemaNs)
            Names.Add(Attribute.GetAttribute("name"))
        Next
        Rows = New List(Of Dictionary(Of String, Object))
        For Each Row As XmlElement In Doc.GetElementsByTagName("row", "#RowsetSchema")
            Dim Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each Name As String In Names
                Values(Name) = If(Row.HasAttribute(Name), CObj(Row.GetAttribute(Name)), DBNull.Value)
            Next
            Rows.Add(Values)
        Next
        Index = 0
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            If Rows Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Return Index >= Rows.Count
        End Get
    End Property

    Public ReadOnly Property Fields(Name As String) As Field
        Get
            Return New Field With {.Value = Rows(Index)(Name)}
        End Get
    End Property

    ''' <summary>
    ''' Past the last row this only moves the index, whereas ADO raises an error when MoveNext is
    ''' called at EOF.
    ''' </summary>
    Public Sub MoveNext()
        Index += 1
    End Sub

    Public Sub Close()
        Rows = Nothing
    End Sub
End Class
