' Base for ASP.NET asynchronous handlers. BeginProcessRequest gets a result object from the
' subclass's factory, starts its work on the thread pool and returns at once. EndProcessRequest
' turns an exception recorded by that work into an HTTP 500 error.
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports Mitetia.Logging

Public MustInherit Class CHttpHandlerAsync
    Implements IHttpAsyncHandler, IRequiresSessionState

    ''' <summary>
    ''' Each subclass decides which ProcessRequest runs through the result type it creates here.
    ''' </summary>
    Friend MustOverride Function CAsyncResultHttpHandlerCreate(ByVal vHttpContext As HttpContext, ByVal vAsyncCallback As AsyncCallback, ByVal vObject As [Object]) As CAsyncResultHttpHandler

    Public Function BeginProcessRequest(ByVal context As System.Web.HttpContext, ByVal cb As System.AsyncCallback, ByVal extraData As Object) As System.IAsyncResult Implements System.Web.IHttpAsyncHandler.BeginProcessRequest
        Dim cAsyncResultHttpHandler As CAsyncResultHttpHandler = CAsyncResultHttpHandlerCreate(context, cb, extraData)
        cAsyncResultHttpHandler.Start()
        Return cAsyncResultHttpHandler
    End Function

    ''' <summary>
    ''' No result is passed back; an exception of the work is thrown here.
    ''' </summary>
    Public Sub EndProcessRequest(ByVal result As System.IAsyncResult) Implements System.Web.IHttpAsyncHandler.EndProcessRequest
        Dim ex As Exception = DirectCast(result, CAsyncResultHttpHandler).m_vException
        If ex IsNot Nothing Then Throw New HttpException(500, ex.Message, ex)
    End Sub

    ''' <summary>
    ''' The handler holds no fields, and per-request state lives in the result object, so reuse
    ''' shares nothing between requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only the asynchronous pair is meant to run; a synchronous call fails.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Throw New InvalidOperationException()
    End Sub
End Class
