' Session that records the client's process, lets message handlers fetch the session itself by
' name, and can look up the TCP state of its own connection.
Imports SuperWebSocket
Imports Mitetia.Logging
Imports System.Diagnostics
Imports System.Net.NetworkInformation
Imports SuperSocket.SocketBase

Public Class CWebSocketSession
	Inherits WebSocketSession(Of CWebSocketSession)

	Friend m_vProcess As Process

	''' <summary>
	''' Only the exact name "CWebSocketSession" yields this session; any other name returns Nothing.
	''' </summary>
	Public Function dgfCreateObject(strObjectSpec As String) As Object

		Dim vObj As Object = Nothing

		If strObjectSpec = "CWebSocketSession" Then
			vObj = Me
		End If

		Return vObj
	End Function

	Public Function tcpState() As TcpState

		' Stays Unknown when no active connection has the same remote endpoint; the first match
		' wins.
		Dim vTcpState As TcpState = TcpState.Unknown
		Dim vIPGlobalProperties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
		Dim avTcpConnectionInformation As TcpConnectionInformation() = vIPGlobalProperties.GetActiveTcpConnections()

		For Each vTcpConnectionInformation As TcpConnectionInformation In avTcpConnectionInformation
			If Me.RemoteEndPoint.Equals(vTcpConnectionInformation.RemoteEndPoint) Then
				vTcpState = vTcpConnectionInformation.State
				Exit For
			End If
		Next

		Return vTcpState
	End Function
End Class
