Imports System.Net
Imports System.Net.Sockets

Public Module CDrv
	Public Const NS As String = "http://www.mitetia.com/pki/identity/pi2/local/asweb/"

	Public Function gPortFree() As Integer
		Dim l As New TcpListener(IPAddress.Loopback, 0)
		l.Start()
		gPortFree = CType(l.LocalEndpoint, IPEndPoint).Port
		l.Stop()
	End Function

	''' <summary>the text of the node an XPath (prefix a: the answer's namespace) selects, Nothing if none</summary>
	Public Function gs(v As XmlElement, strXPath As String) As String
		Dim m As New XmlNamespaceManager(v.OwnerDocument.NameTable)
		m.AddNamespace("a", v.NamespaceURI)
		Dim n = v.SelectSingleNode(strXPath, m)
		Return If(n Is Nothing, Nothing, n.InnerText)
	End Function

	Public Function gErr(v As XmlElement) As String
		Return gs(v, "a:errors/a:error/a:descr")
	End Function

	Public Function fQ(strGuid As String, Optional strText As String = "") As String
		Return String.Format("<query guid=""{0}"">{1}</query>", strGuid, strText)
	End Function

	''' <summary>waits up to iMs for a condition</summary>
	Public Function gfWait(f As Func(Of Boolean), iMs As Integer) As Boolean
		Dim sw = Stopwatch.StartNew()
		Do Until f()
			If sw.ElapsedMilliseconds > iMs Then Return False
			Thread.Sleep(100)
		Loop
		Return True
	End Function
End Module

