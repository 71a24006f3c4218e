' Holds process-wide settings filled in at server startup, and sets up and tears down the global
' handler state. gInit installs the local factory and records the assembly directory and a version
' string; gWindowGet picks the window handle for handlers according to byWndType.
Imports Mitetia.Pki.Identity.Pi2.Common
Imports mitetia.webSocket.wsXml.msg

Public Class CWsAsWeb
	Friend Shared m_gCGit As New CGit
	Friend Shared m_gbyWndType As Byte
	Friend Shared m_gstrDir As String
	Friend Shared m_gstrVer As String
	Friend Shared m_gbLaunch As Boolean
	Friend Shared m_gbMwNew As Boolean
	Friend Shared m_gCThreadPoolCtxExchg As CThreadPool

	Public Shared Sub gInit()

		CWsSrvFactory.m_gCWsSrvFactory = New CWsSrvFactorySpMy

		CNode.gInit()

		m_gstrDir = System.Reflection.Assembly.GetExecutingAssembly().Location
		' Cuts at the last separator to keep the directory; both files named below must exist
		' there, or GetAssemblyName throws.
		m_gstrDir = m_gstrDir.Substring(0, m_gstrDir.LastIndexOf(IO.Path.DirectorySeparatorChar))
		m_gstrVer = String.Format("e{0}/w{1}", System.Reflection.AssemblyName.GetAssemblyName(IO.Path.Combine(m_gstrDir, "mitetia.webSocket.engine.exe")).Version.ToString(), System.Reflection.AssemblyName.GetAssemblyName(IO.Path.Combine(m_gstrDir, "mitetia.webSocket.wsXml.dll")).Version.ToString())
	End Sub

	Public Shared Sub gTerm()
		CNode.gTerm()
	End Sub

	Public Shared Function gWindowGet(vCWsSrv As CWsSrv) As Integer

		Dim hwnd As Integer = 0
		Dim vCWebSocketSession As CWebSocketSession

		' Values other than 1 and 2 give 0; type 2 relies on the process recorded when the session
		' connected.
		Select Case m_gbyWndType
			Case 0
				hwnd = 0
			Case 1
				hwnd = CType(CWin32.GetConsoleWindow(), Integer)
			Case 2 'window associated with process
				vCWebSocketSession = DirectCast(vCWsSrv.m_vdgfCreateObject("CWebSocketSession"), CWebSocketSession)
				Dim vProcess As Process = vCWebSocketSession.m_vProcess
				hwnd = CType(vProcess.MainWindowHandle, Integer)
		End Select

		Return hwnd
	End Function
End Class
