' Maps a binding and request namespace to the handler class that serves it. The server type read
' at startup decides which set is open: two global namespaces (gen, install) or seven session
' ones.
Imports Mitetia.Pki.Identity.Pi2.Common

Public Class CWsSrvFactorySpMy
	Inherits CWsSrvFactory

	''' <summary>
	''' Set from the type option on the first server start; "global" and "session" are the values
	''' handled below.
	''' </summary>
	Friend Shared m_gstrType As String = ""
	Friend Shared m_gvCOriginCtl As COriginCtl

	Public Overrides Function CreateCWsSrv(ByVal strNs As String, strBinding As String) As CWsSrv

		Dim vCWsSrv As CWsSrv = Nothing

		If strBinding = "websocket" Then

			' Any other type leaves vCWsSrv as Nothing and returns it, while an unknown namespace
			' under a known type throws.
			Select Case m_gstrType

				Case "global"

					Select Case strNs

						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/glob/gen" : vCWsSrv = New CWsAswebGlobGen(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/glob/install" : vCWsSrv = New CWsAswebGlobInstall(strNs, strBinding)

						Case Else
							Throw New Exception("unknown namespace " & strNs)
					End Select

				Case "session"

					Select Case strNs

						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/apdu" : vCWsSrv = New CWsAswebSessApdu(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/bot" : vCWsSrv = New CWsAswebSessBot(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/com" : vCWsSrv = New CWsAswebSessCom(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/mgtCred" : vCWsSrv = New CWsAswebSessMgtCred(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/msg" : vCWsSrv = New CWsAsWebSessMsg(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/pkgCieExch" : vCWsSrv = New CWsAsWebSessPkgCieExch(strNs, strBinding)
						Case "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/sso" : vCWsSrv = New CWsAswebSessSso(strNs, strBinding)

						Case Else
							Throw New Exception("unknown namespace " & strNs)
					End Select

			End Select

		Else
			Throw New Exception(String.Format("unknown binding {0}", strBinding))
		End If

		Return vCWsSrv
	End Function

End Class