''' <summary>an RFC 6455 client of the 008 servers; fPush answers are queued apart</summary>
Public Class CWs
	Implements IDisposable

	Private ReadOnly m_vClientWebSocket As New ClientWebSocket
	Private ReadOnly m_vQueueRes As New BlockingCollection(Of XmlElement)
	Public ReadOnly m_vQueuePush As New BlockingCollection(Of XmlElement)

	Public Sub New(iPort As Integer)
		m_vClientWebSocket.ConnectAsync(New Uri(String.Format("ws://127.0.0.1:{0}/", iPort)), New CancellationTokenSource(10000).Token).Wait()
		Task.Run(AddressOf receiveLoop)
	End Sub

	Private Sub receiveLoop()
		Dim aBuf(65535) As Byte
		Try
			Do
				Dim ms As New MemoryStream
				Do
					Dim r = m_vClientWebSocket.ReceiveAsync(New ArraySegment(Of Byte)(aBuf), CancellationToken.None).Result
					If r.MessageType = WebSocketMessageType.Close Then Exit Try
					ms.Write(aBuf, 0, r.Count)
					If r.EndOfMessage Then Exit Do
				Loop
				Dim d As New XmlDocument
				d.LoadXml(Text.Encoding.UTF8.GetString(ms.ToArray()))
				If d.DocumentElement.GetAttribute("func") = "fPush" Then m_vQueuePush.Add(d.DocumentElement) Else m_vQueueRes.Add(d.DocumentElement)
			Loop
		Catch
		End Try
	End Sub

	Public Sub send(strNs As String, strFunc As String, strParam As String, Optional strParamAttr As String = "")
		Dim str = String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""{0}{1}"" version=""0.1"" id=""1"" func=""{2}""><header host=""t""/><param{3}>{4}</param></req>",
								NS, strNs, strFunc, strParamAttr, strParam)
		m_vClientWebSocket.SendAsync(New ArraySegment(Of Byte)(Text.Encoding.UTF8.GetBytes(str)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
	End Sub

	''' <summary>the next answer, Nothing when none came in iMs</summary>
	Public Function fRes(iMs As Integer) As XmlElement
		Dim v As XmlElement = Nothing
		m_vQueueRes.TryTake(v, iMs)
		Return v
	End Function

	''' <summary>one request and its answer (the res element)</summary>
	Public Function fReq(strNs As String, strFunc As String, strParam As String, Optional strParamAttr As String = "") As XmlElement
		send(strNs, strFunc, strParam, strParamAttr)
		fReq = fRes(30000)
		Assert.True(fReq IsNot Nothing, strFunc & " answered within 30 s")
	End Function

	Public Function fGet(strNs As String, strFunc As String, strParam As String, strXPath As String) As String
		Return gs(fReq(strNs, strFunc, strParam), strXPath)
	End Function

	Public Function fErr(strNs As String, strFunc As String, strParam As String) As String
		Return gErr(fReq(strNs, strFunc, strParam))
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Try
			m_vClientWebSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "", New CancellationTokenSource(3000).Token).Wait()
		Catch
		End Try
	End Sub
End Class

''' <summary>copies of the engine's folder (this output) whose servers listen on free loopback ports,
''' started as the README starts the engine, with their own registry (MONO_REGISTRY_PATH for HKLM,
''' HOME for HKCU) and log; the processes they start are ended after</summary>
Public Class CEngine
	Implements IDisposable

	Public ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "drivers_" & Guid.NewGuid().ToString("N"))
	Public ReadOnly m_iPortGlob As Integer = gPortFree()
	Public ReadOnly m_iPortSess As Integer = gPortFree()
	Public m_bLaunch As Boolean
	Public m_strBot As String = "drv" & Guid.NewGuid().ToString("N").Substring(0, 9)
	Private ReadOnly m_vListProcess As New List(Of Process)

	''' <summary>starts the engine of a type (g or s) and returns its server's port</summary>
	Public Function fStart(strType As String) As Integer
		Dim strDir = Path.Combine(m_strDir, strType)
		Directory.CreateDirectory(strDir)
		For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
			File.Copy(f, Path.Combine(strDir, Path.GetFileName(f)))
		Next
		Dim fnConfig = Path.Combine(strDir, "mitetia.webSocket.engine.exe.config")
		Dim strConfig = File.ReadAllText(fnConfig).Replace("10219", m_iPortGlob.ToString()).Replace("10220", m_iPortSess.ToString()).Replace("10230", gPortFree().ToString()).Replace("/var/tmp/mitetia/", strDir & "/").Replace("security=""Tls""", "security=""None""")
		If m_bLaunch Then strConfig = strConfig.Replace("bLaunch=""0""", "bLaunch=""1""")
		File.WriteAllText(fnConfig, strConfig)
		Dim vInfo As New ProcessStartInfo("mono", "mitetia.webSocket.engine.exe -run -id 9 -type " & strType & " -mode c") With {
			.WorkingDirectory = strDir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
		vInfo.EnvironmentVariables("MONO_IOMAP") = "all"
		vInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(m_strDir, "reg")
		vInfo.EnvironmentVariables("HOME") = Path.Combine(m_strDir, "home")
		vInfo.EnvironmentVariables("TMPDIR") = m_strDir
		Dim vProcess = Process.Start(vInfo)
		m_vListProcess.Add(vProcess)
		Dim strLine = vProcess.StandardOutput.ReadLine()
		Assert.True(strLine IsNot Nothing AndAlso strLine.Contains("started"), "engine start: " & strLine)
		Return If(strType = "g", m_iPortGlob, m_iPortSess)
	End Function

	''' <summary>the file in which Mono keeps a key's values (set before the engines start)</summary>
	Private Function fnReg(strKey As String) As String
		Dim astr = strKey.Split({"\"c}, 2)
		Dim strRoot = If(astr(0) = "HKEY_CURRENT_USER", Path.Combine(m_strDir, "home", ".mono", "registry", "CurrentUser"), Path.Combine(m_strDir, "reg", "LocalMachine"))
		Return Path.Combine(strRoot, astr(1).ToLowerInvariant().Replace("\"c, "/"c), "values.xml")
	End Function


	Public Sub regSet(strKey As String, strName As String, strVal As String)
		Dim fn = fnReg(strKey)
		Dim d = If(File.Exists(fn), XDocument.Load(fn), New XDocument(<values/>))
		d.Root.Add(<value name=<%= strName %> type="string"><%= strVal %></value>)
		Directory.CreateDirectory(Path.GetDirectoryName(fn))
		d.Save(fn)
	End Sub

	Public Function fRegGet(strKey As String, strName As String) As String
		Dim fn = fnReg(strKey)
		Return If(File.Exists(fn), XDocument.Load(fn).Root.Elements().Where(Function(x) x.@name = strName).Select(Function(x) x.Value).FirstOrDefault(), Nothing)
	End Function

	Public Function fBots() As Process()
		Return Process.GetProcessesByName(m_strBot)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		For Each p In m_vListProcess.Concat(fBots())
			Try
				If Not p.HasExited Then p.Kill()
				p.WaitForExit(5000)
			Catch
			End Try
		Next
		Try
			Directory.Delete(m_strDir, True)
		Catch
		End Try
	End Sub
End Class
