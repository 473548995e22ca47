' Stand-in host for the data web service: a small HTTP listener on 127.0.0.1 that hands each request
' to ASP.NET (System.Web) running WebService.asmx from this folder. Usage: WebServiceHost <port>
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

Public Module Host

    Public Sub Main(ByVal args() As String)
        Dim dir As String = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(GetType(Host).Assembly.Location))
        Dim worker As AspNetWorker = CType(ApplicationHost.CreateApplicationHost(GetType(AspNetWorker), "/", dir), AspNetWorker)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        ' Requests are served one at a time on this thread: each is read, run and answered before
        ' the next GetContext. IIS serves requests concurrently.
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body() As Byte
            Using ms As New IO.MemoryStream()
                ctx.Request.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim headers As New Dictionary(Of String, String)
            For Each k As String In ctx.Request.Headers.AllKeys
                headers(k) = ctx.Request.Headers(k)
            Next
            Dim status As Integer, contentType As String = Nothing
            Dim reply() As Byte = worker.Run(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath.TrimStart("/"c), ctx.Request.Url.Query.TrimStart("?"c), headers, body, status, contentType)
            ctx.Response.StatusCode = status
            If contentType IsNot Nothing Then ctx.Response.ContentType = contentType
            ctx.Response.OutputStream.Write(reply, 0, reply.Length)
            ctx.Response.Close()
        Loop
    End Sub

End Module

''' <summary>Runs one request through ASP.NET in the application's domain.</summary>
Public Class AspNetWorker
    Inherits MarshalByRefObject

    Public Function Run(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal headers As Dictionary(Of String, String), ByVal body() As Byte, ByRef status As Integer, ByRef contentType As String) As Byte()
        Dim wr As New Request(verb, page, query, headers, body)
        HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne()
        status = wr.Status
        contentType = wr.ContentType
        Return wr.Output.ToArray()
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Class Request
        Inherits SimpleWorkerRequest

        Private ReadOnly verb As String, headers As Dictionary(Of String, String), body() As Byte
        Public Output As New IO.MemoryStream(), Status As Integer = 200, ContentType As String
        Public Done As New Threading.ManualResetEvent(False)

        Public Sub New(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal headers As Dictionary(Of String, String), ByVal body() As Byte)
            MyBase.New(page, query, IO.TextWriter.Null)
            Me.verb = verb : Me.headers = headers : Me.body = body
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return verb
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Dim v As String = Nothing
            headers.TryGetValue(GetKnownRequestHeaderName(index), v)
            Return v
        End Function

        Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
            Dim v As String = Nothing
            headers.TryGetValue(name, v)
            Return v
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
            ' Of the known response headers only Content-Type is kept and the rest are ignored,
            ' whereas IIS passes them on to the client.
            If index = HeaderContentType Then ContentType = value
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
            Output.Write(data, 0, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub
    End Class

End Class
