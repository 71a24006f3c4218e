' WebSocket server whose first start reads the shared configuration and sets up global state, and
' whose last stop tears it down. Each message is answered synchronously through a fresh CWsSrv,
' with the session offered to handlers by name. Connections are closed when their origin fails the
' check or, outside global mode, when the client process runs in another OS session.
Imports SuperWebSocket
Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Logging
Imports mitetia.webSocket.wsXml.msg

Public Class CWebSocketServer
	Inherits WebSocketServer(Of CWebSocketSession)

	Private Shared m_gbInit As Boolean = False
	''' <summary>
	''' Instances started and not yet stopped: the last one to stop ends the global setup.
	''' </summary>
	Private Shared m_giStarted As Integer = 0

	Protected Overrides Sub OnStartup()

		' Only the first start reads the options: an empty byWndType becomes 0, bLaunch is true
		' only for "1", and bMwNew falls back to "0" when the registry value is absent.
		If Not m_gbInit Then
			CWsSrvFactorySpMy.m_gstrType = Me.Config.Options("type")
			CWsSrvFactorySpMy.m_gvCOriginCtl = New COriginCtl(Me.Config.Options("xmlFull"))
			CWsAsWeb.gInit()
			Dim s As String = Me.Config.Options("byWndType")
			If s = "" Then
				s = 0
			End If
			CWsAsWeb.m_gbyWndType = CByte(s)
			CWsAsWeb.m_gbLaunch = Me.Config.Options("bLaunch") = "1"
			s = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Mitetia\Middleware\Server\Engine\AuthProxy\", "bMwNew", "0"))
			If s = "1" Then
				CWsAsWeb.m_gbMwNew = True
			End If
			m_gbInit = True
		End If

		AddHandler Me.NewMessageReceived, AddressOf dgNewMessageReceived
		AddHandler Me.SessionClosed, AddressOf dgSessionClosed
		AddHandler Me.NewSessionConnected, AddressOf dNewSessionConnected
		m_giStarted += 1

		MyBase.OnStartup()
	End Sub

	Protected Overrides Sub OnStopped()
		' Removed, so a start that follows adds them once again.
		RemoveHandler Me.NewMessageReceived, AddressOf dgNewMessageReceived
		RemoveHandler Me.SessionClosed, AddressOf dgSessionClosed
		RemoveHandler Me.NewSessionConnected, AddressOf dNewSessionConnected
		m_giStarted -= 1
		If m_giStarted = 0 Then
			CWsAsWeb.gTerm()
			m_gbInit = False
		End If
		MyBase.OnStopped()
	End Sub

	Public Sub dgNewMessageReceived(session As CWebSocketSession, strReq As String)

		Dim strResp As String

		Dim vCWsSrv As CWsSrv = New CWsSrv
		' This id only pairs the begin and end log lines of one exchange.
		Dim guid As String = System.Guid.NewGuid().ToString()
		bfLogging.WriteFmt("CWebSocketServer::dgNewMessageReceived", "", "B_{0}:{1} {2} {3}", session.IdentityKey, session.RemoteEndPoint.Port, guid, strReq)

		CWsAswebGlobGen.gProcessLog(session.m_vProcess)

		' "websocket" is the only binding the factory accepts, and passing dgfCreateObject lets
		' handlers reach this session by name.
		strResp = vCWsSrv.Exchange(strReq, "websocket", AddressOf session.dgfCreateObject, Nothing)

		bfLogging.WriteFmt("CWebSocketServer::dgNewMessageReceived", "", "E_{0}:{1} {2} {3}", session.IdentityKey, session.RemoteEndPoint.Port, guid, strResp)
		session.SendResponse(strResp)

	End Sub

	Public Sub dNewSessionConnected(vCWebSocketSession As CWebSocketSession)

		If CWsSrvFactorySpMy.m_gvCOriginCtl.fCheck(vCWebSocketSession.Origin) = False Then
			vCWebSocketSession.Close()
			Return
		End If

		vCWebSocketSession.m_vProcess = CWsAswebGlobGen.gfGetProcess(vCWebSocketSession)
		If CWsSrvFactorySpMy.m_gstrType = "global" Then
			Return
		End If

		' Session 0 always passes; with the server in session 1, a client process in session 2 is
		' closed while one in session 1 stays connected.
		If vCWebSocketSession.m_vProcess.SessionId > 0 And Not vCWebSocketSession.m_vProcess.SessionId = Process.GetCurrentProcess.SessionId Then
			vCWebSocketSession.Close()
		End If

	End Sub

	Public Sub dgSessionClosed(session As CWebSocketSession, e As SuperSocket.SocketBase.CloseReason)
		CNode.gSessionRemove(session)
	End Sub

End Class
