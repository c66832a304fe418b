' Stand-in for the vendor's web services that the program reaches over HTTP, which this machine
' cannot reach: licence activation (TLicense.DownloadLicenseFile, GET <activationUrl>/<userid>-<key>),
' update check and download (DblUpdater, GET <updaterUrl>/version.xml and the file its href names) and
' error reports (TExceptionDlg.EnvoyerRapportErreur, WebClient.UploadFile POST of the report file to
' the appSetting dbl.UrlRapportsErreurs). One HTTP server on 127.0.0.1:<port>:
'   /activation/...  always refuses: 403 and no licence document, which DownloadLicenseFile reads as
'                    a failed activation (it returns False);
'   /updates/<name>  GET serves the file <folder>/updates/<name> (version.xml and the file it names);
'   /reports         POST stores each upload (the file part of a multipart/form-data body, or the raw
'                    body) as a new file in <folder>/reports.
' The program's settings point there: activationUrl = http://127.0.0.1:<port>/activation/licenses,
' updaterUrl = http://127.0.0.1:<port>/updates, dbl.UrlRapportsErreurs = http://127.0.0.1:<port>/reports.

Public Class WebServicesServer

    Private ReadOnly m_listener As New System.Net.HttpListener()
    Private ReadOnly m_updatesDir As String
    Private ReadOnly m_reportsDir As String
    Private m_thread As System.Threading.Thread
    Private m_count As Integer

    Public Sub New(ByVal port As Integer, ByVal folder As String)
        m_updatesDir = System.IO.Path.Combine(System.IO.Path.GetFullPath(folder), "updates")
        m_reportsDir = System.IO.Path.Combine(System.IO.Path.GetFullPath(folder), "reports")
        System.IO.Directory.CreateDirectory(m_updatesDir)
        System.IO.Directory.CreateDirectory(m_reportsDir)
        m_listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
    End Sub

    Public ReadOnly Property UpdatesDirectory() As String
        Get
            Return m_updatesDir
        End Get
    End Property

    Public ReadOnly Property ReportsDirectory() As String
        Get
            Return m_reportsDir
        End Get
    End Property

    ''' <summary>
    ''' Starts answering on a background thread (for a caller in the same process).
    ''' </summary>
    Public Shared Function Start(ByVal port As Integer, ByVal folder As String) As WebServicesServer
        Dim srv As New WebServicesServer(port, folder)
        srv.m_listener.Start()
        srv.m_thread = New System.Threading.Thread(AddressOf srv.Run)
        srv.m_thread.IsBackground = True
        srv.m_thread.Start()
        Return srv
    End Function

    ''' <summary>
    ''' Answers until the process is stopped (the command `serve`).
    ''' </summary>
    Public Shared Sub Serve(ByVal port As Integer, ByVal folder As String)
        Dim srv As New WebServicesServer(port, folder)
        srv.m_listener.Start()
        Console.WriteLine("web services on http://127.0.0.1:{0}/ (updates: {1}, reports: {2})", port, srv.m_updatesDir, srv.m_reportsDir)
        srv.Run()
    End Sub

    Public Sub [Stop]()
        m_listener.Close()
        If m_thread IsNot Nothing Then m_thread.Join()
    End Sub

    Private Sub Run()
        Do
            Dim ctx As System.Net.HttpListenerContext
            Try
                ctx = m_listener.GetContext()
            Catch ex As Exception
                Return ' listener closed
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Try
                    Answer(ctx.Response, 500, ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(ByVal ctx As System.Net.HttpListenerContext)
        Dim req As System.Net.HttpListenerRequest = ctx.Request
        Dim path As String = req.Url.AbsolutePath
        Console.WriteLine("{0} {1}", req.HttpMethod, req.Url)

        If path.StartsWith("/activation/", StringComparison.OrdinalIgnoreCase) Then
            Answer(ctx.Response, 403, "Activation refusée")

        ElseIf path.StartsWith("/updates/", StringComparison.OrdinalIgnoreCase) AndAlso req.HttpMethod = "GET" Then
            Dim name As String = System.IO.Path.GetFileName(Uri.UnescapeDataString(path.Substring("/updates/".Length)))
            Dim file As String = System.IO.Path.Combine(m_updatesDir, name)
            If name.Length = 0 OrElse Not System.IO.File.Exists(file) Then
                Answer(ctx.Response, 404, "Introuvable")
                Return
            End If
            Dim data As Byte() = System.IO.File.ReadAllBytes(file)
            ctx.Response.StatusCode = 200
            ctx.Response.ContentType = If(name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase), "text/xml", "application/octet-stream")
            ctx.Response.ContentLength64 = data.Length
            ctx.Response.OutputStream.Write(data, 0, data.Length)
            ctx.Response.Close()

        ElseIf path.TrimEnd("/"c).Equals("/reports", StringComparison.OrdinalIgnoreCase) AndAlso req.HttpMethod = "POST" Then
            Dim body As Byte()
            Using ms As New System.IO.MemoryStream()
                req.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim name As String = "rapport"
            ExtractUploadedFile(req.ContentType, body, name)
            For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            m_count += 1
            Dim target As String = System.IO.Path.Combine(m_reportsDir,
                String.Format("{0:yyyyMMdd-HHmmss}-{1}-{2}", DateTime.Now, m_count, name))
            System.IO.File.WriteAllBytes(target, body)
            Console.WriteLine("  -> {0}", target)
            Answer(ctx.Response, 200, "OK")

        Else
            Answer(ctx.Response, 404, "Introuvable")
        End If
    End Sub

    ''' <summary>
    ''' For a multipart/form-data body, keeps the first part's content and file name.
    ''' </summary>
    Private Shared Sub ExtractUploadedFile(ByVal contentType As String, ByRef body As Byte(), ByRef name As String)
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
            If(contentType, String.Empty), "multipart/form-data.*boundary=""?([^"";]+)""?",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return
        ' Latin-1 keeps one character per byte, so string positions are byte positions.
        Dim latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Dim s As String = latin1.GetString(body)
        Dim delim As String = "--" & m.Groups(1).Value
        Dim start As Integer = s.IndexOf(delim, StringComparison.Ordinal)
        If start < 0 Then Return
        Dim headEnd As Integer = s.IndexOf(vbCrLf & vbCrLf, start, StringComparison.Ordinal)
        If headEnd < 0 Then Return
        Dim fin As Integer = s.IndexOf(vbCrLf & delim, headEnd, StringComparison.Ordinal)
        If fin < 0 Then Return
        Dim fm As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
            s.Substring(start, headEnd - start), "filename=""([^""]*)""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If fm.Success AndAlso fm.Groups(1).Value.Length > 0 Then
            name = System.Text.Encoding.UTF8.GetString(latin1.GetBytes(fm.Groups(1).Value))
            name = name.Substring(Math.Max(name.LastIndexOf("\"c), name.LastIndexOf("/"c)) + 1)
        End If
        body = latin1.GetBytes(s.Substring(headEnd + 4, fin - headEnd - 4))
    End Sub

    Private Shared Sub Answer(ByVal resp As System.Net.HttpListenerResponse, ByVal status As Integer, ByVal text As String)
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        resp.StatusCode = status
        resp.ContentType = "text/plain; charset=utf-8"
        resp.ContentLength64 = data.Length
        resp.OutputStream.Write(data, 0, data.Length)
        resp.Close()
    End Sub

End Class
