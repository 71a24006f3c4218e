Imports mitetia.middleware.client.layer1.l1
Imports System
Imports System.Xml
Imports Mitetia.Pki.Identity.Pi2.Common
Imports System.Net

Friend Class CWsMisc
    Inherits l1.CWsSrv

    Private Shared m_gSTR As String

    Private m_strGuid As String

    ''' <summary>
    ''' Shared cookie container. Cookies received by any fHttp call are sent again on later calls
    ''' from every CWsMisc instance.
    ''' </summary>
    Private Shared m_gvCookieContainer As System.Net.CookieContainer = New System.Net.CookieContainer

    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs, strBinding)

        m_strName = "wsMisc"
        m_strVer = "1.0"
        m_strErrSrcDefault = "WS_Misc (" & System.Environment.MachineName & ")"
    End Sub

    Protected Overrides Sub Process()
        m_strGuid = CType(m_vObject, String)

        Try
            Select Case m_strFunc
                Case "fHttp"
                    http()

                Case Else
                    Throw New Exception("unknown function")
            End Select
        Catch ex As Exception
            ' Logs with the request guid, then rethrows so the base class records the error.
            CGlobal.m_gCGlobal.m_vCLoggingEnvironment.Write("CWsInt::Process", "{e}", String.Format("EXCEPTION guid={0} {1}", m_strGuid, CMisc.gEx2Str(ex, 0)))
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sends the inner XML of a:data to the url attribute of a:info with a 30 s timeout. The reply
    ''' is returned inside &lt;data&gt;.
    ''' </summary>
    Public Sub http()
        Dim vCHttp As mitetia.middleware.client.layer1.l1.CHttp = New mitetia.middleware.client.layer1.l1.CHttp()

        vCHttp.m_dwToMsec = 30 * 1000
        vCHttp.m_vCookieContainer = m_gvCookieContainer

        Dim vXmlElement As XmlElement = CType(m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager), XmlElement)
        Dim strUrl As String = vXmlElement.GetAttribute("url")
        Dim str As String

        str = vCHttp.Exchange(m_vXmlElement.SelectSingleNode("a:data", m_vXmlNamespaceManager).InnerXml, strUrl)

        ' Removes a leading XML declaration so the reply can nest inside <data>. For example,
        ' "<?xml version="1.0"?><r/>" becomes "<r/>". Other replies are inserted as they are,
        ' without escaping.
        If str.StartsWith("<?xml ") Then
            str = str.Substring(str.IndexOf("?>") + 2)
        End If

        m_vStringBuilderResParam.Append(String.Format("<data>{0}</data>", str))
    End Sub

End Class
