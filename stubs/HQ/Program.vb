' Stand-in for the HQ web service (login, genannexture, getannexture on 127.0.0.1), written for VATGenerator's calls only.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Module Program
    Private Const BasePath As String = "/AlreLin_HQ/rest/vatreport/"
    Private ReadOnly Sep As String() = {";$"}

    ' One login. genannexture fills in the period and group; Polls counts the getannexture calls (-1 before genannexture).
    Private Class HQRequest
        Public Token As String
        Public OutletId As String
        Public FromDate As Date
        Public ToDate As Date
        Public GroupCode As String
        Public Polls As Integer = -1
    End Class

    Private dataDir As String
    Private ReadOnly requests As New Dictionary(Of Integer, HQRequest)
    Private lastRequestId As Integer = 1000

    Sub Main(args As String())
        dataDir = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "data"))
        Dim port = File.ReadAllLines(Path.Combine(dataDir, "settings")).First(Function(l) l.StartsWith("port=")).Substring(5).Trim()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("HQ stand-in listening on 127.0.0.1:" & port & ", data in " & Path.GetFullPath(dataDir))
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
                Try
                    Reply(ctx, 500, "text/plain", ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim name = req.Url.AbsolutePath
        Console.WriteLine(req.HttpMethod & " " & req.Url.PathAndQuery)
        If req.HttpMethod = "POST" AndAlso name = BasePath & "login" Then
            ReplyJson(ctx, Login(ReadBody(req)))
        ElseIf req.HttpMethod = "POST" AndAlso name = BasePath & "genannexture" Then
            ReplyJson(ctx, GenAnnexture(ReadBody(req)))
        ElseIf req.HttpMethod = "GET" AndAlso name = BasePath & "getannexture" Then
            GetAnnexture(ctx)
        Else
            Reply(ctx, 404, "text/plain", "Not found")
        End If
    End Sub

    ' Body: {"USERNAME":..,"PASSWORD":<upper-case MD5 hex>,"OUTLETID":..}; the program strips the brackets of its JSON array.
    Private Function Login(body As JsonElement) As Dictionary(Of String, Object)
        Dim user = Field(body, "USERNAME")
        Dim pass = Field(body, "PASSWORD")
        If Not Records("users").Any(Function(u) u(0) = user AndAlso String.Equals(Md5Hex(u(1)), pass, StringComparison.OrdinalIgnoreCase)) Then
            Return Failure("Invalid username or password")
        End If
        Dim outlet = Field(body, "OUTLETID")
        If FindOutlet(outlet) Is Nothing Then Return Failure("Invalid outlet id " & outlet)
        lastRequestId += 1
        Dim r As New HQRequest With {.Token = Guid.NewGuid().ToString("N"), .OutletId = outlet}
        requests(lastRequestId) = r
        Dim areas As New List(Of Object)
        For Each area In Records("areas").GroupBy(Function(a) a(0))
            Dim groups = area.Select(Function(a) CObj(New Dictionary(Of String, Object) From {{"GROUPCODE", CInt(a(2))}, {"GROUPNAME", a(3)}})).ToList()
            areas.Add(New Dictionary(Of String, Object) From {{"VATAREACODE", CInt(area.Key)}, {"VATAREANAME", area.First()(1)}, {"GROUPS", groups}})
        Next
        Return New Dictionary(Of String, Object) From {{"STATUS", "SUCCESS"}, {"REQUESTID", lastRequestId}, {"AUTHTOKEN", r.Token}, {"VATAREADETAILS", areas}}
    End Function

    ' Body: {"AUTHTOKEN","REQUESTID","FROMDATE","TODATE" (yyyy-MM-dd),"VATAREACODE","GROUPCODE"}.
    Private Function GenAnnexture(body As JsonElement) As Dictionary(Of String, Object)
        Dim r = FindRequest(Field(body, "REQUESTID"), Field(body, "AUTHTOKEN"))
        If r Is Nothing Then Return Failure("Invalid request id or token")
        Dim area = Field(body, "VATAREACODE")
        Dim group = Field(body, "GROUPCODE")
        If Not Records("areas").Any(Function(a) a(0) = area AndAlso a(2) = group) Then Return Failure("Invalid vat area " & area & " or group " & group)
        r.FromDate = Date.ParseExact(Field(body, "FROMDATE"), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        r.ToDate = Date.ParseExact(Field(body, "TODATE"), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        r.GroupCode = group
        r.Polls = 0
        Dim o = FindOutlet(r.OutletId)
        Return New Dictionary(Of String, Object) From {{"STATUS", "SUCCESS"}, {"OUTLET_NAME", o(1)}, {"ADDRESS1", o(2)}, {"ADDRESS2", o(3)},
            {"ADDRESS3", o(4)}, {"TELEPHONE", o(5)}, {"TIN_NUMBER", o(6)}}
    End Function

    ' The first poll of a request answers 503 "IN PROGRESS", later polls the zip; a bad request id or token answers 500.
    Private Sub GetAnnexture(ctx As HttpListenerContext)
        Dim r = FindRequest(ctx.Request.QueryString("requestid"), ctx.Request.QueryString("token"))
        If r Is Nothing OrElse r.Polls < 0 Then
            Reply(ctx, 500, "text/plain", "Invalid request id or token")
            Return
        End If
        r.Polls += 1
        If r.Polls = 1 Then
            Reply(ctx, 503, "text/plain", "IN PROGRESS")
        Else
            Reply(ctx, 200, "application/zip", BuildZip(r))
        End If
    End Sub

    ' One <table>.csv per data/tables file: the header and rows without the GROUPCODE column, only the request's group, and
    ' where the table has a datetime column, only rows whose first datetime column lies in the period. Lines end in CRLF.
    Private Function BuildZip(r As HQRequest) As Byte()
        Using ms As New MemoryStream()
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                For Each table In Directory.GetFiles(Path.Combine(dataDir, "tables"), "*.csv").OrderBy(Function(f) f, StringComparer.Ordinal)
                    Dim lines = File.ReadAllLines(table)
                    Dim head = lines(0).Split(Sep, StringSplitOptions.None)
                    Dim dateCol = Array.FindIndex(head, Function(h) h.Trim().EndsWith(" datetime", StringComparison.OrdinalIgnoreCase))
                    Dim text As New StringBuilder(String.Join(";$", head.Skip(1)) & vbCrLf)
                    For Each line In lines.Skip(1).Where(Function(l) l <> "")
                        Dim f = line.Split(Sep, StringSplitOptions.None)
                        If f(0) <> r.GroupCode Then Continue For
                        If dateCol >= 0 Then
                            Dim d = Date.ParseExact(f(dateCol), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                            If d < r.FromDate OrElse d > r.ToDate Then Continue For
                        End If
                        text.Append(String.Join(";$", f.Skip(1)) & vbCrLf)
                    Next
                    Using w As New StreamWriter(zip.CreateEntry(Path.GetFileName(table)).Open(), New UTF8Encoding(False))
                        w.Write(text.ToString())
                    End Using
                Next
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Private Function FindRequest(id As String, token As String) As HQRequest
        Dim n As Integer
        Dim r As HQRequest = Nothing
        If Integer.TryParse(id, n) AndAlso requests.TryGetValue(n, r) AndAlso r.Token = token Then Return r
        Return Nothing
    End Function

    Private Function FindOutlet(id As String) As String()
        Return Records("outlets").FirstOrDefault(Function(o) o(0) = id)
    End Function

    ' Lines of a data file split on |, without blank lines and # comments.
    Private Function Records(name As String) As List(Of String())
        Return File.ReadAllLines(Path.Combine(dataDir, name)).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).
            Select(Function(l) l.Split("|"c).Select(Function(s) s.Trim()).ToArray()).ToList()
    End Function

    Private Function ReadBody(req As HttpListenerRequest) As JsonElement
        Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
            Dim root = JsonDocument.Parse(sr.ReadToEnd()).RootElement
            Return If(root.ValueKind = JsonValueKind.Array, root(0), root)
        End Using
    End Function

    Private Function Field(o As JsonElement, name As String) As String
        Dim v As JsonElement
        If o.ValueKind = JsonValueKind.Object AndAlso o.TryGetProperty(name, v) Then Return v.ToString()
        Return ""
    End Function

    Private Function Md5Hex(text As String) As String
        Return Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(text)))
    End Function

    Private Function Failure(message As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"STATUS", "FAILURE"}, {"MESSAGE", message}}
    End Function

    Private Sub ReplyJson(ctx As HttpListenerContext, answer As Dictionary(Of String, Object))
        Reply(ctx, 200, "application/json", JsonSerializer.Serialize(answer))
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, contentType As String, body As String)
        Reply(ctx, status, contentType, Encoding.UTF8.GetBytes(body))
    End Sub

    ' 503 goes out as "Server Unavailable": the program looks for "(503) Server Unavailable" in the WebException message.
    Private Sub Reply(ctx As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        Dim res = ctx.Response
        res.StatusCode = status
        If status = 503 Then res.StatusDescription = "Server Unavailable"
        res.ContentType = contentType
        ' The zip streams out chunked, with no Content-Length, as a file download from a servlet does.
        If contentType = "application/zip" Then res.SendChunked = True Else res.ContentLength64 = body.Length
        res.OutputStream.Write(body, 0, body.Length)
        res.Close()
    End Sub
End Module
