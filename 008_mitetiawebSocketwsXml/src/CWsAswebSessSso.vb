Imports System.Xml
Imports Mitetia.Logging
Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Pki.BsFacade.Common
Imports System.IO.Compression
''' <summary>
''' Web service handler that echoes text, starts allowed programs or a browser on a URL, and fetches
''' a token for a service provider on behalf of the session's user.
''' </summary>
Public Class CWsAswebSessSso
  Inherits CWsSrv

  ''' <summary>
  ''' Browser path resolved by the first fLaunchUrl call and reused by every later call in this
  ''' process.
  ''' </summary>
  Private Shared m_gstrBrowser As String = ""


  Public Sub New(strNs As String, strBinding As String)
    MyBase.New(strNs, strBinding)
    m_strName = "wsAswebSessSso"
    m_strVer = "0.1"
    m_strErrSrcDefault = "WS_ASWEBSESSSSO (" + Environment.MachineName + ")"
  End Sub


  Protected Overrides Sub Process()

    Select Case m_strFunc
      Case "fEcho"
        m_vStringBuilderResParam.Append(m_vXmlElement.InnerText)

      Case "fLaunch"
        ' fLaunch runs only when the shared CWsAsWeb.m_gbLaunch flag is set.
        If Not CWsAsWeb.m_gbLaunch Then Throw New Exception("fLaunch disabled!!!")

        fLaunch()

      Case "fLaunchUrl"
        fLaunchUrl()

      Case "fTokenGet"
        fTokenGet()
      Case Else
        Throw New Exception("unknown function")
    End Select
  End Sub

  Public Sub fLaunch()
    Dim vNode As XmlNode
    Dim strApp As String
    Dim strApps As String()
    Dim vUri As Uri = Nothing

    vNode = m_vXmlElement.SelectSingleNode("a:query/text()", m_vXmlNamespaceManager)
    If vNode Is Nothing Then Return
    strApps = vNode.Value.Split(";"c)
    ' The query text is "program;url;program;url…", so fewer than two parts means there is nothing
    ' to start.
    If strApps.Length < 2 Then Return
    ' Pairs of program and url; a last program without its url is left out.
    For i As Integer = 0 To strApps.Length - 2 Step 2
      strApp = strApps(i)
      ' The program must equal the single allowed path exactly, since the semicolons on both sides
      ' stop partial paths from matching. An unlisted program ends the loop, but pairs before it
      ' have already been started.
      If ";C:\Program Files (x86)\Google\Chrome\Application\chrome.exe;".IndexOf(";" + strApp + ";") < 0 Then Return
      ' The browser gets one absolute url as its argument, so no command-line flag can be slipped in.
      If Not Uri.TryCreate(strApps(i + 1), UriKind.Absolute, vUri) Then Throw New Exception("url expected")
      System.Diagnostics.Process.Start(strApp, vUri.AbsoluteUri)
    Next

  End Sub

  Public Sub fLaunchUrl()
    Dim vNode As XmlNode
    Dim strUrl As String
    Dim vUri As Uri = Nothing

    vNode = m_vXmlElement.SelectSingleNode("a:url/text()", m_vXmlNamespaceManager)
    If vNode Is Nothing OrElse vNode.Value = "" Then Throw New Exception("url expected")
    strUrl = vNode.Value
    If Not Uri.TryCreate(strUrl, UriKind.Absolute, vUri) Then Throw New Exception("url expected")
    ' The browser is looked up from the chrome.exe App Paths default value, first in the current
    ' user's hive and then in the machine hive, with iexplore as the last fallback. A missing key
    ' or value compares equal to "".
    If m_gstrBrowser = "" Then
      m_gstrBrowser = My.Computer.Registry.GetValue(String.Format("HKEY_CURRENT_USER{0}",
          "\Software\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe"), "", "")
      If m_gstrBrowser = "" Then m_gstrBrowser = My.Computer.Registry.GetValue(String.Format("HKEY_LOCAL_MACHINE{0}",
          "\Software\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe"), "", "")
      If m_gstrBrowser = "" Then m_gstrBrowser = "iexplore"
    End If
    System.Diagnostics.Process.Start(m_gstrBrowser, vUri.AbsoluteUri)
  End Sub

  ''' <summary>
  ''' Needs an info element with a non-empty sp attribute, while the query text is optional. The
  ''' user's o/so come from gfOsoUserGet, and the token returned by GetTokenByValueEx is appended to
  ''' the response. An error reported by the proxy, or a missing token, raises an exception.
  ''' </summary>
  Public Sub fTokenGet()
    Dim strErrMsg As String
    Dim strSp As String
    Dim vNode As XmlNode
    Dim vElement As XmlElement
    Dim strQuery As String
    Dim pi2app As Pi2Proxy.Application
    Dim strO As String
    Dim strSo As String
    Dim strUser As String

    pi2app = New Pi2Proxy.Application()
    strQuery = ""

    'retrieve SP entityId
    vElement = m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager)
    If vElement Is Nothing Then Throw New Exception("info element expected")
    strSp = vElement.GetAttribute("sp")
    If strSp = "" Then Throw New Exception("empty sp")

    'retrieve strQuery
    vNode = m_vXmlElement.SelectSingleNode("a:query/text()", m_vXmlNamespaceManager)
    If vNode IsNot Nothing Then strQuery = vNode.Value

    'retrieve end user
    strO = ""
    strSo = ""
    strUser = ""
    strErrMsg = gfOsoUserGet(Me, strO, strSo, strUser)

    ' The version is appended only when a query is present: "a=1" becomes "a=1&pi2.wsk.ver="
    ' followed by the version, while an empty query stays empty.
    If strQuery <> "" Then
      strQuery += "&"
      strQuery += "pi2.wsk.ver=" + CWsAsWeb.m_gstrVer
    End If
    bfLogging.WriteFmt("CWsAswebSessSso::fTokenGet", "", "o/so={0}/{1} sp={2} strQuery=[{3}]",
        strO, strSo, strSp, strQuery)

    'get artifact
    pi2app.GetTokenByValueEx(strSp, strO, strSo, strQuery, -1, strErrMsg)
    strErrMsg = pi2app.Error
    If strErrMsg IsNot Nothing Then Throw New Exception(strErrMsg)
    strErrMsg = pi2app.Token
    If strErrMsg Is Nothing Then Throw New Exception("no artifact")
    ' The token is wrapped so it cannot break the response XML: "abc" becomes "<![CDATA[abc]]>",
    ' and a token already in CDATA is left as it is.
    If Not strErrMsg.StartsWith("<![CDATA[") Then strErrMsg = String.Format("<![CDATA[{0}]]>", strErrMsg)
    m_vStringBuilderResParam.Append(strErrMsg)
  End Sub


  ''' <summary>
  ''' get o/so/user from the session
  ''' </summary>
  Public Shared Function gfOsoUserGet(vCWsSrv As CWsSrv, ByRef strO As String, ByRef strSo As String, ByRef strUser As String) As String
    Dim strQuery As String
    Dim pi2app As Pi2Proxy.Application
    Dim iPid As Integer
    Dim vProcess As Process

    pi2app = New Pi2Proxy.Application()
    vProcess = CType(vCWsSrv.m_vdgfCreateObject.Invoke("CWebSocketSession"), CWebSocketSession).m_vProcess
    If vProcess.SessionId = 0 Then
      iPid = System.Diagnostics.Process.GetCurrentProcess.Id
    Else
      iPid = vProcess.Id
    End If
    strQuery = String.Format("<extra><pid>{0}</pid></extra>", iPid)
    pi2app.WhoEx(strQuery, strO, strSo, strUser)
    bfLogging.WriteFmt("CWsAswebSessSso::gfOsoUserGet", "", "pid={0} o/so/user={1}/{2}/{3}",
        iPid, strO, strSo, strUser)
    gfOsoUserGet = strQuery
  End Function
End Class
