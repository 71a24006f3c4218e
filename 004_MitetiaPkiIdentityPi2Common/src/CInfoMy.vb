Imports System.Text
Imports System
Imports System.Xml
Imports System.Runtime.ExceptionServices
Imports System.Web
Imports Mitetia.Logging

Public Class CInfoMy
Inherits CInfo

  ''' <summary>
  ''' These context fields stay "NA", or empty for m_strFn, outside a request or when the
  ''' environment check b for E_S.NOAI returns False.
  ''' </summary>
  Public m_strReqId As String
  Public m_strDelta As String
  Public m_sessionId As String
  Public m_strFn As String
  Public Overrides Sub BeginLog()

    MyBase.BeginLog()

    Dim httpApplication As CHttpApplication
    Dim delta As Double

    m_strReqId = "NA"
    m_sessionId = "NA"
    m_strDelta = "NA"
    m_strFn = ""
    If CLoggingEnvironment.b( CLoggingEnvironment.m_gCLoggingEnvironmentDefault, CLoggingEnvironment.E_S.NOAI) = False Then
      Return
    End If
    If HttpContext.Current Is Nothing Then Return
    If HttpContext.Current.ApplicationInstance Is Nothing Then Return
    ' DirectCast throws if the running application does not derive from CHttpApplication.
    httpApplication = DirectCast(HttpContext.Current.ApplicationInstance, CHttpApplication)
    m_strReqId = httpApplication.ReqId(m_dt)
    m_sessionId = httpApplication.SessionIdSet()
    ' Seconds since the request's t0. For example, 1500 ms gives "1.500", with three decimals in
    ' the configured culture.
    delta = (m_dt - httpApplication.t0).TotalMilliseconds / 1000
    m_strDelta = delta.ToString("f3",CLoggingEnvironment.m_gCLoggingEnvironmentDefault.m_vCultureInfo.NumberFormat)

    If m_strCat.ToLower() <> "xml" Then Return
    ' Only entries whose category is "xml", in any letter case, get a suffix made of the request
    ' id, a timestamp to the millisecond and the first argument. This needs m_args to have at
    ' least one element.
    m_strFn = "_" & m_strReqId & "_" & m_dt.ToString("yyyyMMddHHmmssfff") & "_" & m_args(0).ToString()
  End Sub

  Public Overridable Overloads Sub WriteFmt2StringSub(vStringBuilder As StringBuilder)
    dim strBuf As String

    strBuf = m_strCat.ToUpper() & "{" & m_strLevel & "}"
    ' Pipe-separated line: timestamp, session, request, delta, then category{level} left-aligned
    ' and padded to 15 characters, then the location, followed by the formatted message.
    vStringBuilder.AppendFormat("{0:yyyy/MM/dd-HH:mm:ss:fff}|{1}|{2}|{3}|{4,-15}|{5}|", m_dt, m_sessionId, m_strReqId, m_strDelta, strBuf, m_strLoc)
    vStringBuilder.AppendFormat(m_strFrmt, m_args)
  End Sub

End Class
