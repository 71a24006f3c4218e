' Handler base that applies settings carried as attributes of the request element: an idle timeout
' for the session and a two-part version number.
Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Logging


Public Class CWsSrvAsweb
	Inherits CWsSrv

	Friend m_iGoblinsVers As Integer

	Public Sub New(strNs As String, strBinding As String)
		MyBase.New(strNs, strBinding)
		m_iGoblinsVers = 0
	End Sub

	Protected Overrides Sub Process()

		Dim strVal As String, vCWebSocketSession As CWebSocketSession
		Dim i As Integer
		Dim vact As String()
		Dim j As Integer

		strVal = m_vXmlElement.GetAttribute("timeoutIdle")
		If strVal <> "" Then
			vCWebSocketSession = DirectCast(m_vdgfCreateObject("CWebSocketSession"), CWebSocketSession)
			i = CInt(strVal)
			j = vCWebSocketSession.IdleSessionTimeOut
			' The timeout is written and logged only when it changes.
			If i <> j Then
				vCWebSocketSession.IdleSessionTimeOut = i
				bfLogging.WriteFmt("CWsSrvAsweb::Process", "", "sess {0}:{1} IdleSessionTimeOut changed from {2} to {3}", vCWebSocketSession.IdentityKey, vCWebSocketSession.RemoteEndPoint.Port, j, i)
			End If
		End If

		strVal = m_vXmlElement.GetAttribute("goblVers")
		If strVal <> "" Then
			vact = strVal.Split("."c)
			' Packs major.minor as major * 65536 + minor, so "2.5" gives 131077; the value needs
			' at least one dot, and any parts after the second are ignored.
			m_iGoblinsVers = CInt(CDbl(vact(0)) * (2 ^ 16) + CDbl(vact(1)))
		End If
	End Sub

End Class
