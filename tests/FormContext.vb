Imports System.Text
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Gives a test an HttpContext.Current as a page has it: posted form fields and a session.
''' </summary>
<Assembly: TestFramework("Tests.HostedTestFramework", "Tests")>

''' <summary>
''' xunit builds this framework once for the test assembly because of the assembly attribute above,
''' so its constructor is the one place that runs before any test class is created.
''' </summary>
Public Class HostedTestFramework
    Inherits Sdk.XunitTestFramework

    Public Sub New(ByVal messageSink As Abstractions.IMessageSink)
        MyBase.New(messageSink)
        ' Runs here rather than inside a test, so every test sees the hosted paths whatever order
        ' the tests run in.
        FormContext.Host()
    End Sub
End Class

''' <summary>
''' A worker request that HttpContext reads for the whole request. It reports a POST of /page.aspx
''' to the root application, with a url-encoded body held in memory, and it collects response bytes
''' into Output.
''' </summary>
Public Class FormContext
    Inherits HttpWorkerRequest

    ''' <summary>
    ''' UTF-8 bytes of the url-encoded form. The content-length header, the preloaded body and the
    ''' total length are all read from this one array, so they always agree.
    ''' </summary>
    Private ReadOnly body As Byte()
    ''' <summary>
    ''' Holds the text of the response bytes passed to SendResponseFromMemory. A test reaches it
    ''' through the context's HttpWorkerRequest service.
    ''' </summary>
    Public ReadOnly Output As New StringBuilder

    ''' <summary>
    ''' Makes the test domain the web application's host: Page's constructor maps paths against
    ''' it, and System.Web then reads the application folder's web.config. It must run before any
    ''' page is built, so HostedTestFramework calls it as the test assembly loads.
    ''' </summary>
    Public Shared Sub Host()
        ' The virtual root "/" and the physical folder set here match what GetAppPath and
        ' GetAppPathTranslated report below.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
    End Sub

    ''' <summary>
    ''' Private: only Post creates one, after it has encoded the fields.
    ''' </summary>
    Private Sub New(ByVal form As String)
        body = Encoding.UTF8.GetBytes(form)
    End Sub

    ''' <summary>Sets HttpContext.Current with the fields (name, value, name, value, ...) posted.</summary>
    Public Shared Function Post(ByVal ParamArray fields() As String) As HttpContext
        Dim pairs As New List(Of String)
        ' Fields must come in name, value pairs. With an odd count, fields(i + 1) indexes past the
        ' end and throws.
        For i As Integer = 0 To fields.Length - 1 Step 2
            ' Names and values are encoded separately, so a '&' or '=' inside a value cannot split
            ' a pair. For example, Post("a b", "x&y") gives the body a+b=x%26y.
            pairs.Add(HttpUtility.UrlEncode(fields(i)) & "=" & HttpUtility.UrlEncode(fields(i + 1)))
        Next
        ' With no fields the joined body is "", and the content length is 0.
        Dim context As New HttpContext(New FormContext(String.Join("&", pairs)))
        ' Each Post attaches a fresh, writable in-process session with id "test" and a 20-minute
        ' timeout. Session values from an earlier Post therefore do not carry over.
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' Set last, so code that reads HttpContext.Current only ever sees a context whose session
        ' is already attached.
        HttpContext.Current = context
        Return context
    End Function

    Public Overrides Function GetUriPath() As String
        Return "/page.aspx"
    End Function
    Public Overrides Function GetFilePath() As String
        Return "/page.aspx"
    End Function
    Public Overrides Function GetAppPath() As String
        Return "/"
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' The leading slash is stripped because Path.Combine treats a rooted second path as the whole
    ''' result. For example, "/web.config" maps to web.config in the base directory.
    ''' </summary>
    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
    End Function
    Public Overrides Function GetQueryString() As String
        Return ""
    End Function
    Public Overrides Function GetRawUrl() As String
        Return "/page.aspx"
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return "POST"
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/1.1"
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return 0
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return 80
    End Function
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' Only the content type and length are reported, and every other known header is absent.
        ' The form content type is what lets Request.Form parse the body.
        If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
        If index = HeaderContentLength Then Return body.Length.ToString()
        Return Nothing
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return body.Length
    End Function
    ''' <summary>
    ''' Status and headers are discarded; only body bytes reach Output.
    ''' </summary>
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
    End Sub
    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
    End Sub
    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        ' Decodes only the first length bytes, since the buffer passed in can be longer than the
        ' data.
        Output.Append(Encoding.UTF8.GetString(data, 0, length))
    End Sub
    ''' <summary>
    ''' File responses are dropped and never reach Output.
    ''' </summary>
    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
    End Sub
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
    End Sub
End Class
