' Stands in for the maker's separate custom-tables product: its mail merge of custom-table records into a Word document
' (.docx written with NPOI's XWPF) or into e-mail messages (.eml files, one per record, to the linked contacts).
Imports Act.Framework.ComponentModel
Imports Act.Framework.CustomEntities
Imports NPOI.XWPF.UserModel

Namespace WelvoVia.Designer

    Public Class MergeToWord
        Public Enum MergeTypes
            Word
            Email
        End Enum

        Private ReadOnly _designer As Designer

        Public Sub New(designer As Designer)
            _designer = designer
        End Sub

        ''' <summary>The files written by the last merge.</summary>
        Public ReadOnly Property OutputFiles As New List(Of String)

        ''' <summary>Merges the records (CustomSubEntity objects) of the table. Template: an optional .docx (Word) or text file (Email)
        ''' whose «Field» or {Field} marks (display or column name) are filled per record; with none a list of all fields is written.</summary>
        Public Sub MergeToWord(entities As ArrayList, table As CustomTable, template As String, mergeType As MergeTypes)
            OutputFiles.Clear()
            If entities Is Nothing OrElse entities.Count = 0 OrElse table Is Nothing Then Return
            Dim folder = _designer.Settings("MergeFolder")
            Directory.CreateDirectory(folder)
            Dim stamp = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
            Dim fds = table.Manager.GetCustomEntityFieldDescriptors()
            Dim baseName = Path.Combine(folder, table.Name.Replace(" ", "") & "-" & stamp)
            If mergeType = MergeTypes.Word Then
                OutputFiles.Add(WriteWord(entities, table, fds, template, baseName & ".docx"))
            Else
                For i = 0 To entities.Count - 1
                    OutputFiles.Add(WriteEmail(CType(entities(i), CustomSubEntity), table, fds, template, baseName & "-" & (i + 1) & ".eml"))
                Next
            End If
            If String.Equals(_designer.Settings("OpenMergedFiles"), "True", StringComparison.OrdinalIgnoreCase) Then
                For Each f In OutputFiles
                    Try
                        Process.Start(f)
                    Catch ex As Exception
                        Trace.WriteLine("Merged file written (no viewer): " & f)
                    End Try
                Next
            End If
        End Sub

        Private Function WriteWord(entities As ArrayList, table As CustomTable, fds As DBFieldDescriptor(), template As String, file As String) As String
            Dim templateTexts As List(Of String) = Nothing
            If Not String.IsNullOrEmpty(template) AndAlso System.IO.File.Exists(template) Then
                Using s = System.IO.File.OpenRead(template)
                    templateTexts = New XWPFDocument(s).Paragraphs.Select(Function(p) p.Text).ToList()
                End Using
            End If
            Dim doc As New XWPFDocument()
            For i = 0 To entities.Count - 1
                Dim e = CType(entities(i), CustomSubEntity)
                If templateTexts IsNot Nothing Then
                    For Each t In templateTexts
                        doc.CreateParagraph().CreateRun().SetText(Fill(t, e, fds))
                    Next
                Else
                    Dim head = doc.CreateParagraph().CreateRun()
                    head.SetText(table.DisplayName & ": " & e.ToString())
                    head.IsBold = True
                    head.FontSize = 14
                    Dim linked = LinkedContacts(e)
                    If linked <> "" Then doc.CreateParagraph().CreateRun().SetText("Linked to: " & linked)
                    Dim grid = doc.CreateTable(fds.Length, 2)
                    For r = 0 To fds.Length - 1
                        grid.GetRow(r).GetCell(0).SetText(fds(r).DisplayName)
                        grid.GetRow(r).GetCell(1).SetText(ValueText(fds(r), e))
                    Next
                End If
                If i < entities.Count - 1 Then doc.CreateParagraph().CreateRun().AddBreak(BreakType.PAGE)
            Next
            Using s = System.IO.File.Create(file)
                doc.Write(s)
            End Using
            Return file
        End Function

        Private Function WriteEmail(e As CustomSubEntity, table As CustomTable, fds As DBFieldDescriptor(), template As String, file As String) As String
            Dim fw = _designer.ActFwk
            Dim emailField = fw.Contacts.GetFieldDescriptor("EMAIL")
            Dim rcpt As New List(Of String)
            For Each c As Act.Framework.Contacts.Contact In e.GetContacts(Nothing)
                Dim addr = If(emailField Is Nothing, "", CStr(emailField.GetValue(c)))
                If addr <> "" Then rcpt.Add(Header(c.FullName) & " <" & addr & ">")
            Next
            Dim body As String
            If Not String.IsNullOrEmpty(template) AndAlso System.IO.File.Exists(template) Then
                body = Fill(System.IO.File.ReadAllText(template), e, fds)
            Else
                Dim sb As New StringBuilder()
                For Each fd In fds
                    sb.Append(fd.DisplayName).Append(": ").AppendLine(ValueText(fd, e))
                Next
                body = sb.ToString()
            End If
            Dim zone = DateTime.Now.ToString("zzz", CultureInfo.InvariantCulture).Replace(":", "")
            Dim m As New StringBuilder()
            m.Append("X-Unsent: 1" & vbCrLf)
            If fw.CurrentUser IsNot Nothing Then
                Dim own = If(fw.CurrentUser.Contact Is Nothing OrElse emailField Is Nothing, "", CStr(emailField.GetValue(fw.CurrentUser.Contact)))
                m.Append("From: " & Header(fw.CurrentUser.DisplayName) & If(own = "", "", " <" & own & ">") & vbCrLf)
            End If
            m.Append("To: " & String.Join(", ", rcpt) & vbCrLf)
            m.Append("Subject: " & Header(table.DisplayName & ": " & e.ToString()) & vbCrLf)
            m.Append("Date: " & DateTime.Now.ToString("ddd, dd MMM yyyy HH:mm:ss ", CultureInfo.InvariantCulture) & zone & vbCrLf)
            m.Append("MIME-Version: 1.0" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf)
            m.Append(body.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
            System.IO.File.WriteAllText(file, m.ToString(), New UTF8Encoding(False))
            Return file
        End Function

        ''' <summary>An RFC 2047 encoded word where the text is not plain ASCII.</summary>
        Private Shared Function Header(text As String) As String
            If text.All(Function(ch) AscW(ch) >= 32 AndAlso AscW(ch) < 127) Then Return text
            Return "=?utf-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(text)) & "?="
        End Function

        Private Shared Function LinkedContacts(e As CustomSubEntity) As String
            Dim names As New List(Of String)
            For Each c As Act.Framework.Contacts.Contact In e.GetContacts(Nothing)
                names.Add(c.FullName)
            Next
            Return String.Join(", ", names)
        End Function

        Private Shared Function Fill(text As String, e As CustomSubEntity, fds As DBFieldDescriptor()) As String
            For Each fd In fds
                Dim v = ValueText(fd, e)
                For Each key In {fd.DisplayName, fd.Name.Substring(fd.Name.LastIndexOf("."c) + 1)}
                    text = text.Replace("«" & key & "»", v).Replace("{" & key & "}", v)
                Next
            Next
            Return text
        End Function

        Friend Shared Function ValueText(fd As DBFieldDescriptor, e As Object) As String
            Dim v As Object
            Try
                v = fd.GetValue(e)
            Catch ex As ArgumentException
                Return ""
            End Try
            If v Is Nothing Then Return ""
            If TypeOf v Is DateTime Then
                Dim d = CDate(v)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToShortDateString(), d.ToString("g"))
            End If
            If TypeOf v Is Decimal Then Return CDec(v).ToString("N2")
            Return v.ToString()
        End Function
    End Class

End Namespace
