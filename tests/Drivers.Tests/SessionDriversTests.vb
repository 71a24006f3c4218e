''' <summary>one session engine (-type s, bLaunch on) for J5 (As2Context), J6-J10: the user alice of
''' office O1/SO1 signed in (layer 1's oSo), a bot command and a browser that notes what it opens</summary>
Public Class CSessFixture
	Inherits CEngine

	''' <summary>
	''' m_iPort is the session engine's port, as returned by fStart("s").
	''' </summary>
	Public ReadOnly m_iPort As Integer
	''' <summary>
	''' The browser script appends its arguments here, one line per run, so tests can see what it
	''' opened.
	''' </summary>
	Public ReadOnly m_fnLaunched As String

	Public Sub New()
		' m_bLaunch is set before fStart, which rewrites the config's bLaunch attribute to 1. The
		' folder is created here because the script and the bot copy are written into it before
		' fStart runs.
		m_bLaunch = True
		Directory.CreateDirectory(m_strDir)
		m_fnLaunched = Path.Combine(m_strDir, "launched.txt")
		Dim fnBrowser = Path.Combine(m_strDir, "browser.sh")
		File.WriteAllText(fnBrowser, "#!/bin/sh" & vbLf & "echo ""$@"" >> " & m_fnLaunched & vbLf)
		' chmod runs to completion so the script is executable before the engine can start it.
		Process.Start("chmod", "+x " & fnBrowser).WaitForExit()
		' A copy of /bin/sleep under the random name m_strBot gives a process that fBots finds by
		' name. The cmd value below runs it for 120 seconds.
		File.Copy("/bin/sleep", Path.Combine(m_strDir, m_strBot))
		' The signed-in user O1/SO1/alice is what J5 later reads back as o, so and user.
		regSet("HKEY_CURRENT_USER\SOFTWARE\Mitetia\pki\identity\pi2\sc\mwNew", "oSo", "O1/SO1/alice")
		' The default value of the chrome.exe App Paths key names the recording script.
		regSet("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe", "", fnBrowser)
		regSet("HKEY_LOCAL_MACHINE\SOFTWARE\Mitetia\Middleware\3rdParty\bot", "detect", "bot;" & m_strBot)
		regSet("HKEY_LOCAL_MACHINE\SOFTWARE\Mitetia\Middleware\3rdParty\bot", "cmd", Path.Combine(m_strDir, m_strBot) & " 120")
		' Every registry value is written before the engine starts, as fnReg requires.
		m_iPort = fStart("s")
	End Sub
End Class

''' <summary>
''' All tests share one CSessFixture through IClassFixture, so they all talk to the same running
''' engine, registry and bot.
''' </summary>
Public Class SessionDriversTests
	Implements IClassFixture(Of CSessFixture)

	Private Const CTX As String = "sess/pkgCieExch"
	Private ReadOnly m_v As CSessFixture

	Public Sub New(v As CSessFixture)
		m_v = v
	End Sub

	<Fact>
	Public Sub J5_ContextStateThroughAs2Context()
		Using c As New CWsClient(m_v.m_iPort)
			' The guid returned here tags the later state calls.
			Dim strGuid = c.fGet(CTX, "fContextStateInit", "<query guidSess=""S1""/>", "a:param/a:response/@guid")
			Assert.Equal("1", c.fGet(CTX, "fContextConfig", "<info/>", "a:param/a:info/@bCtxRunning"))
			' SessionSet is reached through IDispatch, which a managed stand-in does not offer under Mono
			Assert.Equal("sess=;hwnd=0;hello", c.fGet(CTX, "fContextStateQuery", fQ(strGuid, "hello"), "a:param/a:response"))
			' A query without a guid fails with empty guid, and a guid with no text fails with
			' empty query.
			Assert.Equal("empty guid", c.fErr(CTX, "fContextStateQuery", "<query>hello</query>"))
			Assert.Equal("empty query", c.fErr(CTX, "fContextStateQuery", fQ(strGuid)))
			' fContextInitQueryQuit runs init, query and quit in one call, so it needs no guid.
			Assert.Equal("sess=;hwnd=0;once", c.fGet(CTX, "fContextInitQueryQuit", "<query>once</query>", "a:param/a:response"))
			Assert.Null(c.fErr(CTX, "fContextReset", fQ(strGuid)))
			' fContextReset without a guid still reports no error.
			Assert.Null(c.fErr(CTX, "fContextReset", "<query/>"))
			Assert.Null(c.fErr(CTX, "fContextStateQuit", fQ(strGuid)))
			Assert.Equal("no object for the given guid", c.fErr(CTX, "fContextStateQuery", fQ(strGuid, "x")))
			' With bSso set, the reply is read for o, so and user, which match the fixture's oSo
			' value.
			Dim r = c.fReq(CTX, "fContextConfig", "<info bSso=""1""/>")
			Assert.Equal({"0", "0", "O1", "SO1", "alice"}, {"bCtxRunning", "bGoblins", "o", "so", "user"}.Select(Function(x) gs(r, "a:param/a:info/@" & x)))
		End Using
	End Sub

	<Fact>
	Public Sub J6_ExplorerParamsAvailabilityInvoke()
		Using c As New CWsClient(m_v.m_iPort)
			c.fReq(CTX, "fExplorerParamsSet", "<info cc=""12"" oc=""3"" oac=""x"" d=""5"" up=""u=1"" ProductCode=""PC"" TypePolicyCode=""TP"" Multi=""1"" MultiSessionId=""M9""/>")
			c.fReq(CTX, "fExplorerParamsSet", "<info oac=""4""/>")
			Dim r = c.fReq(CTX, "fExplorerParamsGet", "")
			Assert.Equal({"12", "3", "4", "5", "u=1", "PC", "TP", "1", "M9"},
						 {"cc", "oc", "oac", "d", "up", "ProductCode", "TypePolicyCode", "Multi", "MultiSessionId"}.Select(Function(x) gs(r, "a:param/a:info/@" & x)))
			Assert.Equal("1", c.fGet(CTX, "fExplorerIsAvailable", "", "a:param/a:info/@b"))
			Assert.Equal("1", c.fGet(CTX, "fExplorerInvoke", "", "a:param/a:info/@b"))
			Assert.Null(c.fErr(CTX, "fExplorerInvokeOff", ""))
		End Using
	End Sub

	<Fact>
	Public Sub J7_SsoEchoLaunchTokenGet()
		Using c As New CWsClient(m_v.m_iPort)
			Assert.Equal("abc", c.fGet("sess/sso", "fEcho", "<x>abc</x>", "a:param"))

			Dim strUrl = "http://127.0.0.1:9/page?a=1"
			Assert.Null(c.fErr("sess/sso", "fLaunchUrl", "<url>" & strUrl.Replace("&", "&amp;") & "</url>"))
			' The script runs apart from the call, so the test polls up to 10 s for the URL in the
			' file.
			Assert.True(gfWait(Function() File.Exists(m_v.m_fnLaunched) AndAlso File.ReadAllText(m_v.m_fnLaunched).Contains(strUrl), 10000), "the browser opened the url")
			' A value without a scheme is refused.
			Assert.Equal("url expected", c.fErr("sess/sso", "fLaunchUrl", "<url>page</url>"))

			' only the listed browser is started: another program is ignored
			Dim strBrowser = Path.Combine(m_v.m_strDir, "browser.sh")
			Assert.Null(c.fErr("sess/sso", "fLaunch", "<query>" & strBrowser & ";refused</query>"))
			Assert.NotNull(c.fErr("sess/sso", "fLaunch", "<query>C:\Program Files (x86)\Google\Chrome\Application\chrome.exe;http://127.0.0.1:9/</query>"))
			' the listed browser gets a url only, no command-line flag
			Assert.Equal("url expected", c.fErr("sess/sso", "fLaunch", "<query>C:\Program Files (x86)\Google\Chrome\Application\chrome.exe;--renderer-cmd-prefix=x</query>"))
			' The pause gives any started script time to write before the file is read.
			Thread.Sleep(500)
			Assert.DoesNotContain("refused", File.ReadAllText(m_v.m_fnLaunched))

			Dim r = c.fReq("sess/sso", "fTokenGet", "<info sp=""SP1""/><query>a=b</query>")
			' The token starts with sp, then o and so from the signed-in user, then the query and
			' a pi2.wsk.ver parameter. Only this prefix is checked.
			Assert.StartsWith("sp=SP1;o=O1;so=SO1;a=b&pi2.wsk.ver=e", gs(r, "a:param"))
			Assert.Equal("empty sp", c.fErr("sess/sso", "fTokenGet", "<info/>"))
		End Using
	End Sub

	<Fact>
	Public Sub J8_ComObjectsByProgIdWithTypedParameters()
		' P is the XPath of the p elements in a reply.
		Const COM As String = "sess/com", P As String = "a:param/a:ps/a:p"
		Using c As New CWsClient(m_v.m_iPort)
			Dim strGuid = c.fGet(COM, "fCreate", "<info progId=""mitetia.wskDemo.Calc""/>", "a:param/a:info/@guid")
			' str supplies the f attribute and closes the ps start tag itself, followed by its p
			' elements.
			Dim fExch = Function(str As String) c.fReq(COM, "fExch", String.Format("<ps guid=""{0}"" {1}</ps>", strGuid, str))
			fExch("f=""propputName""><p>N1</p><p/>")
			' d="o" marks an output parameter, whose value comes back in the reply.
			Assert.Equal("N1", gs(fExch("f=""propgetName""><p d=""o""/>"), P))
			Assert.Equal("N1|x|42|2.5|False", gs(fExch("f=""Describe""><p t=""s"">x</p><p t=""i"">21</p><p t=""d"">5</p><p t=""b"">1</p><p d=""o""/>"), P))
			Dim r = fExch("f=""Twice""><p n=""s"" d=""o"">ab</p><p n=""i"" t=""i"" d=""o"">4</p><p n=""d"" t=""d"" d=""o"">1.25</p><p n=""b"" t=""b"" d=""o"">0</p><p/>")
			' Each in/out value is picked by its n attribute: ab becomes abab, 4 becomes 8, 1.25
			' becomes 2.5 and 0 becomes 1.
			Assert.Equal({"abab", "8", "2.5", "1"}, {"s", "i", "d", "b"}.Select(Function(x) gs(r, P & "[@n='" & x & "']")))
			fExch("f=""Add""><p t=""i"">3</p><p t=""i""/>")
			' The object keeps a running total, so the earlier Add of 3 plus this 4 gives 7.
			Assert.Equal("7", gs(fExch("f=""Add""><p t=""i"">4</p><p t=""i"" d=""o""/>"), P))
			Assert.Equal("invalid type:x", gErr(fExch("f=""Add""><p t=""x"">4</p><p/>")))

			' a named object is made once
			Assert.Equal("calc1", c.fGet(COM, "fCreate", "<info progId=""mitetia.wskDemo.Calc$calc1""/>", "a:param/a:info/@guid"))
			c.fReq(COM, "fExch", "<ps guid=""calc1"" f=""Add""><p t=""i"">5</p><p/></ps>")
			Assert.Equal("calc1", c.fGet(COM, "fCreate", "<info progId=""mitetia.wskDemo.Calc$calc1""/>", "a:param/a:info/@guid"))
			Assert.Equal("6", c.fGet(COM, "fExch", "<ps guid=""calc1"" f=""Add""><p t=""i"">1</p><p t=""i"" d=""o""/></ps>", P))
			' fCreateExchRelease uses a fresh object, so adding 5 returns 5.
			Assert.Equal("5", c.fGet(COM, "fCreateExchRelease", "<ps progId=""mitetia.wskDemo.Calc"" f=""Add""><p t=""i"">5</p><p t=""i"" d=""o""/></ps>", P))

			Assert.Null(c.fErr(COM, "fRelease", String.Format("<info guid=""{0}""/>", strGuid)))
			Assert.Equal("no object for the given guid", gErr(fExch("f=""Add""><p t=""i"">1</p><p/>")))
			Assert.Equal("empty guid", c.fErr(COM, "fRelease", "<info/>"))
			' The refusal message names the progId in lower case.
			Assert.Equal("progId excel.application not supported", c.fErr(COM, "fCreate", "<info progId=""Excel.Application""/>"))
			' a version that would lead out of the package store
			Assert.Equal("1.2.3.4/../../x is not a folder name", c.fErr(COM, "fCreate", "<info progId=""mitetia.wskDemo.Calc,mitetia.wskDemo.CCalc,1.2.3.4/../../x""/>"))
		End Using
	End Sub

	<Fact>
	Public Sub J9_ApduThroughLayer1AndOneAtATime()
		Const APDU As String = "sess/apdu"
		Using a As New CWsClient(m_v.m_iPort), b As New CWsClient(m_v.m_iPort)
			' while a long exchange is pending, another session's call is refused
			Dim r As XmlElement, nRefused = 0
			' Up to three tries, because b's short call may get in first and leave a's long call
			' refused.
			For iTry = 1 To 3
				' 10000 copies of one command keep a's exchange pending long enough for b to be
				' refused.
				a.send(APDU, "fCmdsExec", "<cmds>" & String.Concat(Enumerable.Repeat("<cmd>0084000008</cmd>", 10000)) & "</cmds>")
				Thread.Sleep(100)
				r = Nothing
				Do While r Is Nothing
					If b.fErr(APDU, "fCmdsExec", "<cmds><cmd>00A4040C</cmd></cmds>") = "already an operation pending" Then nRefused += 1
					' b's short call repeats until a's reply arrives, and each refusal is counted.
					r = a.fRes(0)
				Loop
				' the long call itself is refused when the short one got in first: again
				If gErr(r) Is Nothing Then Exit For
			Next
			' The 10000th command's result must be 16 hex digits followed by the ISO 7816 success
			' status 9000.
			Assert.Matches("^[0-9A-F]{16}9000$", gs(r, "a:param/a:cmds/a:cmd[10000]/@res"))
			Assert.True(nRefused > 0, "a call was refused while one was pending")
		End Using
	End Sub

	<Fact>
	Public Sub J10_BotStartedAndUserRecorded()
		Const KEY As String = "HKEY_CURRENT_USER\SOFTWARE\Mitetia\Middleware\3rdParty\bot"
		Using c As New CWsClient(m_v.m_iPort)
			' No bot runs before the first fUserSet.
			Assert.Empty(m_v.fBots())
			Assert.Null(c.fErr("sess/bot", "fUserSet", "<info o=""O1"" so=""SO1"" pkgId=""p1"" pkgUser=""u1"" lang=""2""/>"))
			Assert.Single(m_v.fBots())
			Assert.Null(c.fErr("sess/bot", "fUserSet", "<info o=""O1"" so=""SO1"" pkgId=""p2""/>"))
			Assert.Null(c.fErr("sess/bot", "fUserSet", "<info o=""O2""/>"))
			Assert.Single(m_v.fBots())
			Assert.Equal("o expected", c.fErr("sess/bot", "fUserSet", "<info so=""SO1""/>"))

			Dim strUsers As String = Nothing
			' The registry is written with a delay, so the test polls up to 15 s until O2 is
			' recorded.
			Assert.True(gfWait(Function()
								   strUsers = m_v.fRegGet(KEY, "users")
								   Return strUsers IsNot Nothing AndAlso strUsers.Contains("O2")
							   End Function, 15000), "users written: " & strUsers)
			Dim v = Newtonsoft.Json.Linq.JObject.Parse(strUsers)
			' Each user's five fields are joined by "/". The O1/SO1 entry shows p2 with empty
			' pkgUser and lang, so a later set for the same o and so replaces the earlier entry.
			Assert.Equal({"O1/SO1/p2//", "O2////"}, v("users").Select(Function(x) String.Join("/", {"o", "so", "pkgId", "pkgUser", "lang"}.Select(Function(k) CStr(x(k))))))
		End Using
	End Sub
End Class
