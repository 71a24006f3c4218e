Imports System.Web
Imports Mitetia.Logging

Public Class CHttpApplication
  Inherits HttpApplication

  Protected m_strSessionId As String = "NA"
  Protected m_strReqId As String = ""
  Protected m_t0 As Date = Date.MinValue

  ''' <summary>
  ''' Counter shared by all application instances. It is read and incremented under a lock on the
  ''' type, so concurrent requests never receive the same number.
  ''' </summary>
  Private Shared m_nReq As Int64 = 0
  ''' <summary>
  ''' Stores dt as the request start time and returns the counter value from before the increment,
  ''' so the first call in the process returns 0.
  ''' </summary>
  Protected Function RegisterReq(dt As DateTime) As Int64
    SyncLock GetType(CHttpApplication)
      m_t0 = dt
      RegisterReq = m_nReq
      m_nReq += 1
    End SyncLock
  End Function

  Public ReadOnly Property SessionId() As String
    Get
      Return m_strSessionId
    End Get
  End Property
  
  Public Function SessionIdSet() As String
    Dim coCookieSessionId As HttpCookie

    ' After a cookie value has been cached, later calls return it. While there is no cookie, "NA"
    ' is kept and the lookup runs again on the next call.
    If m_strSessionId <> "NA" Then Return m_strSessionId
    coCookieSessionId = HttpContext.Current.Request.Cookies("ASP.NET_SessionID")
    If coCookieSessionId Is Nothing Then Return m_strSessionId
    m_strSessionId = $"S_{coCookieSessionId.Value}"
    Return m_strSessionId
  End Function
  
  Default Public ReadOnly Property ReqId(dt As DateTime) As String
    Get
      ' Only the first access assigns a number and sets t0, and later accesses ignore dt. For
      ' example, the sixth registration in the process gives "req_5".
      If m_strReqId <> "" Then Return m_strReqId
      m_strReqId = "req_" & RegisterReq(dt).ToString()
      Return m_strReqId
    End Get
  End Property

  Public ReadOnly Property t0() As DateTime
    Get
      Return m_t0
    End Get
  End Property


 Sub Application_Error(sender As Object, e As EventArgs)

    ' Logs the innermost exception, which is usually the original cause rather than the wrapper
    ' that ASP.NET adds.
    Dim exception As Exception = Server.GetLastError().GetBaseException()

    bfLogging.WriteFmt("CHttpApplication::Application_Error","{e}", "unhandled exception msg={0} stack={1}", exception.Message, exception.StackTrace)

End Sub

End Class
