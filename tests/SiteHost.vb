Imports System.IO
Imports System.Web.Hosting

' The tests share one hosted site and one database: they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts the site in an ASP.NET application domain, as the web server does, over a copy of web/
''' in tests/out/site, with the working folder tests/out/run (where the code's C:\NinjaAutoprovAppData\ paths land).
''' An instance lives inside the hosted domain; the tests call it through remoting.
''' </summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    Private Shared _site As SiteHost

    Public Shared ReadOnly Property RunFolder As String
        Get
            Return Path.Combine(OutFolder, "run")
        End Get
    End Property

    Private Shared ReadOnly Property OutFolder As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(SiteHost).Assembly.Location), "..", "out"))
        End Get
    End Property

    ''' <summary>The hosted site, started once for all tests with config.ini pointing at the test database.</summary>
    Public Shared Function Site() As SiteHost
        If _site Is Nothing Then
            Dim web As String = Path.GetFullPath(Path.Combine(OutFolder, "..", "..", "web"))
            Dim siteFolder As String = Path.Combine(OutFolder, "site")
            If Directory.Exists(OutFolder) Then Directory.Delete(OutFolder, True)
            CopyFolder(web, siteFolder)
            For Each f In Directory.GetFiles(Path.GetDirectoryName(GetType(SiteHost).Assembly.Location), "*.dll")
                If Not File.Exists(Path.Combine(siteFolder, "bin", Path.GetFileName(f))) Then File.Copy(f, Path.Combine(siteFolder, "bin", Path.GetFileName(f)))
            Next
            Directory.CreateDirectory(Path.Combine(RunFolder, "C:\NinjaAutoprovAppData\"))
            Environment.CurrentDirectory = RunFolder
            File.WriteAllText("C:\NinjaAutoprovAppData\config.ini", ConfigIni())
            _site = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", siteFolder), SiteHost)
        End If
        Return _site
    End Function

    ''' <summary>config.ini for the test database, MySQL on the local MariaDB.</summary>
    Private Shared Function ConfigIni() As String
        Dim conn As String = "Server=127.0.0.1;Port=3306;Database=autoprov_test;Uid=autoprov;Pwd=autoprov"
        Return String.Format(File.ReadAllText(Path.Combine(OutFolder, "..", "..", "config.ini.template")), "MySQL", Security.SecurityElement.Escape(conn))
    End Function

    Private Shared Sub CopyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
        Next
        For Each d In Directory.GetDirectories(source)
            If Path.GetFileName(d) <> "obj" Then CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>Runs one request through the site and returns the status and the body.</summary>
    Public Function Request(page As String, Optional query As String = "", Optional body As Byte() = Nothing,
                            Optional contentType As String = Nothing, Optional remoteAddress As String = "127.0.0.1") As Response
        Dim wr As New TestWorkerRequest(page, query, body, contentType, remoteAddress)
        Dim current As System.Web.HttpContext = System.Web.HttpContext.Current
        System.Web.HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne(60000)
        System.Web.HttpContext.Current = current
        Return New Response With {.Status = wr.Status, .StatusText = wr.StatusText, .Body = wr.Output.ToArray(), .Headers = wr.Headers.ToString()}
    End Function

    ''' <summary>Runs a Shared Function of the tests (no arguments, or the one String given; returns a String)
    ''' inside the hosted domain with an HttpContext of the application, as code running in a request would.</summary>
    Public Function Run(typeName As String, methodName As String, Optional arg As String = Nothing) As String
        Dim wr As New TestWorkerRequest("default.aspx", "", Nothing, Nothing, "127.0.0.1")
        Dim previous As System.Web.HttpContext = System.Web.HttpContext.Current
        System.Web.HttpContext.Current = New System.Web.HttpContext(wr)
        Try
            Return CStr(Type.GetType(typeName, True).GetMethod(methodName).Invoke(Nothing, If(arg Is Nothing, Nothing, {arg})))
        Catch ex As Reflection.TargetInvocationException
            Return "EXCEPTION: " & ex.InnerException.ToString()
        Finally
            System.Web.HttpContext.Current = previous
        End Try
    End Function

    ''' <summary>A URL of 127.0.0.1 at a port that nothing listens on.</summary>
    Public Shared Function FreeUrl() As String
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return String.Format("http://127.0.0.1:{0}/", port)
    End Function

    ''' <summary>
    ''' Another instance answering real HTTP at url: each request's page, query and body (Nothing for a GET) go to
    ''' answer, on a thread with the caller's HttpContext, and its status and body go back; until the listener is closed.
    ''' </summary>
    Public Shared Function Serve(url As String, answer As Func(Of String, String, Byte(), Response)) As Net.HttpListener
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(url)
        listener.Start()
        Dim ctx As System.Web.HttpContext = System.Web.HttpContext.Current
        Dim bridge As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim c As Net.HttpListenerContext = listener.GetContext()
                        System.Web.HttpContext.Current = ctx
                        Dim body As Byte() = If(c.Request.HasEntityBody, HelpersObnorelPublic.InOut.StreamToByteArray(c.Request.InputStream, CInt(c.Request.ContentLength64)), Nothing)
                        Dim r As Response = answer(c.Request.Url.AbsolutePath.Substring(1), c.Request.Url.Query.TrimStart("?"c), body)
                        c.Response.StatusCode = r.Status
                        c.Response.ContentLength64 = r.Body.Length
                        c.Response.OutputStream.Write(r.Body, 0, r.Body.Length)
                        c.Response.Close()
                    Loop
                Catch ex As Exception
                    ' The listener closed.
                End Try
            End Sub) With {.IsBackground = True}
        bridge.Start()
        Return listener
    End Function

    <Serializable>
    Public Class Response
        Public Status As Integer
        Public StatusText As String
        Public Body As Byte()
        Public Headers As String
        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.UTF8.GetString(Body)
            End Get
        End Property
    End Class

    Friend Class TestWorkerRequest
        Inherits SimpleWorkerRequest

        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Public ReadOnly Output As New MemoryStream
        Public ReadOnly Headers As New Text.StringBuilder
        Public Status As Integer = 200, StatusText As String = ""
        Private ReadOnly _body As Byte(), _contentType As String, _remoteAddress As String, _page As String, _query As String

        Public Sub New(page As String, query As String, body As Byte(), contentType As String, remoteAddress As String)
            MyBase.New(page, query, New StringWriter)
            _page = "/" & page
            _query = query
            _body = body
            _contentType = contentType
            _remoteAddress = remoteAddress
        End Sub

        ' Pages in subfolders: the whole page is the path (no PathInfo).
        Public Overrides Function GetUriPath() As String
            Return _page
        End Function
        Public Overrides Function GetFilePath() As String
            Return _page
        End Function
        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function
        Public Overrides Function GetFilePathTranslated() As String
            Return Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, _page.Substring(1))
        End Function
        Public Overrides Function GetRawUrl() As String
            Return _page & If(_query = "", "", "?" & _query)
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return If(_body Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetRemoteAddress() As String
            Return _remoteAddress
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return _body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If _body IsNot Nothing AndAlso index = HeaderContentLength Then Return _body.Length.ToString()
            If _body IsNot Nothing AndAlso index = HeaderContentType Then Return _contentType
            Return MyBase.GetKnownRequestHeader(index)
        End Function
        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            Status = statusCode
            StatusText = statusDescription
        End Sub
        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            Headers.AppendLine(GetKnownResponseHeaderName(index) & ": " & value)
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
            Headers.AppendLine(name & ": " & value)
        End Sub
        Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
            Output.Write(data, 0, length)
        End Sub
        Public Overrides Sub SendResponseFromMemory(data As IntPtr, length As Integer)
            Dim buffer(length - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(data, buffer, 0, length)
            Output.Write(buffer, 0, length)
        End Sub
        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
            Using fs = File.OpenRead(filename)
                fs.Seek(offset, SeekOrigin.Begin)
                Dim buffer(CInt(If(length < 0, fs.Length - offset, length)) - 1) As Byte
                fs.Read(buffer, 0, buffer.Length)
                Output.Write(buffer, 0, buffer.Length)
            End Using
        End Sub
        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub
    End Class

End Class
