Imports System.Web


''' <summary>
''' Async entry point over the same processing as CHttpHandlerSyncWsXml.
''' </summary>
Friend Class CHttpHandlerAsyncWsXml
    Inherits CHttpHandlerAsync

    Friend Overrides Function CAsyncResultHttpHandlerCreate(ByVal vHttpContext As HttpContext, ByVal vAsyncCallback As AsyncCallback, ByVal vObject As [Object]) As CAsyncResultHttpHandler
        Return New CAsyncResultHttpHandlerWsXml(vHttpContext, vAsyncCallback, vObject)
    End Function
End Class

Friend Class CAsyncResultHttpHandlerWsXml
    Inherits CAsyncResultHttpHandler

    Public Sub New(ByVal vHttpContext As HttpContext, ByVal vAsyncCallback As AsyncCallback, ByVal vObject As [Object])
        MyBase.New(vHttpContext, vAsyncCallback, vObject)
    End Sub

    Public Overrides Sub ProcessRequest()
        ' Catching every exception here lets Process go on to mark completion and invoke the
        ' callback. The abort of Response.End is reset too: a ThreadAbortException left standing
        ' leaves the catch again and the callback never runs.
        Try
            CHttpHandlerSyncWsXml.ProcessRequest(m_vHttpContext, True)
        Catch ex As Exception
            Mitetia.Logging.bfLogging.Write("CAsyncResultHttpHandlerWsXml::ProcessRequest", "{e}", String.Format("EXCEPTION {0}", CMisc.gEx2Str(ex, 0)))
            If TypeOf ex Is System.Threading.ThreadAbortException Then System.Threading.Thread.ResetAbort()
        End Try
    End Sub

End Class
