' Stand-in for xsp4, the web server of Debian's mono-xsp4: its 4.2 build does not start on Mono 6.8
' (TypeLoadException: Mono.Security.Protocol.Tls.PrivateKeySelectionCallback, mono/mono#18500; the
' legacy TLS types it needs left Mono.Security). It takes xsp4's options and serves one ASP.NET
' application as xsp4 does: HttpRuntime runs each request (web.config, Global.asax, handlers,
' pages, .asmx) in the application's own domain; the HTTP side is an HttpListener on the address.
'   usage: mono xsp4.exe --port <p> [--address <127.0.0.1>] --root <dir> [--nonstop]
' The application's bin holds this program (the host type is loaded from there).
Public Class CXsp4
    Inherits MarshalByRefObject

    Public Shared Function Main(ByVal args As String()) As Integer
        Dim strRoot = Directory.GetCurrentDirectory(), strAddress = "0.0.0.0", iPort = 8080, bNonstop = False
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--root" : i += 1 : strRoot = args(i)
                Case "--address" : i += 1 : strAddress = args(i)
                Case "--port" : i += 1 : iPort = CInt(args(i))
                Case "--nonstop" : bNonstop = True
            End Select
        Next
        strRoot = Path.GetFullPath(strRoot).TrimEnd("/"c) & "/"
        Dim vCXsp4 = DirectCast(ApplicationHost.CreateApplicationHost(GetType(CXsp4), "/", strRoot), CXsp4)
        Dim strPrefix = String.Format("http://{0}:{1}/", If(strAddress = "0.0.0.0", "+", strAddress), iPort)
        vCXsp4.Start(strPrefix, strRoot)
        Console.WriteLine("Listening on address: {0}{1}Root directory: {2}{1}Listening on port: {3} (non-secure)", strAddress, Environment.NewLine, strRoot, iPort)
        If bNonstop Then
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Else
            Console.WriteLine("Hit Return to stop the server.")
            Console.ReadLine()
        End If
        Return 0
    End Function

    Private m_vHttpListener As HttpListener

    ''' <summary>In the application's domain: listens and hands each request to HttpRuntime.</summary>
    Public Sub Start(ByVal strPrefix As String, ByVal strRoot As String)
        m_vHttpListener = New HttpListener()
        m_vHttpListener.Prefixes.Add(strPrefix)
        m_vHttpListener.Start()
        Dim vThread As New Threading.Thread(
            Sub()
                Do
                    Dim vContext = m_vHttpListener.GetContext()
                    Threading.ThreadPool.QueueUserWorkItem(
                        Sub()
                            Try
                                HttpRuntime.ProcessRequest(New CWorkerRequest(vContext, strRoot))
                            Catch ex As Exception
                                Console.Error.WriteLine("xsp4: " & ex.ToString())
                            End Try
                        End Sub)
                Loop
            End Sub)
        vThread.IsBackground = True
        vThread.Start()
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' One request: what HttpRuntime reads of it comes from the listener's request, what it sends
''' is kept and written out at the end (headers as the application set them, no Content-Length
''' added: without one the answer is chunked).
''' </summary>
Friend Class CWorkerRequest
    Inherits SimpleWorkerRequest

    Private m_vContext As HttpListenerContext
    Private m_vMemoryStream As New MemoryStream()
    Private m_strRoot As String

    Public Sub New(ByVal vContext As HttpListenerContext, ByVal strRoot As String)
        MyBase.New("/", strRoot, vContext.Request.Url.AbsolutePath.TrimStart("/"c), vContext.Request.Url.Query.TrimStart("?"c), Nothing)
        m_vContext = vContext
        m_strRoot = strRoot
    End Sub

    Public Overrides Function GetUriPath() As String
        Return m_vContext.Request.Url.AbsolutePath
    End Function
    Public Overrides Function GetFilePath() As String
        Return GetUriPath()
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(GetUriPath())
    End Function
    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Return Path.Combine(m_strRoot, Uri.UnescapeDataString(If(virtualPath, "").TrimStart("~"c).TrimStart("/"c)))
    End Function
    Public Overrides Function GetAppPath() As String
        ' The application always sits at the virtual root, whereas xsp4's --applications option
        ' can mount it under another virtual path; that option, like every argument Main does not
        ' match, is ignored here.
        Return "/"
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return m_strRoot
    End Function
    ''' <summary>
    ''' Path info is always empty here, so for a URL such as /a.aspx/b the whole path reaches
    ''' HttpRuntime as the file path, whereas xsp4 splits /b off as path info.
    ''' </summary>
    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function
    Public Overrides Function GetRawUrl() As String
        Return m_vContext.Request.RawUrl
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return m_vContext.Request.HttpMethod
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/" & m_vContext.Request.ProtocolVersion.ToString()
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return m_vContext.Request.RemoteEndPoint.Address.ToString()
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return m_vContext.Request.RemoteEndPoint.Port
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return m_vContext.Request.LocalEndPoint.Address.ToString()
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return m_vContext.Request.LocalEndPoint.Port
    End Function
    Public Overrides Function GetServerName() As String
        Return m_vContext.Request.Url.Host
    End Function
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return m_vContext.Request.Headers(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return m_vContext.Request.Headers(name)
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return (From strName In m_vContext.Request.Headers.AllKeys
                Where GetKnownRequestHeaderIndex(strName) < 0
                Select New String() {strName, m_vContext.Request.Headers(strName)}).ToArray()
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return False
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return Nothing
    End Function
    Public Overrides Function ReadEntityBody(ByVal buffer As Byte(), ByVal size As Integer) As Integer
        Return m_vContext.Request.InputStream.Read(buffer, 0, size)
    End Function
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        m_vContext.Response.StatusCode = statusCode
        m_vContext.Response.StatusDescription = statusDescription
    End Sub
    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Select Case name.ToLowerInvariant()
            Case "content-length" : m_vContext.Response.ContentLength64 = CLng(value)
            Case "content-type" : m_vContext.Response.ContentType = value
            Case "transfer-encoding", "connection", "keep-alive", "server", "date"
            Case Else : m_vContext.Response.AppendHeader(name, value)
        End Select
    End Sub
    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        m_vMemoryStream.Write(data, 0, length)
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Dim aByte = File.ReadAllBytes(filename)
        m_vMemoryStream.Write(aByte, CInt(offset), CInt(If(length < 0, aByte.Length - offset, length)))
    End Sub
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
        Try
            If m_vContext.Response.ContentLength64 = 0 AndAlso m_vMemoryStream.Length > 0 Then m_vContext.Response.SendChunked = True
            m_vContext.Response.OutputStream.Write(m_vMemoryStream.GetBuffer(), 0, CInt(m_vMemoryStream.Length))
            m_vContext.Response.Close()
        Catch ex As Exception
            Console.Error.WriteLine("xsp4: " & ex.Message)
        End Try
    End Sub
End Class
