Imports Serilog
Imports Serilog.Sinks
Imports Mitetia.Logging
Imports System.Web

Public Class CLoggingExtSerilogMy
  Inherits CLoggingExtSerilog

  ''' <summary>
  ''' Adds sess, req and delta properties to the Serilog logger from the current request. Outside a
  ''' request, the logger is returned unchanged.
  ''' </summary>
  Public Overrides Function fILoggerEnrich(vILogger As Serilog.ILogger) As Serilog.ILogger
    Dim httpApplication As CHttpApplication
    Dim strReqId As String = "NA"
    Dim strSessionId As String = "NA"
    Dim dt As DateTime
    Dim delta As Double
    Dim strDelta As String = "NA" 

    If HttpContext.Current Is Nothing Then Return vILogger
    If HttpContext.Current.ApplicationInstance Is Nothing Then Return vILogger
    httpApplication = DirectCast(HttpContext.Current.ApplicationInstance, CHttpApplication)
    dt = DateTime.Now()
    ' The current time becomes t0 only if this is the first request-id lookup for the request. The
    ' delta is then seconds since t0, formatted with three decimals in the configured culture.
    strReqId = httpApplication.ReqId(dt)
    strSessionId = httpApplication.SessionIdSet()
    delta = (dt - httpApplication.t0).TotalMilliseconds / 1000
    strDelta = delta.ToString("f3",CLoggingEnvironment.m_gCLoggingEnvironmentDefault.m_vCultureInfo.NumberFormat)
    Return vILogger.ForContext("sess",strSessionId).ForContext("req",strReqId).ForContext("delta",strDelta)
  End Function

End Class
