Imports System.IO.Compression
Imports System.Net

''' <summary>J5 with ContextClassTech = mitetiaAwski.Document: the context goes through the message bus
''' to a package subscribed from another session, of each version</summary>
Public Class BusContextTests
	Implements IDisposable

	Private Const CTX As String = "sess/pkgCieExch"
	Private ReadOnly m_vCEngine As New CEngine
	Private ReadOnly m_vCts As New CancellationTokenSource

	''' <summary>a package session: notes what is pushed to it and answers the queries, raw when old, when
	''' new as an r element tagged with another guid first, then with the query's</summary>
	Private Function fPkg(strGoblVers As String, bNew As Boolean, vQueue As ConcurrentQueue(Of String)) As CWsClient
		Dim p As New CWsClient(m_vCEngine.m_iPortSess)
		Dim strAttr = String.Format(" goblVers=""{0}""", strGoblVers)
		p.fReq("sess/msg", "fSubscribeOn", "<info urn=""mitetia.exchContext.query"" bBubbledMsg=""0"" who=""me""/>", strAttr)
		Dim post = Sub(str As String) p.fReq("sess/msg", "fPost", "<info urn=""mitetia.exchContext.response"" bRcvOnce=""1"" bBubble=""0"" sender=""Me""/><body><![CDATA[" & str & "]]></body>", strAttr)
		Task.Run(Sub()
					 Try
						 For Each m In p.m_vQueuePush.GetConsumingEnumerable(m_vCts.Token)
							 Dim strBody = gs(m, "a:param/a:body")
							 vQueue.Enqueue(strBody)
							 If Not bNew Then
								 post("ans:" & strBody)
							 ElseIf strBody.StartsWith("<q urn=""query""") Then
								 Dim e As New XmlDocument
								 e.LoadXml(strBody)
								 post("<r guid=""other"">not mine</r>")
								 post(String.Format("<r guid=""{0}"">ans:{1}</r>", e.DocumentElement.GetAttribute("guid"), e.DocumentElement.InnerText))
							 End If
						 Next
					 Catch
					 End Try
				 End Sub)
		Return p
	End Function

	<Fact>
	Public Sub J5_ContextThroughTheBusToOldAndNewPackages()
		m_vCEngine.regSet("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "ContextClassTech", "mitetiaAwski.Document")
		m_vCEngine.fStart("s")
		Using c As New CWsClient(m_vCEngine.m_iPortSess)
			Assert.Equal("1", c.fGet(CTX, "fContextConfig", "<info/>", "a:param/a:info/@bGoblins"))

			' a package below version 85 gets the raw queries only
			Dim q As New ConcurrentQueue(Of String)
			Using p = fPkg("0.84", False, q)
				Dim strGuid = c.fGet(CTX, "fContextStateInit", "<query guidSess=""S1""/>", "a:param/a:response/@guid")
				Assert.Equal("ans:hello", c.fGet(CTX, "fContextStateQuery", fQ(strGuid, "hello"), "a:param/a:response"))
				Assert.Equal("ans:once", c.fGet(CTX, "fContextInitQueryQuit", "<query>once</query>", "a:param/a:response"))
				Assert.Null(c.fErr(CTX, "fContextStateQuit", fQ(strGuid)))
				Assert.Equal({"hello", "once"}, q.ToArray())
			End Using

			' from 85 on every state change goes to the package, and only the answer tagged with the
			' query's guid is taken
			q = New ConcurrentQueue(Of String)
			Assert.True(gfWait(Function() c.fGet("sess/msg", "fDump", "<info urn=""mitetia.exchContext.query""/>", "a:param/a:node/a:subscr/@n") = "0", 10000))
			Using p = fPkg("0.164", True, q)
				Dim strGuid = c.fGet(CTX, "fContextStateInit", "<query guidSess=""S1""/>", "a:param/a:response/@guid")
				Assert.Equal("ans:hello", c.fGet(CTX, "fContextStateQuery", fQ(strGuid, "hello"), "a:param/a:response"))
				' the other guid's answer left in the node is not taken by the next query
				Assert.Equal("ans:again", c.fGet(CTX, "fContextStateQuery", fQ(strGuid, "again"), "a:param/a:response"))
				c.fReq(CTX, "fContextReset", fQ(strGuid))
				c.fReq(CTX, "fContextStateQuit", fQ(strGuid))
				Assert.True(gfWait(Function() q.Count = 5, 10000))
				Assert.Equal({"init"" guid=""{0}"" guidSess=""S1"">", "query"" guid=""{0}"">hello", "query"" guid=""{0}"">again", "reset"" guid=""{0}"">", "quit"" guid=""{0}"">"}.Select(
							 Function(x) String.Format("<q urn=""" & x & "</q>", strGuid)), q.ToArray())
			End Using

			' a package that never answers: the query ends with an error after 30 s
			Assert.True(gfWait(Function() c.fGet("sess/msg", "fDump", "<info urn=""mitetia.exchContext.query""/>", "a:param/a:node/a:subscr/@n") = "0", 10000))
			Using p As New CWsClient(m_vCEngine.m_iPortSess)
				p.fReq("sess/msg", "fSubscribeOn", "<info urn=""mitetia.exchContext.query"" bBubbledMsg=""0"" who=""me""/>", " goblVers=""0.164""")
				Dim strGuid = c.fGet(CTX, "fContextStateInit", "<query/>", "a:param/a:response/@guid")
				c.send(CTX, "fContextStateQuery", fQ(strGuid, "silent"))
				Assert.Equal("no package response", gErr(c.fRes(45000)))
			End Using
		End Using
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_vCts.Cancel()
		m_vCEngine.Dispose()
	End Sub
End Class

''' <summary>J3: fPkgSwitch as the session engine sees it; fInstall of a .NET package from a local URL,
''' then created by sess/com; fInstall of a COM package until it waits for the user-session engine</summary>
Public Class InstallTests
	Implements IDisposable

	Private Const INSTALL As String = "glob/install"
	Private ReadOnly m_vCEngine As New CEngine
	Private ReadOnly m_vHttpListener As New HttpListener
	Private ReadOnly m_strUrl As String = String.Format("http://127.0.0.1:{0}/pkg", gPortFree())
	Private ReadOnly m_vDict As New Dictionary(Of String, Byte())

	''' <summary>a package: the demo dll (file version 1.2.3.4) and its manifest</summary>
	Private Sub pkgAdd(strProgId As String, strV As String, strInss As String)
		Dim ms As New MemoryStream
		Using z As New ZipArchive(ms, ZipArchiveMode.Create, True)
			Using w As New StreamWriter(z.CreateEntry("manifest.xml").Open())
				w.Write(String.Format("<manifest><main progId=""{0}"" v=""{1}"" dll=""mitetia.wskDemo.dll""/>{2}</manifest>", strProgId, strV, strInss))
			End Using
			z.CreateEntryFromFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mitetia.wskDemo.dll"), "mitetia.wskDemo.dll")
		End Using
		m_vDict(String.Format("/pkg/{0}_v{1}.zip", strProgId, strV)) = ms.ToArray()
	End Sub

	Public Sub New()
		m_vHttpListener.Prefixes.Add(m_strUrl & "/")
		m_vHttpListener.Start()
		Task.Run(Sub()
					 Try
						 Do
							 Dim c = m_vHttpListener.GetContext()
							 Dim ab As Byte() = Nothing
							 If m_vDict.TryGetValue(c.Request.Url.AbsolutePath, ab) Then c.Response.OutputStream.Write(ab, 0, ab.Length) Else c.Response.StatusCode = 404
							 c.Response.Close()
						 Loop
					 Catch
					 End Try
				 End Sub)
	End Sub

	<Fact>
	Public Sub J3_PkgSwitchAndInstallOfDotNetAndComPackages()
		Dim strAw = Path.Combine(m_vCEngine.m_strDir, "aw")
		m_vCEngine.regSet("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\Esd\Settings", "LPCDir", strAw & "/lpc/")
		m_vCEngine.regSet("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\Esd\Settings", "LPDir", strAw & "/lp/")
		pkgAdd("mitetia.wskDemo.Calc", "1.2.3.4", "")
		pkgAdd("mitetia.wskDemo.Calc", "2.0.0.0", "")
		pkgAdd("mitetia.comDemo.Calc", "1.2.3.4", "<inss bLckNo=""1""><ins c=""cp"" src=""$SRC\mitetia.wskDemo.dll"" dst=""$AWSYS\com\""/>" &
			   "<ins c=""cp"" src=""$SRC\manifest.xml"" dst=""$AWSYS\com\m.xml""/><ins c=""del"" src=""$AWSYS\com\m.xml""/></inss>")
		m_vCEngine.fStart("g")
		m_vCEngine.fStart("s")
		Using g As New CWsClient(m_vCEngine.m_iPortGlob), s As New CWsClient(m_vCEngine.m_iPortSess)
			Assert.Equal("bGoblins empty", g.fErr(INSTALL, "fPkgSwitch", "<info progId=""pkg.Ctx""/>"))
			Assert.Null(g.fErr(INSTALL, "fPkgSwitch", "<info progId=""pkg.Ctx"" bGoblins=""1"" browser=""b.exe"" url=""http://127.0.0.1:9/launch""/>"))
			' Mono writes the registry file a few seconds later; the session engine reads it then
			Assert.True(gfWait(Function() m_vCEngine.fRegGet("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowserUrl") IsNot Nothing, 15000))
			Dim r = s.fReq("sess/pkgCieExch", "fContextConfig", "<info/>")
			Assert.Equal({"pkg.Ctx", "1", "b.exe", "http://127.0.0.1:9/launch"}, {"ctxClass", "bGoblins", "browser", "url"}.Select(Function(x) gs(r, "a:param/a:info/@" & x)))

			' .NET package: missing -> refused in mode 0, downloaded and kept in mode 1, then created
			Dim strInfo = "<info byMode=""{0}"" progId=""mitetia.wskDemo.Calc,mitetia.wskDemo.CCalc"" ver=""{1}"" url=""" & m_strUrl & """/>"
			Assert.Contains("--version mismatch [", g.fErr(INSTALL, "fInstall", String.Format(strInfo, 0, "1.2.3.4")))
			r = g.fReq(INSTALL, "fInstall", String.Format(strInfo, 1, "1.2.3.4"))
			Assert.Equal({"check", "download", "check"}, r.GetElementsByTagName("step").Cast(Of XmlElement).Select(Function(x) x.GetAttribute("n")))
			Assert.True(File.Exists(strAw & "/lpc/System/wskPkg/mitetia.wskDemo.Calc/v_1.2.3.4/_a.zip"))
			Assert.Contains("mismatch manifest/dll version: 2.0.0.0/1.2.3.4", g.fErr(INSTALL, "fInstall", String.Format(strInfo, 1, "2.0.0.0")))

			r = s.fReq("sess/com", "fCreateExchRelease", "<ps progId=""mitetia.wskDemo.Calc,mitetia.wskDemo.CCalc,1.2.3.4"" f=""Add""><p t=""i"">5</p><p t=""i"" d=""o""/></ps>")
			Assert.Equal("5", gs(r, "a:param/a:ps/a:p"))
			Assert.True(File.Exists(m_vCEngine.m_strDir & "/home/.local/share/Mitetia/webSocket/wskPkg/mitetia.wskDemo.Calc/v_1.2.3.4/mitetia.wskDemo.dll"))
			Assert.Equal("cannot found the requested version", s.fErr("sess/com", "fCreate", "<info progId=""mitetia.wskDemo.Calc,mitetia.wskDemo.CCalc,9.9.9.9""/>"))
			' without a version the newest of the user's copies is taken: 1.10 after 1.9
			Dim strUserPkg = m_vCEngine.m_strDir & "/home/.local/share/Mitetia/webSocket/wskPkg/mitetia.wskDemo.Calc/"
			Directory.CreateDirectory(strUserPkg & "v_1.9.0.0")
			Directory.CreateDirectory(strUserPkg & "v_1.10.0.0")
			File.Copy(strUserPkg & "v_1.2.3.4/mitetia.wskDemo.dll", strUserPkg & "v_1.10.0.0/mitetia.wskDemo.dll")
			r = s.fReq("sess/com", "fCreateExchRelease", "<ps progId=""mitetia.wskDemo.Calc,mitetia.wskDemo.CCalc"" f=""Add""><p t=""i"">6</p><p t=""i"" d=""o""/></ps>")
			Assert.Equal("6", gs(r, "a:param/a:ps/a:p"))
			' a version that would lead out of the package store is refused before anything is fetched
			Assert.Equal("1.2.3.4/../../x is not a folder name", g.fErr(INSTALL, "fInstall", String.Format(strInfo, 2, "1.2.3.4/../../x")))

			' COM package: its steps run, then the install waits for the engine of the user's session
			Dim strErr = g.fErr(INSTALL, "fInstall", "<info byMode=""1"" progId=""mitetia.comDemo.Calc"" ver=""1.2.3.4"" url=""" & m_strUrl & """/>")
			Assert.Contains("--wsk session instance is not running or not listening", strErr)
			Assert.Matches("<step n=""check"" clsid=""NONE""/><step n=""download"".*<step n=""install"" nIns=""3""/><step n=""insCp""", strErr)
			Assert.Equal({"mitetia.wskDemo.dll"}, Directory.GetFiles(strAw & "/lpc/System/com").Select(AddressOf Path.GetFileName))
		End Using
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_vHttpListener.Stop()
		m_vCEngine.Dispose()
	End Sub
End Class
