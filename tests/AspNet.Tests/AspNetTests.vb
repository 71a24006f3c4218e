''' <summary>
''' 004's ASP.NET side in its host (J23, J24, J25, J29): the example web application in xsp4.
''' </summary>
Public Class AspNetTests
    Implements IClassFixture(Of CWebHost)

    Private Shared ReadOnly s_astrEndpoint As String() = {"wsSync.ashx", "wsAsync.ashx", "ws.aspx"}
    Private m_vCWebHost As CWebHost

    Public Sub New(ByVal vCWebHost As CWebHost)
        m_vCWebHost = vCWebHost
    End Sub

    Private Function Res(ByVal strPath As String, ByVal strReq As String) As XmlElement
        Dim vXmlDocument As New XmlDocument()
        vXmlDocument.LoadXml(Encoding.UTF8.GetString(m_vCWebHost.Send(strPath, strReq).Item2))
        Return vXmlDocument.DocumentElement
    End Function

    Private Shared Function Err(ByVal vXmlElement As XmlElement) As String
        Return vXmlElement("errors")("error")("objectName").InnerText & "|" & vXmlElement("errors")("error")("descr").InnerText
    End Function

    ' J23: the sync and async handlers and the page answer a res with the request's id and func;
    ' a client not offering gzip gets the Content-Length of the bytes it receives.
    <Fact>
    Public Sub XmlExchangeOnBothHandlersAndThePage()
        For Each strPath In s_astrEndpoint
            Dim vTuple = m_vCWebHost.Send(strPath, CWebHost.Req("fEcho", "<a>1</a>"))
            Dim strRes = Encoding.UTF8.GetString(vTuple.Item2)
            Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8"" ?><res xmlns=""urn:mitetia:example:web"" version=""1.0"" id=""7"" func=""fEcho"" >", strRes)
            Assert.Contains("<param><echo binding=""aspx""><a>1</a></echo></param></res>", strRes)
            Assert.Equal("text/xml;charset=utf-8", vTuple.Item1.ContentType)
            Assert.Equal(vTuple.Item2.Length.ToString(), vTuple.Item1.Headers("Content-Length"))
        Next
        ' an id escaped in the request comes back escaped; an empty param gives an empty echo
        Dim vXmlElement = Res("wsSync.ashx", CWebHost.Req("fEcho", "").Replace("id=""7""", "id=""a&amp;&quot;&lt;b""").Replace("<param></param>", "<param/>"))
        Assert.Equal("a&""<b", vXmlElement.GetAttribute("id"))
        Assert.Equal("", vXmlElement("param")("echo").InnerXml)
    End Sub

    ' J23: bad XML, a bad version, an unknown namespace, an unknown function each give the errors
    ' document.
    <Fact>
    Public Sub XmlExchangeErrorsDocuments()
        Dim vXmlElement = Res("wsSync.ashx", "<req")
        Assert.Equal("err.xml.syntax|bad syntax", Err(vXmlElement))
        Assert.Null(vXmlElement("param"))
        vXmlElement = Res("wsSync.ashx", CWebHost.Req("fEcho", "", "0.9"))
        Assert.Equal("err.xml.valid.version|bad version", Err(vXmlElement))
        Assert.Equal("0.9 is not 1.0", vXmlElement("errors")("error")("detail").InnerText)
        Assert.Equal("err.gen|unknown namespace [urn:other]", Err(Res("wsSync.ashx", CWebHost.Req("fEcho", "", "1.0", "urn:other"))))
        Assert.Equal("err.func|unknown function", Err(Res("wsSync.ashx", CWebHost.Req("fNone", ""))))
    End Sub

    ' J23: GET gets an empty answer.
    <Fact>
    Public Sub GetIsEmpty()
        For Each strPath In s_astrEndpoint
            Dim vTuple = m_vCWebHost.Send(strPath, Nothing)
            Assert.Equal(HttpStatusCode.OK, vTuple.Item1.StatusCode)
            Assert.Empty(vTuple.Item2)
        Next
    End Sub

    ' J24 and J23's SOAP: CWsCltAspx on the handlers and the page, CWsCltAsmx through
    ' wsExchange.CWsSrv on CWsSrvAsmx's Exchange; an error of the service reaches the client.
    <Fact>
    Public Sub ClientsAspxAndAsmx()
        Dim avCWsClt As CWsClt() = {New CWsCltAspx(), New CWsCltAspx(), New CWsCltAspx(), New CWsCltAsmx()}
        Dim astrPath = s_astrEndpoint.Concat({"ws.asmx"}).ToArray()
        For i = 0 To avCWsClt.Length - 1
            Dim vCWsClt = avCWsClt(i)
            vCWsClt.m_strNs = CWebHost.NS : vCWsClt.m_strVer = "1.0" : vCWsClt.m_strName = "wsExample"
            vCWsClt.m_strUrl = m_vCWebHost.m_strUrl & astrPath(i)
            Dim strBinding = If(i = 3, "asmx", "aspx")
            Assert.Equal("<param ><echo binding=""" & strBinding & """><a>" & i & "</a></echo></param>", vCWsClt.Exchange("fEcho", "<a>" & i & "</a>"))
            Assert.Equal("echo", vCWsClt.m_vXmlElement.FirstChild.LocalName)
            Dim ex = Assert.Throws(Of Exception)(Function() vCWsClt.Exchange("fNone", ""))
            Assert.Contains("unknown function", ex.Message)
            Assert.Equal("err.func", DirectCast(vCWsClt.m_vArrayListCError(0), CError).m_strObjectName)
        Next
    End Sub

    ''' <summary>a client whose artifacts never reach the service (left out of each request)</summary>
    Private Class CWsCltAspxNoArtifacts
        Inherits CWsCltAspx
        Public Overrides Function ParamIn(ByVal strParamIn As String) As String
            Return ""
        End Function
    End Class

    ' J24: a service wanting artifacts answers "missing artifacts"; ExchangeCheck gets the ticket
    ' from the identity provider (the wsSc2Ip stand-in) through CWsCltSc2Ip, which signs in by FORM
    ' when told "not authenticated", and retries once; any other error, a retry refused again, or
    ' an identity provider still answering "not authenticated" after the sign-in, is thrown.
    <Fact>
    Public Sub ExchangeCheckGetsTicketsAndRetries()
        Dim iPort = gPortFree()
        Using vProcess = gStart("wsSc2Ip.exe", iPort.ToString())
            Try
                Assert.StartsWith("listening", vProcess.StandardOutput.ReadLine())
                Dim vCWsCltSc2Ip As New CWsCltSc2Ip() With {.m_strUrl = String.Format("http://127.0.0.1:{0}/ws.aspx", iPort)}
                vCWsCltSc2Ip.m_vdgAuth = Sub(ByRef strMid, ByRef strClsInst, ByRef vX509, ByRef strUser, ByRef strPw)
                                             strClsInst = "FORM" : strUser = "alice" : strPw = "alice-pw"
                                         End Sub
                Dim vCWsCltAspx As New CWsCltAspx() With {.m_strNs = CWebHost.NS, .m_strVer = "1.0", .m_strName = "wsExample",
                    .m_strUrl = m_vCWebHost.m_strUrl & "wsSync.ashx", .m_vCWsCltSc2Ip = vCWsCltSc2Ip}
                Dim vXmlElement = vCWsCltAspx.ExchangeCheck("fArtifacts", "")
                Assert.Equal("<param ><ok /></param>", CWs.XmlElemGetWithnoDefaultNs(vXmlElement, False))
                Dim ex = Assert.Throws(Of Exception)(Function() vCWsCltAspx.ExchangeCheck("fNone", ""))
                Assert.Equal("ExchangeCheck::fNone:unknown function", ex.Message)
                Dim vCWsCltNo As New CWsCltAspxNoArtifacts() With {.m_strNs = CWebHost.NS, .m_strVer = "1.0", .m_strName = "wsExample",
                    .m_strUrl = vCWsCltAspx.m_strUrl, .m_vCWsCltSc2Ip = vCWsCltSc2Ip}
                ex = Assert.Throws(Of Exception)(Function() vCWsCltNo.ExchangeCheck("fArtifacts", ""))
                Assert.Equal("ExchangeCheck::fArtifacts:missing artifacts", ex.Message)

                ' no cookies kept: each request after the sign-in is a new session
                vCWsCltAspx.m_vCWsCltSc2Ip = New CWsCltSc2Ip() With {.m_strUrl = vCWsCltSc2Ip.m_strUrl, .m_vdgAuth = vCWsCltSc2Ip.m_vdgAuth}
                vCWsCltAspx.m_vCWsCltSc2Ip.m_vCHttp.m_vCookieContainer = Nothing
                Dim vTask = Threading.Tasks.Task.Run(Function() vCWsCltAspx.ExchangeCheck("fArtifacts", ""))
                Assert.True(CType(vTask, IAsyncResult).AsyncWaitHandle.WaitOne(30000), "ExchangeCheck ends")
                Assert.EndsWith("err=not authenticated", vTask.Exception.InnerException.Message)
            Finally
                vProcess.Kill()
            End Try
        End Using
    End Sub

    ' J25 without repo: the section mitetia.web is the main configuration, "example" is the local file.
    <Fact>
    Public Sub ConfigWithoutRepoIsTheLocalSection()
        Dim strParam = Res("wsSync.ashx", CWebHost.Req("fConfig", ""))("param").InnerXml.Replace(" xmlns=""urn:mitetia:example:web""", "")
        Assert.Contains("<mitetia.web serilog=""log/serilog.log""", strParam)
        Assert.Contains("<example from=""local"" />", strParam)
    End Sub

    ' J25 with repo: the main configuration and "example" come from the repo and are cached; when
    ' the repo fails the cached copies are read; without them there is nothing.
    <Fact>
    Public Sub ConfigFromTheRepoIsCachedAndReadWhenTheRepoFails()
        Dim iPort = gPortFree()
        Dim vHttpListener As New HttpListener()
        vHttpListener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/cfg/", iPort))
        vHttpListener.Start()
        Dim vThread As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim vContext = vHttpListener.GetContext()
                        Dim aByte = Encoding.UTF8.GetBytes(If(vContext.Request.Url.AbsolutePath.EndsWith("/configMain.xml"), "<main v=""repo"" />", "<example from=""repo"" />"))
                        vContext.Response.OutputStream.Write(aByte, 0, aByte.Length)
                        vContext.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        vThread.Start()
        Using vCWebHost As New CWebHost(
            Sub(vXmlDocument)
                Dim vXmlElement = CType(vXmlDocument.SelectSingleNode("/configuration/mitetia.web"), XmlElement)
                vXmlElement.SetAttribute("repo", String.Format("http://127.0.0.1:{0}/cfg", iPort))
                vXmlElement.SetAttribute("cacheConfigDir", "cache")
            End Sub)
            Dim strReq = CWebHost.Req("fConfig", "")
            Dim strExpected = "<main v=""repo"" /><example from=""repo"" />"
            Dim vXmlDocument As New XmlDocument()
            vXmlDocument.LoadXml(Encoding.UTF8.GetString(vCWebHost.Send("ws.aspx", strReq).Item2))
            Assert.Equal(strExpected, vXmlDocument.DocumentElement("param").InnerXml.Replace(" xmlns=""urn:mitetia:example:web""", ""))
            Dim strCache = Path.Combine(vCWebHost.m_strRoot, "cache")
            Assert.Equal(2, Directory.GetFiles(strCache).Length)
            vHttpListener.Close()
            vXmlDocument.LoadXml(Encoding.UTF8.GetString(vCWebHost.Send("ws.aspx", strReq).Item2))
            Assert.Equal(strExpected, vXmlDocument.DocumentElement("param").InnerXml.Replace(" xmlns=""urn:mitetia:example:web""", ""))
            For Each strFile In Directory.GetFiles(strCache)
                File.Delete(strFile)
            Next
            vXmlDocument.LoadXml(Encoding.UTF8.GetString(vCWebHost.Send("ws.aspx", strReq).Item2))
            Assert.Equal("", vXmlDocument.DocumentElement("param").InnerXml)
            Assert.Contains("no config could be read from cache", CWebHost.gRead(Directory.GetFiles(Path.Combine(vCWebHost.m_strRun, "log"), "web.log_*")(0)))
        End Using
    End Sub

    ' J29: the writers of the example's <Logging>: CLoggingFormat with CInfoMy (the session of the
    ' cookie, a request id each request), one file per xml entry, an error entry mailed, traces
    ' through Application Insights, the Serilog logger enriched.
    <Fact>
    Public Sub LoggingWritersOfTheExample()
        Dim vCWsCltAspx As New CWsCltAspx() With {.m_strNs = CWebHost.NS, .m_strVer = "1.0", .m_strName = "wsExample",
            .m_strUrl = m_vCWebHost.m_strUrl & "wsAsync.ashx"}
        vCWsCltAspx.Exchange("fEcho", "<log1/>")
        vCWsCltAspx.Exchange("fEcho", "<log2/>")
        Dim strSession = "S_" & vCWsCltAspx.m_vCHttp.m_vCookieContainer.GetCookies(New Uri(m_vCWebHost.m_strUrl))("ASP.NET_SessionId").Value
        m_vCWebHost.Send("ws.aspx", CWebHost.Req("fEcho", "<mailed/>", "0.8"))
        Dim strLog = Path.Combine(m_vCWebHost.m_strRun, "log")
        Dim astrLine = CWebHost.gRead(Directory.GetFiles(strLog, "web.log_*")(0)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim strLine = astrLine.Single(Function(s) s.Contains("|" & strSession & "|") AndAlso s.Contains("lnk_inout="))
        Dim astrField = strLine.Split("|"c)
        Assert.Matches("^req_\d+$", astrField(2))
        Assert.Equal("XML{i}", astrField(4).Trim())
        Assert.Equal("CWsSrvExample::Process", astrField(5))
        Dim strXml = Path.Combine(strLog, "xml", "ws" & astrField(6).Substring("lnk_inout=".Length) & ".xml")
        Assert.Equal("<param ><log2 /></param>", File.ReadAllText(strXml))
        Assert.Equal(1, astrLine.Where(Function(s) s.Contains("lnk_inout=") AndAlso s.Contains("|" & astrField(2) & "|")).Count())
        Dim strSerilog = CWebHost.gRead(Path.Combine(strLog, "serilog.log"))
        Assert.Contains("sess=" & strSession & " req=" & astrField(2) & " ", strSerilog)
        Dim dtEnd = DateTime.Now.AddSeconds(20)
        Do Until (m_vCWebHost.m_vStringBuilderSmtp.ToString().Contains("<mailed/>") AndAlso m_vCWebHost.m_vListAi.Any(Function(s) s.Contains(astrField(2)))) OrElse DateTime.Now > dtEnd
            Threading.Thread.Sleep(200)
        Loop
        Dim strSmtp = m_vCWebHost.m_vStringBuilderSmtp.ToString()
        Assert.Contains("Subject: example web {e} 127.0.0.1", strSmtp)
        Assert.Matches("Where:CWsSrvImpl::Exchange\r?\nWS ERROR wsExample::UNK UNK -> ", strSmtp)
        Dim strAi = String.Join(vbLf, m_vCWebHost.m_vListAi)
        Assert.Contains("""ai.cloud.role"":""exampleWeb""", strAi)
        Assert.Contains("""idReq"":""" & astrField(2) & """", strAi)
        Assert.Contains("""idSession"":""" & strSession & """", strAi)
    End Sub
End Class
