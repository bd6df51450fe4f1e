' Stand-in for the SiloFunctions web service and its SQL Server database. It answers the SOAP 1.1
' calls FetchRecords and ExecuteCommand over MariaDB in sql_mode MSSQL, rewriting only the T-SQL
' functions MariaDB lacks. SQL and answers travel TripleDES-encrypted, in FunctionBas's scheme and
' key text; FetchRecords answers rows in ADO's persisted XML format, or "" when the query fails.
Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports MySqlConnector

''' <summary>
''' Serves requests one at a time in an endless loop: each SOAP body's first element names the call,
''' its SQL text is decrypted and then rewritten, and the result is encrypted unless empty before it
''' goes into the response envelope. An exception anywhere in handling a request is written to
''' standard error and answered with status 500. Each call opens its own connection and sets
''' sql_mode first. ExecuteCommand answers OK or the exception's message, and FetchRecords leaves
''' NULL columns out of each row's attributes.
''' </summary>
Module Service
    Const Key As String = "<encryption-key>"
    Const SchemaNs As String = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00C04FD7ACC3"
    Const RowsetNs As String = "urn:schemas-microsoft-com:rowset"
    Const Envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><{0}Response xmlns=""http://tempuri.org/""><{0}Result>{1}</{0}Result></{0}Response></soap:Body></soap:Envelope>"

    Sub Main()
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(ConfigurationManager.AppSettings("Prefix"))
        Listener.Start()
        Do
            Dim Context = Listener.GetContext()
            Try
                Answer(Context)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Context.Response.StatusCode = 500
            End Try
            Context.Response.Close()
        Loop
    End Sub

    Sub Answer(Context As HttpListenerContext)
        Dim Request As New XmlDocument
        Request.Load(Context.Request.InputStream)
        Dim Method = CType(Request.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")(0).FirstChild, XmlElement)
        Dim Sql = Rewrite(Crypt(Method("SQL", "http://tempuri.org/").InnerText, False))
        Dim Result As String
        If Method.LocalName = "FetchRecords" Then
            Result = FetchRecords(Sql)
        ElseIf Method.LocalName = "ExecuteCommand" Then
            Result = ExecuteCommand(Sql)
        Else
            Throw New NotSupportedException(Method.LocalName)
        End If
        If Result <> "" Then Result = Crypt(Result, True)
        Dim Bytes = Encoding.UTF8.GetBytes(String.Format(Envelope, Method.LocalName, Result))
        Context.Response.ContentType = "text/xml; charset=utf-8"
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Function Crypt(Text As String, Encrypt As Boolean) As String
        Dim DES As New TripleDESCryptoServiceProvider With {.Mode = CipherMode.ECB}
        DES.Key = New MD5CryptoServiceProvider().ComputeHash(Encoding.ASCII.GetBytes(Key))
        If Encrypt Then
            Dim Plain = Encoding.UTF8.GetBytes(Text)
            Return Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(Plain, 0, Plain.Length))
        End If
        Dim Sealed = Convert.FromBase64String(Text)
        Return Encoding.UTF8.GetString(DES.CreateDecryptor().TransformFinalBlock(Sealed, 0, Sealed.Length))
    End Function

    ' T-SQL that MariaDB lacks: GETDATE() and DATEPART(dw, x); Sunday is 1 in both numberings.
    Function Rewrite(Sql As String) As String
        Sql = Regex.Replace(Sql, "GETDATE\s*\(\s*\)", "NOW()", RegexOptions.IgnoreCase)
        Return Regex.Replace(Sql, "DATEPART\s*\(\s*dw\s*,\s*((?:[^()]|\([^()]*\))*)\)", "DAYOFWEEK($1)", RegexOptions.IgnoreCase)
    End Function

    Function Open() As MySqlConnection
        Dim Connection As New MySqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
        Connection.Open()
        Using Mode As New MySqlCommand("SET sql_mode='MSSQL'", Connection)
            Mode.ExecuteNonQuery()
        End Using
        Return Connection
    End Function

    Function ExecuteCommand(Sql As String) As String
        Try
            Using Connection = Open(), Command As New MySqlCommand(Sql, Connection)
                Command.ExecuteNonQuery()
            End Using
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Function FetchRecords(Sql As String) As String
        Try
            Dim Text As New StringBuilder
            Using Connection = Open(), Command As New MySqlCommand(Sql, Connection), Reader = Command.ExecuteReader(),
                  Writer = XmlWriter.Create(Text, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                Writer.WriteStartElement("xml")
                Writer.WriteAttributeString("xmlns", "s", Nothing, SchemaNs)
                Writer.WriteAttributeString("xmlns", "rs", Nothing, RowsetNs)
                Writer.WriteAttributeString("xmlns", "z", Nothing, "#RowsetSchema")
                Writer.WriteStartElement("s", "Schema", SchemaNs)
                Writer.WriteAttributeString("id", "RowsetSchema")
                Writer.WriteStartElement("s", "ElementType", SchemaNs)
                Writer.WriteAttributeString("name", "row")
                Writer.WriteAttributeString("content", "eltOnly")
                For i = 0 To Reader.FieldCount - 1
                    Writer.WriteStartElement("s", "AttributeType", SchemaNs)
                    Writer.WriteAttributeString("name", Reader.GetName(i))
                    Writer.WriteAttributeString("number", RowsetNs, (i + 1).ToString())
                    Writer.WriteEndElement()
                Next
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteStartElement("rs", "data", RowsetNs)
                While Reader.Read()
                    Writer.WriteStartElement("z", "row", "#RowsetSchema")
                    For i = 0 To Reader.FieldCount - 1
                        If Not Reader.IsDBNull(i) Then Writer.WriteAttributeString(Reader.GetName(i), Convert.ToString(Reader.GetValue(i), CultureInfo.InvariantCulture))
                    Next
                    Writer.WriteEndElement()
                End While
            End Using
            Return Text.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
