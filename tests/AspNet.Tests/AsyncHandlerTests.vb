Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' CHttpHandlerAsyncWsXml on a pool thread outside the host: the pipeline waits for its callback.
''' </summary>
Public Class AsyncHandlerTests

    Private Class CWorkerRequestPost
        Inherits SimpleWorkerRequest
        Public Sub New()
            MyBase.New("/", Path.GetTempPath(), "wsAsync.ashx", "", New StringWriter())
        End Sub
        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function
    End Class

    ' J23: Mono's Response.End aborts the thread while the request may still time out (the
    ' pipeline has not yet left BeginProcessRequest); the handler calls back all the same.
    <Fact>
    Public Sub CallsBackWhenResponseEndAborts()
        Dim vHttpContext As New HttpContext(New CWorkerRequestPost())
        GetType(HttpContext).GetMethod("BeginTimeoutPossible", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(vHttpContext, Nothing)
        Dim vIHttpAsyncHandler = DirectCast(Activator.CreateInstance(GetType(CWsSrv).Assembly.GetType("Mitetia.Pki.Identity.Pi2.Common.CHttpHandlerAsyncWsXml"), True), IHttpAsyncHandler)
        Dim vManualResetEvent As New Threading.ManualResetEvent(False)
        vIHttpAsyncHandler.BeginProcessRequest(vHttpContext, Sub(ar) vManualResetEvent.Set(), vIHttpAsyncHandler)
        Assert.True(vManualResetEvent.WaitOne(20000))
    End Sub
End Class
