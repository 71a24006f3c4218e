Imports System
Imports System.Xml
Imports System.Runtime.ExceptionServices
Imports System.Web
Imports Mitetia.Logging

Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.Channel
Imports Microsoft.ApplicationInsights.DataContracts
Imports Microsoft.ApplicationInsights.Extensibility


Public Class bfLoggingAiTrace
  Inherits bfLogging
  Implements ILoggingFormat

  ''' <summary>
  ''' One client and one initialization flag are shared by all instances. The flag keeps the
  ''' role-name initializer from being added more than once.
  ''' </summary>
  Shared private m_gvTelemetryClient As New TelemetryClient
  Shared private m_bgInit As Boolean

  Public m_nMesgSizeInf As Integer    'cut off mesg AFTER concatenation cause had problems with long mesg
  Public m_nMesgSizeErr As Integer    'cut off mesg AFTER concatenation cause had problems with long mesg
  ''' <summary>
  ''' m_nMesgSizeInf and m_nMesgSizeErr: -1 keeps the whole message, 0 sends no message text, and a
  ''' positive value truncates to that many characters.
  ''' </summary>
  Public m_strIdScope As String
  Public m_strRoleName As String

  Public Sub New(vILoggingFormat As ILoggingFormat, vXmlNode As XmlNode)
    MyBase.New(vILoggingFormat, vXmlNode)

    Dim aElementInfo As XmlElement
    Dim strMixed As String
    Dim astr() As String
    
    If vXmlNode Is Nothing Then
      Return
    End If
    ' When a node is given, it must have an <info> child, or the GetAttribute calls fail. A
    ' missing idScope becomes "unk".
    aElementInfo = CType(vXmlNode.SelectSingleNode("info"), XmlElement)

    m_strIdScope = aElementInfo.GetAttribute("idScope")
    If m_strIdScope = "" Then m_strIdScope = "unk"

    strMixed = aElementInfo.GetAttribute("nMesgSizeInfErr")
    If strMixed = "" Then strMixed = "-1/-1"
    
    ' The "inf/err" pair: "2000/8000" allows 2000 characters for info entries and 8000 for errors,
    ' and the default "-1/-1" keeps full messages.
    astr = strMixed.Split("/"c)
    m_nMesgSizeInf = CInt(astr(0))
    m_nMesgSizeErr = CInt(astr(1))

    m_strRoleName = aElementInfo.GetAttribute("roleName")
    ' Only the first instance's roleName reaches the initializer. Dump still sets each instance's
    ' own role name on the shared client.
    If m_bgInit = True Then Return
    TelemetryConfiguration.Active.TelemetryInitializers.Add(new CTelemetryInitializer(m_strRoleName))
    m_bgInit = True
  End Sub

    Public Overloads Overrides Sub Dump()
    Dim aTraceTelemetry As New TraceTelemetry
    Dim nMesgSize As Integer
    dim strMesg as String 
    
    ' Level "e" selects the error limit and Error severity, and any other level uses the info
    ' limit and Information severity.
    nMesgSize = if(m_vCInfo.m_strLevel = "e", m_nMesgSizeErr, m_nMesgSizeInf)
    strMesg = m_vStringBuilder.ToString()
    ' With a limit of 2000 and a 3500-character message, only the first 2000 characters are sent.
    ' With 0, the trace has no message.
    If strMesg <> "" AndAlso nMesgSize <> 0 Then
      If nMesgSize > 0 AndAlso strMesg.Length > nMesgSize Then
        strMesg = strMesg.Substring(0, nMesgSize)
      End If
      aTraceTelemetry.Message = strMesg
    End If
    
    aTraceTelemetry.SeverityLevel = if(m_vCInfo.m_strLevel = "e", SeverityLevel.[Error], SeverityLevel.Information)
    prop(aTraceTelemetry)
    m_gvTelemetryClient.Context.Cloud.RoleName = m_strRoleName
    
    m_gvTelemetryClient.TrackTrace(aTraceTelemetry)
  End Sub

  Public Overridable Sub prop(vTraceTelemetry As TraceTelemetry)
    ' Copies the request context that CInfoMy.BeginLog captured into custom properties. The cast
    ' throws if m_vCInfo is not a CInfoMy.
    Dim vCInfoMy = CType(m_vCInfo,CInfoMy)
    With vTraceTelemetry
      .Properties("idScope") = m_strIdScope
      .Properties("cat") = vCInfoMy.m_strCat
      .Properties("location") = vCInfoMy.m_strLoc
      .Properties("idSession") = vCInfoMy.m_sessionId
      .Properties("idReq") = vCInfoMy.m_strReqId
      .Properties("delta") = vCInfoMy.m_strDelta
    End With
  End Sub

  Sub WriteFmt2String(vbfLogging As bfLogging) Implements ILoggingFormat.WriteFmt2String
    ' Only the formatted user message goes into the text, because session, request and delta
    ' travel as properties.
    Me.m_vStringBuilder.AppendFormat(m_vCInfo.m_strFrmt, m_vCInfo.m_args)
  End Sub


End Class
