' Stand-in for the web server that runs the DotNetNuke host: HttpListener on 127.0.0.1 hands each
' request to ASP.NET (System.Web.Hosting) in the site's own application domain.
' Start: mono stubs/site/bin/DotNetNuke.dll [port]   (the site is the folder above bin/)
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

Namespace Hosting

    ''' <summary>
    ''' Requests are served one at a time. Main blocks on GetContext, copies the body, and calls
    ''' Runner.Process in the site's domain. Process queues a WorkerRequest with HttpRuntime and
    ''' waits on its Done event until ASP.NET calls EndOfRequest. Status, header lines and body come
    ''' back as a plain object array, and Main copies them onto the listener's response. Runner's
    ''' InitializeLifetimeService returns Nothing, so its remoting lease never expires while the
    ''' loop runs.
    ''' </summary>
    Public Module Program

        Public Sub Main(ByVal args As String())
            Dim port As String = If(args.Length > 0, args(0), "8080")
            Dim siteRoot As String = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(GetType(Program).Assembly.Location))
            ' The markup is VB: Mono's ASP.NET calls the vbnc stand-in in stubs/.
            Environment.SetEnvironmentVariable("PATH", IO.Path.GetDirectoryName(siteRoot) & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
            Dim site As Runner = CType(ApplicationHost.CreateApplicationHost(GetType(Runner), "/", siteRoot), Runner)
            Dim listener As New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Console.WriteLine("Serving " & siteRoot & " at http://127.0.0.1:" & port & "/")
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Try
                    Dim body As New IO.MemoryStream
                    context.Request.InputStream.CopyTo(body)
                    ' Only the five headers in HeaderNames reach ASP.NET; any other request header
                    ' is absent in this stub, unlike a full web server, which passes every header
                    ' on.
                    Dim headers As String() = Array.ConvertAll(Runner.HeaderNames, Function(name) context.Request.Headers(name))
                    Dim result As Object() = site.Process(context.Request.HttpMethod, context.Request.RawUrl, headers, body.ToArray())
                    context.Response.StatusCode = CInt(result(0))
                    For Each line As String In CStr(result(1)).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                        Dim name As String = line.Substring(0, line.IndexOf(":"c))
                        If name <> "Content-Length" And name <> "Transfer-Encoding" Then context.Response.AppendHeader(name, line.Substring(name.Length + 1).Trim())
                    Next
                    Dim output As Byte() = CType(result(2), Byte())
                    context.Response.ContentLength64 = output.Length
                    context.Response.OutputStream.Write(output, 0, output.Length)
                Catch exc As Exception
                    Console.Error.WriteLine(exc)
                    context.Response.StatusCode = 500
                End Try
                context.Response.Close()
            Loop
        End Sub

    End Module

    ''' <summary>Lives in the site's application domain; installs the database when it is empty.</summary>
    Public Class Runner
        Inherits MarshalByRefObject

        Public Shared ReadOnly HeaderNames As String() = {"Content-Type", "Content-Length", "Cookie", "User-Agent", "Referer"}

        Public Sub New()
            IO.Directory.CreateDirectory(HttpRuntime.AppDomainAppPath & "App_Data")
            Data.DataProvider.Install(HttpRuntime.AppDomainAppPath)
        End Sub

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' <summary>Gives back the status, the header lines and the body.</summary>
        Public Function Process(ByVal verb As String, ByVal rawUrl As String, ByVal headers As String(), ByVal body As Byte()) As Object()
            Dim parts As String() = (rawUrl & "?").Split("?"c)
            Dim page As String = Uri.UnescapeDataString(parts(0).TrimStart("/"c))
            Dim request As New WorkerRequest(If(page = "", "Default.aspx", page), parts(1), verb, headers, body)
            HttpRuntime.ProcessRequest(request)
            request.Done.WaitOne()
            Return New Object() {request.Status, request.ResponseHeaders.ToString(), request.Output.ToArray()}
        End Function

    End Class

    Friend Class WorkerRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly page As String
        Private ReadOnly verb As String
        Private ReadOnly headers As String()
        Private ReadOnly body As Byte()
        Public Status As Integer = 200
        Public ResponseHeaders As New Text.StringBuilder
        Public Output As New IO.MemoryStream
        Public Done As New Threading.ManualResetEvent(False)

        Public Sub New(ByVal page As String, ByVal query As String, ByVal verb As String, ByVal headers As String(), ByVal body As Byte())
            MyBase.New(page, query, IO.TextWriter.Null)
            Me.page = page
            Me.verb = verb
            Me.headers = headers
            Me.body = body
        End Sub

        ' The whole path is the file: the base class would take the part after the first folder as path info.
        Public Overrides Function GetUriPath() As String
            Return "/" & page
        End Function

        Public Overrides Function GetFilePath() As String
            Return GetUriPath()
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        Public Overrides Function GetFilePathTranslated() As String
            Return IO.Path.Combine(GetAppPathTranslated(), page)
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return verb
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Dim i As Integer = Array.IndexOf(Runner.HeaderNames, GetKnownRequestHeaderName(index))
            Return If(i < 0, Nothing, headers(i))
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            ResponseHeaders.Append(name & ": " & value & ControlChars.Lf)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
            Output.Write(data, 0, length)
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
            Output.Write(IO.File.ReadAllBytes(filename), CInt(offset), CInt(length))
        End Sub

        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub

    End Class

End Namespace
