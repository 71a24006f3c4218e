Imports System
Imports System.Xml
Imports System.Runtime.ExceptionServices
Imports System.Web
Imports System.Net.Mail

Imports Mitetia.Logging

Public Class bfLoggingSmtpMy
    Inherits bfLoggingSmtp
    Implements ILoggingFormat

  ''' <summary>
  ''' Configured subject captured at construction, so each write rebuilds the subject from it
  ''' instead of appending to the previous one.
  ''' </summary>
  Dim m_strSubject As String

  Public Sub New(vILoggingFormat As ILoggingFormat, vXmlNode As XmlNode)
    MyBase.New(vILoggingFormat, vXmlNode)
    Me.m_strSubject = MyBase.m_strSubject
  End Sub

  Sub WriteFmt2String(vbfLogging As bfLogging) Implements ILoggingFormat.WriteFmt2String
    Dim strBuf As String
    
    strBuf = m_vCInfo.m_strCat.ToUpper & "{" & m_vCInfo.m_strLevel & "}"
    ' Within a request, the client's host name is added, so the subject reads "base CAT{level}
    ' host".
    if HttpContext.Current IsNot Nothing then strBuf = strBuf & " " & HttpContext.Current.Request.UserHostName
    MyBase.m_strSubject = m_strSubject & " " & strBuf
    
    ' Body: a "When:" line with a millisecond timestamp, a "Where:" line with the location, and
    ' then the formatted message.
    Me.m_vStringBuilder.AppendFormat("When:{0:yyyy/MM/dd-HH:mm:ss:fff}{1}Where:{2}{3}",
      Me.m_vCInfo.m_dt, vbNewLine, Me.m_vCInfo.m_strLoc, vbNewLine)
    Me.m_vStringBuilder.AppendFormat(vbfLogging.m_vCInfo.m_strFrmt, m_vCInfo.m_args)
  End Sub


End Class
