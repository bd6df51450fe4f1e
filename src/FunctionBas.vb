Imports System.Data.SqlClient
Imports System.IO
Imports ADODB
Imports Microsoft.VisualBasic.Strings
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net
Imports System.Net.Mail


Public Class FunctionBas

    Dim conSQL As Connection
    Public SF As ActiveService.SiloFunctions

    ''' <summary>
    ''' Builds a new service proxy on every call with a 240000 ms (four minute) timeout;
    ''' RecordsetCreator and ExecuteCommand call this before each request, so SF is replaced each
    ''' time and never reused across requests.
    ''' </summary>
    Sub ConnectServer()
        Try

            SF = New ActiveService.SiloFunctions

            SF.Timeout = 240000

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
    End Sub

    Sub Feedback(Message As String)
        Try

        Catch ex As Exception

        End Try
    End Sub

#Region "DB Functions"

    ''' <summary>
    ''' Encrypts the SQL text, sends it to the service's FetchRecords, decrypts the XML reply and
    ''' loads it into an ADODB recordset. An empty reply, or any failure, returns a new recordset
    ''' that was never opened, so callers must expect that rather than an open, empty one.
    ''' </summary>
    Function RecordsetCreator(ByVal SQL As String, Optional Product As String = "") As ADODB.Recordset
        Dim DSet As New Recordset
        Dim sXML As String = ""
        ' SQL is overwritten with ciphertext below, so the plain text is kept here to pass on.
        Dim OriginalSQL As String = SQL
        Try
            ConnectServer()
            SQL = EncryptTripleDES(SQL, "<encryption-key>")
            sXML = SF.FetchRecords(SQL)
            ' An empty reply means no data; decryption is skipped because an empty string decodes
            ' to zero bytes and cannot pass TripleDES padding.
            If sXML = "" Then
                Return DSet
            Else
                sXML = DecryptTripleDES(sXML, "<encryption-key>")
                DSet = RecordsetFromXMLString(sXML, OriginalSQL)
            End If
        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        Return DSet
    End Function

    ''' <summary>
    ''' Derives the key as the MD5 hash of the ASCII bytes of sKey (16 bytes, a two-key TripleDES
    ''' key). ECB mode needs no IV, so equal inputs always give equal ciphertext. Text is UTF-8,
    ''' padded to 8-byte blocks, and returned as Base64. For example, 10 bytes pad to 16 bytes and
    ''' give 24 Base64 characters. The key and mode must match DecryptTripleDES and the service.
    ''' </summary>
    Function EncryptTripleDES(ByVal sIn As String, ByVal sKey As String) As String
        Dim DES As New TripleDESCryptoServiceProvider
        Dim hashMD5 As New MD5CryptoServiceProvider
        DES.Key = hashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        DES.Mode = CipherMode.ECB
        Dim DESEncrypter As ICryptoTransform = DES.CreateEncryptor
        Dim Buffer As Byte() = Encoding.UTF8.GetBytes(sIn)
        Return Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function

    ''' <summary>
    ''' Mirrors EncryptTripleDES; text that is not Base64 or that has bad padding throws, and the
    ''' caller's Try catches it.
    ''' </summary>
    Function DecryptTripleDES(ByVal sOut As String, ByVal sKey As String) As String
        Dim DES As New TripleDESCryptoServiceProvider
        Dim hashMD5 As New MD5CryptoServiceProvider
        DES.Key = hashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        DES.Mode = CipherMode.ECB
        Dim DESDEcrypter As ICryptoTransform = DES.CreateDecryptor
        Dim Buffer As Byte() = Convert.FromBase64String(sOut)
        Return Encoding.UTF8.GetString(DESDEcrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function

    ''' <summary>
    ''' Writes the XML into a text-mode ADODB stream and opens the recordset from it. If anything
    ''' throws, the function value is never assigned and Nothing is returned.
    ''' </summary>
    Function RecordsetFromXMLString(sXML As String, MySQL As String) As ADODB.Recordset
        Try
            Dim ASt As New ADODB.Stream
            ASt.Open()
            ASt.WriteText(sXML)
            ' WriteText leaves the position at the end, so it is rewound here or Open would read
            ' nothing.
            ASt.Position = 0

            Dim RNw As New ADODB.Recordset
            RNw.Open(ASt)
            ASt.Close()
            ASt = Nothing
            RecordsetFromXMLString = RNw
            RNw = Nothing
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns "OK" when the service accepts the command and the service's text prefixed with
    ''' "Error 5532433: " otherwise. If an exception occurs before the reply is decrypted, it
    ''' returns an empty string.
    ''' </summary>
    Function ExecuteCommand(SQL As String, Optional Product As String = "") As String
        Dim ReturnText As String = ""
        Try
            ConnectServer()
            ' Every "NaN" in the text is replaced, including any inside string literals or
            ' identifiers, not only numeric values.
            SQL = SQL.Replace("NaN", "0")
            SQL = EncryptTripleDES(SQL, "<encryption-key>")
            Dim sXML As String = ""
            sXML = SF.ExecuteCommand(SQL)
            sXML = DecryptTripleDES(sXML, "<encryption-key>")
            ReturnText = sXML
            If sXML = "OK" Then

            Else
                ReturnText = "Error 5532433: " & sXML
                Return ReturnText
            End If
        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        Return ReturnText
    End Function


    ''' <summary>
    ''' Returns KeyField from the first row where FieldName equals the cleaned Criteria. For
    ''' example, a Criteria of A'B gives Where Name = 'A''B'. Returns "0" when no row matches, the
    ''' value is empty, or any step throws. A DBNull value fails the string conversion, is caught,
    ''' and also gives "0".
    ''' </summary>
    Function RetrieveValue(TableName As String, FieldName As String, KeyField As String, Criteria As String, Product As String) As String
        Dim RetVal As String = ""
        Try
            Criteria = CleanString(Criteria)
            Dim SQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"
            Dim RS As Recordset = RecordsetCreator(SQL, Product)

            If RS.EOF = False Then
                RetVal = RS.Fields(KeyField).Value
            End If

            RS.Close()
        Catch ex As Exception

        End Try
        If RetVal = "" Then RetVal = "0"
        Return RetVal
    End Function


    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a SQL literal. Unless Script is set, it
    ''' also drops % and turns &amp; into "and". It always removes double quotes, removes hyphens
    ''' when bCapture is set, then trims. Example: ` 50% "A&amp;B's" ` becomes `50 AandB''s`. A
    ''' Nothing input throws on Replace, is caught, and returns Nothing.
    ''' </summary>
    Function CleanString(Raw As String, Optional IsMail As Boolean = False, Optional Script As Boolean = False, Optional bCapture As Boolean = False) As String
        Dim RetVal As String = ""
        Try
            RetVal = Raw

            RetVal = RetVal.Replace("'", "''")
            If Script = False Then RetVal = RetVal.Replace("%", "")
            If Script = False Then RetVal = RetVal.Replace("&", "and")
            RetVal = RetVal.Replace(Chr(34), "")
            If bCapture = True Then RetVal = RetVal.Replace("-", "")
            RetVal = Trim(RetVal)

        Catch ex As Exception

        End Try
        Return RetVal

    End Function

#End Region


#Region "ReportPortal"

    ''' <summary>
    ''' Loads a Crystal report, logs on, binds the semicolon-separated names and values by position,
    ''' then exports a PDF. It returns the download URL only when no error text was collected;
    ''' otherwise it returns the accumulated error messages.
    ''' </summary>
    Public Function PortalReport(ReportPath As String, FileName As String, RawParamNames As String, RawParamValues As String) As String
        Dim ReturnText As String = ""
        Try
            Dim CrystalReport As New ReportDocument
            Dim ParamNames As String() = RawParamNames.Split(";")
            Dim ParamValues As String() = RawParamValues.Split(";")

            Try
                CrystalReport.Load(ReportPath)



            Catch ex As Exception
                ReturnText = ReturnText & "REPORT ERROR 8: " & ex.Message
            End Try
            Try
                Dim User As String = "sa"
                Dim Password As String = "<db-password>"
                CrystalReport.SetDatabaseLogon(User, Password)
            Catch ex As Exception
                ReturnText = ReturnText & "REPORT ERROR 9: " & ex.Message
            End Try
            ' If there are fewer values than names, the extra names throw IndexOutOfRange and are
            ' caught one by one.
            For i As Integer = 0 To ParamNames.Length - 1
                Try
                    Dim PN As String = ParamNames(i)
                    Dim PV As String = ParamValues(i)

                    ' FromDate and EndDate are converted to Date and names starting with "ID" to
                    ' Double, using VB's culture-dependent string conversion. All other parameters
                    ' pass as strings.
                    If PN = "FromDate" Then
                        Dim dt As Date = PV
                        CrystalReport.ParameterFields(PN).CurrentValues.AddValue(dt)
                    Else
                        If PN = "EndDate" Then
                            Dim dt As Date = PV
                            CrystalReport.ParameterFields(PN).CurrentValues.AddValue(dt)
                        Else
                            If Left(PN, 2) = "ID" Then
                                Dim ID As Double = PV
                                CrystalReport.ParameterFields(PN).CurrentValues.AddValue(ID)
                            Else
                                CrystalReport.ParameterFields(PN).CurrentValues.AddValue(PV)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' This assignment replaces any earlier text, so only the latest parameter
                    ' error is kept.
                    ReturnText = "REPORT ERROR 8: " & ex.Message
                End Try
            Next
            Try
                Dim crFormatTypeOption As ExportFormatType

                crFormatTypeOption = ExportFormatType.PortableDocFormat
                Dim ExportPath As String = "D:\Projects\ActiveTrack\Exports\" & FileName & ".pdf"
                If Not System.IO.Directory.Exists("D:\Projects\ActiveTrack\Exports") Then
                    System.IO.Directory.CreateDirectory("D:\Projects\ActiveTrack\Exports")
                End If
                CrystalReport.ExportToDisk(crFormatTypeOption, ExportPath)
                ' The file may already have been exported when earlier errors exist; in that case
                ' the caller gets the error text, not the URL.
                If ReturnText = "" Then ReturnText = "http://192.168.10.21:81/Exports/" & FileName & ".pdf"
            Catch ex As Exception
                ReturnText = ReturnText & "REPORT ERROR 10 " & ex.Message
            Finally
                ' Runs whether or not the export succeeded, so the loaded report is always
                ' released.
                CrystalReport.Close()
                CrystalReport.Dispose()
            End Try

        Catch ex As Exception
            ReturnText = ReturnText & "ERROR 1: " & ex.Message
        End Try
        Return ReturnText

    End Function

    ''' <summary>
    ''' Returns "OK" on success and the exception message if sending fails. If building the message
    ''' fails, it writes the exception text to the matching Reportschedulers row and returns that
    ''' text.
    ''' </summary>
    Public Function SendMail(Recipient As String, MailBCC As String, Body As String, Subject As String, IDReportschedulers As String, MyClient As String, DocPath As String) As String


        Try
            Dim RetVal As String = "OK"
            Dim smtp As New SmtpClient()
            smtp.UseDefaultCredentials = False
            smtp.Credentials = New System.Net.NetworkCredential("noreply@mailer.example", "<smtp-password>")
            smtp.Host = My.Settings.SmtpHost
            smtp.Port = My.Settings.SmtpPort
            smtp.EnableSsl = False
            Dim mail As New System.Net.Mail.MailMessage
            With mail
                If Recipient.Contains(";") = True Then
                    ' Splits on both spaces and semicolons, so "a@x; b@y" yields "a@x", "", and
                    ' "b@y"; the empty entry is skipped.
                    Dim MailReceivers As String() = Recipient.Split(" "c, ";"c)
                    For Each Receiver As String In MailReceivers
                        If Receiver <> "" Then
                            .To.Add(Receiver)
                        End If
                    Next
                Else
                    .To.Add(Recipient)
                End If
                ' The attachment constructor opens DocPath, so a missing file throws here and goes
                ' to the outer Catch.
                Dim attachement As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(DocPath)
                mail.Attachments.Add(attachement)
                .IsBodyHtml = True
                .Body = Body
                .Subject = Subject
                .From = New System.Net.Mail.MailAddress("noreply@mailer.example")
            End With
            ' "-" is the marker for no BCC address.
            If MailBCC <> "-" Then
                mail.Bcc.Add(MailBCC)
            End If
            ' Send failures are caught separately, so they are returned to the caller but not
            ' written to Reportschedulers.
            Try
                smtp.Send(mail)
            Catch ex As Exception
                RetVal = ex.Message
            End Try
            mail.Dispose()
            smtp.Dispose()
            Return RetVal
        Catch ex As Exception

            ' CleanString doubles the quotes in the exception text so it fits inside the SQL
            ' literal.
            ExecuteCommand("Update Reportschedulers set Message='" & CleanString(ex.ToString) & "' where IDReportschedulers='" & CleanString(IDReportschedulers) & "'", MyClient)
            Return ex.ToString
        End Try

    End Function
#End Region

End Class
