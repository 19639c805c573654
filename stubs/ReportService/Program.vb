' Stands in for the report-upload SOAP server (web service "ReportUploaderSoap", namespace http://tempuri.org/) that
' WelvoVia's ReportService.ReportUploader proxy calls. An HttpListener on 127.0.0.1 answers the proxy's SOAP 1.1 operations
' (POST <any path>.asmx, e.g. /ReportService.asmx), keeps accounts, users and uploaded pages with their images on disk,
' and serves an uploaded page at GET /page/<id> (its images at .../ShowPicture.aspx?WebPageId=<id>&PictureID=<n>,
' the address the uploaded HTML names relative to the page).
' Usage: ReportService.StandIn.exe [port] [dataFolder] [licenses=N]   (defaults: 8731, ./ReportServiceData, 0)
' licenses=N is the licence count a newly created account gets (none unless given); no account is made for the
' unregistered product's serial "Unregistered". store.xml in the data folder holds accounts (Licenses, optional
' Expires = yyyy-MM-dd, Category list) and users (Active) and may be edited while stopped.
Imports <xmlns:t="http://tempuri.org/">
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">

Namespace ReportServiceStandIn

    Public Module Program

        Private ReadOnly T As XNamespace = "http://tempuri.org/"
        Private DataFolder As String
        Private StoreFile As String
        Private Store As XElement
        Private DefaultLicenses As Integer = 0

        Public Function Main(args As String()) As Integer
            Dim port = 8731, n As Integer
            DataFolder = "ReportServiceData"
            For Each a In args
                If a.StartsWith("licenses=", StringComparison.OrdinalIgnoreCase) Then
                    DefaultLicenses = Integer.Parse(a.Substring(9))
                ElseIf Integer.TryParse(a, n) Then
                    port = n
                Else
                    DataFolder = a
                End If
            Next
            DataFolder = Path.GetFullPath(DataFolder)
            Directory.CreateDirectory(Path.Combine(DataFolder, "pages"))
            StoreFile = Path.Combine(DataFolder, "store.xml")
            Store = If(File.Exists(StoreFile), XElement.Load(StoreFile), <ReportService/>)

            Dim listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Console.WriteLine("Report service stand-in listening on http://127.0.0.1:{0}/ReportService.asmx, data in {1}", port, DataFolder)
            Do
                Dim ctx = listener.GetContext()
                Try
                    Answer(ctx)
                Catch ex As Exception
                    Console.Error.WriteLine("{0} {1}: {2}", ctx.Request.HttpMethod, ctx.Request.RawUrl, ex.Message)
                    Try
                        Send(ctx, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message))
                    Catch
                    End Try
                End Try
                Try
                    ctx.Response.Close()
                Catch
                End Try
            Loop
        End Function

        Private Sub Answer(ctx As HttpListenerContext)
            Dim req = ctx.Request, urlPath = req.Url.AbsolutePath
            If req.HttpMethod = "POST" AndAlso urlPath.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase) Then
                AnswerSoap(ctx)
            ElseIf req.HttpMethod = "GET" AndAlso urlPath.EndsWith("/ShowPicture.aspx", StringComparison.OrdinalIgnoreCase) Then
                Dim folder = PageFolder(req.QueryString("WebPageId")), number As Integer
                Dim file = If(folder Is Nothing OrElse Not Integer.TryParse(req.QueryString("PictureID"), number), Nothing, Path.Combine(folder, number & ".png"))
                If file Is Nothing OrElse Not IO.File.Exists(file) Then NotFound(ctx) Else Send(ctx, 200, "image/png", IO.File.ReadAllBytes(file))
            ElseIf req.HttpMethod = "GET" AndAlso urlPath.StartsWith("/page/", StringComparison.OrdinalIgnoreCase) Then
                Dim folder = PageFolder(urlPath.Substring(6).TrimEnd("/"c))
                If folder Is Nothing OrElse Not File.Exists(Path.Combine(folder, "page.xml")) Then
                    NotFound(ctx)
                    Return
                End If
                Dim p = XElement.Load(Path.Combine(folder, "page.xml"))
                Dim html = "<!DOCTYPE html>" & vbLf & "<html><head><meta charset=""utf-8"" /><title>" & WebUtility.HtmlEncode(p.<Title>.Value) &
                           "</title>" & vbLf & p.<Styles>.Value & "</head>" & vbLf & "<body>" & vbLf & p.<HTML>.Value & "</body></html>" & vbLf
                Send(ctx, 200, "text/html; charset=utf-8", New UTF8Encoding(False).GetBytes(html))
            Else
                NotFound(ctx)
            End If
        End Sub

        ' Document/literal wrapped: the body's first element names the operation and must match the SOAPAction header.
        Private Sub AnswerSoap(ctx As HttpListenerContext)
            Dim body = XDocument.Load(ctx.Request.InputStream).Root.<soap:Body>.Elements().FirstOrDefault()
            Dim action = If(ctx.Request.Headers("SOAPAction"), "").Trim().Trim(""""c)
            If body Is Nothing OrElse body.Name.Namespace <> T OrElse action <> T.NamespaceName & body.Name.LocalName Then
                Fault(ctx, "Server did not recognize the value of HTTP Header SOAPAction: " & action & ".")
                Return
            End If
            Dim op = body.Name.LocalName, result As Object
            Console.WriteLine(op)
            Try
                result = Dispatch(op, body)
            Catch ex As Exception
                Fault(ctx, ex.Message)
                Return
            End Try
            Dim response As New XElement(T + (op & "Response"), If(result Is Nothing, Nothing, New XElement(T + (op & "Result"), result)))
            SendEnvelope(ctx, 200, <soap:Envelope><soap:Body><%= response %></soap:Body></soap:Envelope>)
        End Sub

        Private Function Dispatch(op As String, c As XElement) As Object
            Dim arg = Function(name As String) CStr(c.Element(T + name))
            Select Case op
                Case "ValidateUser"
                    Return SerialStatus(FindAccount("SerialNumber", arg("SerialNumber")))
                Case "GetSNExpirationDate"
                    Return FindAccount("SerialNumber", arg("SerialNumber"))?.Attribute("Expires")?.Value
                Case "AccountExists"
                    Return FindAccount("SerialNumber", arg("SerialNumber"))?.Attribute("AccountId")?.Value
                Case "GetNumberOfLicenses"
                    Dim acct = FindAccount("AccountId", arg("AccountId"))
                    Return If(acct Is Nothing, 0, CInt(acct.@Licenses))
                Case "GetAccountUsers"
                    Return ActiveUsers(arg("AccountIdString")).Select(Function(u) New XElement(T + "User", Fields(u, "UserId", "Name", "AccountId"))).ToList()
                Case "GetCategoriesByAccountId"
                    Dim acct = FindAccount("AccountId", arg("AccountId"))
                    Return If(acct Is Nothing, New List(Of XElement), acct.<Category>.Select(Function(x) New XElement(T + "string", x.Value)).ToList())
                Case "UserExists"
                    Return FindUser(arg("SerialNumber"), arg("Name"))?.Attribute("UserId")?.Value
                Case "IsUserActive"
                    Dim user = FindUser(arg("SerialNumber"), arg("Name"))
                    Return user IsNot Nothing AndAlso IsActive(user)
                Case "CreateAccount"
                    Return Fields(CreateAccount(c.Element(T + "Account")), "AccountId", "CompanyName", "SerialNumber")
                Case "CreateUser"
                    Return Fields(CreateUser(c.Element(T + "User")), "UserId", "Name", "AccountId")
                Case "UploadHTML"
                    Return Upload(arg("AccountId"), arg("UserId"), c.Element(T + "Page"))
            End Select
            Throw New InvalidOperationException("Unknown operation " & op & ".")
        End Function

        ' An account is found by serial number or id; creating one for a serial number that has one returns that one.
        ' The unregistered product gets an account without an id: none is made.
        Private Function CreateAccount(a As XElement) As XElement
            If a Is Nothing Then Throw New ArgumentException("No account was sent.")
            Dim serial = CStr(a.Element(T + "SerialNumber"))
            If String.IsNullOrEmpty(serial) Then Throw New ArgumentException("An account needs a serial number.")
            If serial = "Unregistered" Then Return <Account/>
            Dim acct = FindAccount("SerialNumber", serial)
            If acct Is Nothing Then
                acct = <Account AccountId=<%= Guid.NewGuid().ToString() %> CompanyName=<%= If(CStr(a.Element(T + "CompanyName")), "") %>
                           SerialNumber=<%= serial %> Licenses=<%= DefaultLicenses %> Created=<%= DateTime.UtcNow.ToString("s") %>>
                           <Category>General</Category>
                       </Account>
                Store.Add(acct)
                SaveStore()
            End If
            Return acct
        End Function

        ' A user is one name in one account; active users may not outnumber the account's licences.
        Private Function CreateUser(u As XElement) As XElement
            If u Is Nothing Then Throw New ArgumentException("No user was sent.")
            Dim acct = FindAccount("AccountId", CStr(u.Element(T + "AccountId")))
            Dim name = CStr(u.Element(T + "Name"))
            If acct Is Nothing Then Throw New ArgumentException("The account does not exist.")
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("A user needs a name.")
            Dim user = Store.<User>.FirstOrDefault(Function(x) x.@AccountId = acct.@AccountId AndAlso String.Equals(x.@Name, name, StringComparison.OrdinalIgnoreCase))
            If user Is Nothing Then
                If ActiveUsers(acct.@AccountId).Count() >= CInt(acct.@Licenses) Then Throw New InvalidOperationException("The account has no free licence.")
                user = <User UserId=<%= Guid.NewGuid().ToString() %> AccountId=<%= acct.@AccountId %> Name=<%= name %> Active="true"/>
                Store.Add(user)
                SaveStore()
            End If
            Return user
        End Function

        Private Function Upload(accountId As String, userId As String, page As XElement) As Object
            Dim status = "Success", message As String = Nothing, id As Guid
            Dim acct = FindAccount("AccountId", accountId)
            Dim user = If(acct Is Nothing, Nothing, Store.<User>.FirstOrDefault(Function(x) x.@UserId = userId AndAlso x.@AccountId = accountId))
            Dim value = Function(name As String) If(page Is Nothing, Nothing, CStr(page.Element(T + name)))
            If acct Is Nothing Then
                status = "SerialNumberNotFound"
            ElseIf SerialStatus(acct) <> "Success" Then
                status = SerialStatus(acct)
            ElseIf user Is Nothing OrElse Not IsActive(user) Then
                status = "ErrorValidatingUser"
            ElseIf String.IsNullOrEmpty(value("Title")) Then
                status = "Error"
                message = "Report Title cannot be blank"
            ElseIf String.IsNullOrEmpty(value("Category")) Then
                status = "Error"
                message = "Category cannot be blank"
            ElseIf Not Guid.TryParse(value("Id"), id) Then
                status = "Error"
                message = "The page id must be a Guid"
            Else
                Try
                    Dim folder = Path.Combine(DataFolder, "pages", id.ToString())
                    Directory.CreateDirectory(folder)
                    Dim count = 0
                    For Each img In page.<t:Images>.<t:WebImage>
                        count += 1
                        File.WriteAllBytes(Path.Combine(folder, count & ".png"), Convert.FromBase64String(If(img.<t:Data>.Value, "")))
                    Next
                    Dim meta = <Page Id=<%= id.ToString() %> AccountId=<%= accountId %> UserId=<%= userId %> Images=<%= count %>
                                   Uploaded=<%= DateTime.UtcNow.ToString("s") %>/>
                    For Each f In {"Title", "Category", "Size", "RemoteComputerName", "DatabaseName", "UserName", "Styles", "HTML"}
                        meta.Add(New XElement(f, If(value(f), "")))
                    Next
                    meta.Save(Path.Combine(folder, "page.xml"))
                    If Not acct.<Category>.Any(Function(x) String.Equals(x.Value, value("Category"), StringComparison.OrdinalIgnoreCase)) Then
                        acct.Add(<Category><%= value("Category") %></Category>)
                        SaveStore()
                    End If
                    Console.WriteLine("  page {0} '{1}' stored with {2} image(s)", id, value("Title"), count)
                Catch ex As Exception
                    status = "Exception"
                    message = ex.Message
                End Try
            End If
            Return {If(message Is Nothing, Nothing, New XElement(T + "ExceptionMessage", message)), New XElement(T + "Status", status)}
        End Function

        Private Function SerialStatus(acct As XElement) As String
            If acct Is Nothing Then Return "SerialNumberNotFound"
            Dim expires As Date
            If Date.TryParse(acct.@Expires, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, expires) AndAlso expires < Date.Today Then Return "SerialNumberExpired"
            Return "Success"
        End Function

        Private Function FindAccount(attribute As String, value As String) As XElement
            If String.IsNullOrEmpty(value) Then Return Nothing
            Return Store.<Account>.FirstOrDefault(Function(x) CStr(x.Attribute(attribute)) = value)
        End Function

        Private Function FindUser(serial As String, name As String) As XElement
            Dim acct = FindAccount("SerialNumber", serial)
            If acct Is Nothing Then Return Nothing
            Return Store.<User>.FirstOrDefault(Function(x) x.@AccountId = acct.@AccountId AndAlso String.Equals(x.@Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function ActiveUsers(accountId As String) As IEnumerable(Of XElement)
            Return Store.<User>.Where(Function(x) x.@AccountId = accountId AndAlso IsActive(x))
        End Function

        Private Function IsActive(user As XElement) As Boolean
            Return Not String.Equals(user.@Active, "false", StringComparison.OrdinalIgnoreCase)
        End Function

        ' The stored attributes as the proxy's elements, in the order given.
        Private Function Fields(x As XElement, ParamArray names As String()) As List(Of XElement)
            Return names.Where(Function(n) x.Attribute(n) IsNot Nothing).Select(Function(n) New XElement(T + n, x.Attribute(n).Value)).ToList()
        End Function

        Private Function PageFolder(id As String) As String
            Dim g As Guid
            Return If(Guid.TryParse(id, g), Path.Combine(DataFolder, "pages", g.ToString()), Nothing)
        End Function

        Private Sub SaveStore()
            Store.Save(StoreFile)
        End Sub

        Private Sub Fault(ctx As HttpListenerContext, message As String)
            Console.WriteLine("  fault: " & message)
            SendEnvelope(ctx, 500, <soap:Envelope><soap:Body><soap:Fault><faultcode>soap:Server</faultcode>
                                                                 <faultstring><%= message %></faultstring><detail/></soap:Fault></soap:Body></soap:Envelope>)
        End Sub

        Private Sub SendEnvelope(ctx As HttpListenerContext, code As Integer, envelope As XElement)
            Dim xml = "<?xml version=""1.0"" encoding=""utf-8""?>" & envelope.ToString(SaveOptions.DisableFormatting)
            Send(ctx, code, "text/xml; charset=utf-8", New UTF8Encoding(False).GetBytes(xml))
        End Sub

        Private Sub NotFound(ctx As HttpListenerContext)
            Send(ctx, 404, "text/plain", Encoding.UTF8.GetBytes("Not found"))
        End Sub

        Private Sub Send(ctx As HttpListenerContext, code As Integer, contentType As String, data As Byte())
            ctx.Response.StatusCode = code
            ctx.Response.ContentType = contentType
            ctx.Response.ContentLength64 = data.Length
            ctx.Response.OutputStream.Write(data, 0, data.Length)
        End Sub

    End Module

End Namespace
