' Handles XML web-service requests. The POST body is decoded as UTF-8 and passed to
' CWsSrv.Exchange, and the XML answer is written back as UTF-8 text/xml with caching disabled. The
' shared ProcessRequest serves both this synchronous handler and the asynchronous result class,
' and bAsync is used only in the log line.
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports Mitetia.Logging
Imports System.Text

Public Class CHttpHandlerSyncWsXml
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        CHttpHandlerSyncWsXml.ProcessRequest(context, False)
    End Sub

    Public Shared Sub ProcessRequest(ByVal vHttpContext As HttpContext, ByVal bAsync As Boolean)
        Dim strResXml As String
        Dim byteBuffer As Byte()
        Dim vCWsSrv As CWsSrv
        Dim utf8Encoding As New System.Text.UTF8Encoding()
        Try
            bfLogging.WriteFmt("CHttpHandlerSyncWsXml::ProcessRequest", "", "B Async={0}", bAsync)
            Dim request As HttpRequest = vHttpContext.Request
            Dim response As HttpResponse = vHttpContext.Response
            response.Cache.SetCacheability(HttpCacheability.NoCache)
            ' Other methods get an empty response that carries only the no-cache header.
            If request.HttpMethod <> "POST" Then
                Exit Sub
            End If
            byteBuffer = request.BinaryRead(request.TotalBytes)
            Dim strRqsXml As String = Encoding.UTF8.GetString(byteBuffer)
            vCWsSrv = New CWsSrv()
            strResXml = vCWsSrv.Exchange(strRqsXml, "aspx", Nothing, Nothing)

            response.ContentType = "text/xml;charset=utf-8"
            Dim header As String = request.Headers.[Get]("Accept-Encoding")
            byteBuffer = utf8Encoding.GetBytes(strResXml)
            ' Content-Length is sent only when the client does not accept gzip, and it gives the
            ' uncompressed byte count.
            If header Is Nothing OrElse header.IndexOf("gzip") = -1 Then
                response.AddHeader("Content-Length", CStr(byteBuffer.Length))
            End If

            response.OutputStream.Write(byteBuffer, 0, byteBuffer.Length)
            ' Response.End ends the request by aborting the thread; the Finally still logs, and
            ' the asynchronous caller resets that abort.
            response.[End]()

        Finally
            bfLogging.WriteFmt("CHttpHandlerSyncWsXml::ProcessRequest", "", "E")
        End Try
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
