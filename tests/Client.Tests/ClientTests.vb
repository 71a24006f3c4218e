Imports System.Collections.Concurrent
Imports Client.Tests.CEngine

''' <summary>J14-J18: 002's classes against the running engine (CEngine)</summary>
<Collection("engine")>
Public Class ClientTests

    Private ReadOnly m_v As CEngine

    Public Sub New(v As CEngine)
        m_v = v
    End Sub

    Private Shared Function fTake(q As BlockingCollection(Of String), iMs As Integer) As String
        Dim str As String = Nothing
        q.TryTake(str, iMs)
        Return str
    End Function

    ''' <summary>the exception a call throws, which must be 002's CException</summary>
    Private Shared Function fEx(f As Action) As Exception
        Dim ex = Assert.ThrowsAny(Of Exception)(f)
        Assert.Equal("CException", ex.GetType().Name)
        Return ex
    End Function

    <Fact>
    Public Sub J14_ConnGenExchangesWithTheGlobalAndTheSessionServerByIPort()
        Dim v As New connGen With {.iPort = 10219}
        Assert.Equal("unknown function", fEx(Sub() v.exchange(gReq("local/asweb/glob/gen", "fNone", ""))).Message)
        v.iPort = m_v.m_iPortSess
        Assert.Contains("bNew=""1""", v.exchange(gReq("local/asweb/sess/msg", "fNodeCreate", "<info urn=""j14.n""/>")))
        Assert.Contains("bNew=""0""", v.exchange(gReq("local/asweb/sess/msg", "fNodeCreate", "<info urn=""j14.n""/>")))
    End Sub

    ''' <summary>exchanges of v started at once, each on a thread of its own, as a program using the COM class
    ''' calls it; a(i) gets the answer to f(i) or its error</summary>
    Private Shared Function fExchangesStart(v As connGen, a As String(), f As Func(Of Integer, String)) As Thread()
        Dim aThread = Enumerable.Range(0, a.Length).Select(Function(i) New Thread(Sub()
                                                                                       Try
                                                                                           a(i) = v.exchange(f(i))
                                                                                       Catch ex As Exception
                                                                                           a(i) = ex.Message
                                                                                       End Try
                                                                                   End Sub) With {.IsBackground = True}).ToArray()
        For Each t In aThread
            t.Start()
        Next
        Return aThread
    End Function

    <Fact>
    Public Sub J14_ConnGenRunsExchangesAtOnceOnThePool()
        Dim v As New connGen
        ' more callers than the pool's 10 connections (the rest wait for a free one)
        v.iPort = m_v.m_iPortSess
        v.iTo = 10000
        ' each caller on a thread of its own: exchange blocks its caller, and 14 blocked pool threads would
        ' leave the replies' continuations waiting for new ones
        Dim a(13) As String
        Dim aThread = fExchangesStart(v, a, Function(i) gReq("local/asweb/sess/msg", "fNodeCreate", String.Format("<info urn=""j14.pool.n{0}""/>", i)))
        For i = 0 To a.Length - 1
            Assert.True(aThread(i).Join(90000))
            Assert.Contains(String.Format("<node urn=""j14.pool.n{0}"" ttl=""300"" bNew=""1""/>", i), a(i))
        Next
        ' every connection of the pool is on the session server: one of them goes to the port set now
        v.iPort = 10219
        Assert.Equal("unknown function", fEx(Sub() v.exchange(gReq("local/asweb/glob/gen", "fNone", ""))).Message)
    End Sub

    ' J14: an exchange that finds the whole pool busy for 30 s fails; the exchanges that held it end
    ' with their answers
    <Fact>
    Public Sub J14_ConnGenFailsWhenThePoolStaysBusyAndTheOthersEnd()
        Using vSrv As New CCloudSrv(m_v.m_strPfx)
            Dim v As New connGen With {.iPort = vSrv.m_iPort, .iTo = 60000}
            Dim a(9) As String
            Dim aThread = fExchangesStart(v, a, Function(i) gReq("cloud/global/msg", "fSlow", ""))
            Thread.Sleep(1000)
            Dim vStopwatch = Diagnostics.Stopwatch.StartNew()
            Assert.Equal("unable to find a free connection from the pool", fEx(Sub() v.exchange(gReq("cloud/global/msg", "fSubscribeOn", ""))).Message)
            Assert.True(vStopwatch.ElapsedMilliseconds >= 29000, vStopwatch.ElapsedMilliseconds.ToString())
            For i = 0 To a.Length - 1
                Assert.True(aThread(i).Join(90000))
                Assert.Contains("func=""fSlow""", a(i))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub J14_ConnGenTimesOutAfterITo()
        Dim v As New connGen With {.iPort = m_v.m_iPortSess, .iTo = 1}
        Assert.Equal("timeout", fEx(Sub() v.exchange(gReq("local/asweb/sess/msg", "fDump", "<info urn=""j14""/>"))).Message)
        ' a refused connection is a CException as well
        v.iPort = gPortFree()
        v.iTo = 5000
        Assert.Contains("Connection refused", fEx(Sub() v.exchange(gReq("local/asweb/sess/msg", "fDump", "<info urn=""j14""/>"))).Message)
    End Sub

    <Fact>
    Public Sub J14_NpMapsTheConfiguredHandlersToTheirPort()
        Dim v As New connGen
        Assert.Equal(m_v.m_iPortDisp.ToString(), v.np("np:mitetia.example.managed"))
        Assert.Equal("", v.np("np:none"))
        Dim a = v.np("*").Split({"$$"}, StringSplitOptions.None)
        Assert.Equal(2, a.Length)
        Assert.Contains("np:mitetia.example.native$" & m_v.m_iPortDisp, a)
        ' the port np gives reaches the dispatcher's handler (wss, as the configuration ships it)
        v.iPort = CInt(v.np("np:mitetia.example.managed"))
        Assert.Contains("<text>hello ABC</text>", v.exchange("<req xmlns=""mitetia/example/managed"" version=""0.1"" id=""1"" func=""f""><header host=""t""/><param>abc</param></req>"))
    End Sub

    <Fact>
    Public Sub J17_ConnMsgPostFromASecondObjectIsPushedToTheSubscriber()
        Dim a As New connMsg, b As New connMsg, q As New BlockingCollection(Of String)
        AddHandler a.push, Sub(str) q.Add(str)
        Assert.Contains("bNew=""1""", a.wsNodeCreate("j17.n"))
        Dim strGuidUrn = a.wsSubscribeOn("j17")
        Dim strGuid = b.wsPost("j17.n", "hello")
        Dim strPush = fTake(q, 10000)
        Assert.NotNull(strPush)
        Assert.Contains(String.Format("<info guidSubscr=""{0}"" guid=""{1}""", strGuidUrn, strGuid), strPush)
        Assert.Contains("<![CDATA[hello]]>", strPush)
        Assert.Contains("<subscr n=""1""/>", a.wsDump("j17"))
        Assert.Contains(strGuidUrn, a.wsSubscribeOff(strGuidUrn))
        Assert.Contains("<subscr n=""0""/>", a.wsDump("j17"))
        b.wsPost("j17.n", "again")
        Assert.Null(fTake(q, 1500))
    End Sub

    <Fact>
    Public Sub J17_ConnMsgGetsTheServersErrorAsCException()
        Dim a As New connMsg
        Assert.Contains("j17.none", fEx(Sub() a.wsDump("j17.none")).Message)
        ' the session is still usable after an error answer
        Assert.Contains("bNew=""1""", a.wsNodeCreate("j17.err"))
    End Sub

    <Fact>
    Public Sub J18_ConnMsgCloudGetsTheErrorOfTheServerAtIPort()
        Dim v As New connMsgCloud With {.iPort = m_v.m_iPortSess}
        Assert.Equal("unknown namespace " & NS & "cloud/global/msg", fEx(Sub() v.exchange(gReq("cloud/global/msg", "fSubscribeOn", ""))).Message)
    End Sub

    <Fact>
    Public Sub J18_ConnMsgCloudRaisesPushForFPushAndTimesOut()
        Using vSrv As New CCloudSrv(m_v.m_strPfx)
            Dim v As New connMsgCloud With {.iPort = vSrv.m_iPort}, q As New BlockingCollection(Of String)
            AddHandler v.push, Sub(str) q.Add(str)
            Assert.Contains("func=""fSubscribeOn""", v.exchange(gReq("cloud/global/msg", "fSubscribeOn", "")))
            Dim strPush = fTake(q, 10000)
            Assert.NotNull(strPush)
            Assert.Contains("func=""fPush""", strPush)
            ' the server closing the connection fails the pending request (its close, or the error of the
            ' socket it closed, whichever the client sees first); the next one connects again
            fEx(Sub() v.exchange(gReq("cloud/global/msg", "fClose", "")))
            Assert.Contains("func=""fEcho""", v.exchange(gReq("cloud/global/msg", "fEcho", "")))
            v.iTo = 500
            Assert.Equal("timeout", fEx(Sub() v.exchange(gReq("cloud/global/msg", "fSilent", ""))).Message)
        End Using
    End Sub

    <Fact>
    Public Sub J15_ConnContExchInitQueryResetQuitAndLastError()
        Dim v As New connContExch
        Assert.Throws(Of Exception)(Sub() v.Init(-1))
        Assert.Equal(-1, v.LastError())
        Assert.Equal("invalid window handle", v.LastErrorMessage())
        v.SessionSet("s15")
        Assert.Equal(0, v.LastError())
        v.Init(1)
        Assert.Contains("<q15/>", v.Query("<q15/>"))
        v.Reset()
        v.Quit()
        Assert.Equal(0, v.LastError())
        ' the server's error, here for the context that Quit ended, is the last error
        Assert.Equal("no object for the given guid", Assert.Throws(Of Exception)(Function() v.Query("<q15/>")).Message)
        Assert.Equal(-1, v.LastError())
        Assert.Equal("no object for the given guid", v.LastErrorMessage())
        ' before an Init the query is one fContextInitQueryQuit
        Assert.Contains("<q15b/>", New connContExch().Query("<q15b/>"))
    End Sub

    <Fact>
    Public Sub J16_ConnContExchPkgAnswersAPostedContextQuery()
        Dim vPkg As New connContExchPkg, vMsg As New connMsg
        Dim q As New BlockingCollection(Of String), qRes As New BlockingCollection(Of String)
        AddHandler vPkg.push, Sub(str) q.Add(str)
        AddHandler vMsg.push, Sub(str) qRes.Add(str)
        vMsg.wsNodeCreate("mitetia.exchContext.response")
        vMsg.wsSubscribeOn("mitetia.exchContext.response")
        vPkg.subscribe(True)
        vMsg.wsPost("mitetia.exchContext.query", "<r guid=""g16"">what</r>")
        Assert.Equal("what", fTake(q, 10000))
        vPkg.responsePost("answer")
        Dim strRes = fTake(qRes, 10000)
        Assert.NotNull(strRes)
        Assert.Contains("<r guid=""NA"">answer</r>", strRes)
        vPkg.subscribe(False)
        vMsg.wsPost("mitetia.exchContext.query", "<r>again</r>")
        Assert.Null(fTake(q, 1500))
    End Sub

    ''' <summary>J5/J15/J16: with ContextClassTech = mitetiaAwski.Document (in the registry of a second session
    ''' engine: Mono reads a key once a process) the context goes through the bus to a package that answers
    ''' each query from its push event (the state changes come as empty pushes)</summary>
    <Fact>
    Public Sub J16_ConnContExchQueriesThroughTheBusAPackageThatAnswersInItsPush()
        Using vCEngineDir As New CEngineDir(Path.Combine(m_v.m_strDir, "bus"), m_v.m_strDir)
            Dim strReg = Path.Combine(vCEngineDir.m_strDir, "registry", "LocalMachine", "software", "assurnet", "services", "as2config")
            Directory.CreateDirectory(strReg)
            File.WriteAllText(Path.Combine(strReg, "values.xml"), "<values><value name=""ContextClassTech"" type=""string"">mitetiaAwski.Document</value></values>")
            Dim iPort = gPortFree()
            vCEngineDir.configEdit(Function(str) str.Replace(String.Format("port=""{0}""", m_v.m_iPortSess), String.Format("port=""{0}""", iPort)))
            vCEngineDir.m_vDictEnv("MONO_REGISTRY_PATH") = Path.Combine(vCEngineDir.m_strDir, "registry")
            vCEngineDir.fStart("s")
            Try
                m_gvFieldTcpPort.SetValue(Nothing, iPort)
                Dim vPkg As New connContExchPkg, q As New BlockingCollection(Of String)
                AddHandler vPkg.push, Sub(str)
                                          q.Add(str)
                                          If str <> "" Then vPkg.responsePost("<ans>" & str & "</ans>")
                                      End Sub
                vPkg.subscribe(True)
                Dim v As New connContExch
                Dim t = Task.Run(Function()
                                     v.Init(1)
                                     Return v.Query("<a>x</a>")
                                 End Function)
                Assert.True(t.Wait(30000))
                Assert.Equal("<ans><a>x</a></ans>", t.Result)
                Assert.Equal({"", "<a>x</a>"}, q.ToArray())
            Finally
                m_gvFieldTcpPort.SetValue(Nothing, m_v.m_iPortSess)
            End Try
        End Using
    End Sub

End Class

Public Class CCloudSess
    Inherits SuperWebSocket.WebSocketSession(Of CCloudSess)
End Class

''' <summary>a server of the cloud msg namespace for connMsgCloud (not part of this project): it
''' answers each request, follows fSubscribeOn with an fPush, answers fSlow after 35 s, closes the
''' connection on fClose and leaves fSilent unanswered</summary>
Public Class CCloudSrv
    Implements IDisposable

    Public ReadOnly m_iPort As Integer = gPortFree()
    Private ReadOnly m_vSrv As New SuperWebSocket.WebSocketServer(Of CCloudSess)

    Public Sub New(strPfx As String)
        m_vSrv.Setup(New SuperSocket.SocketBase.ServerConfig With {.Name = "cloud", .Port = m_iPort, .Security = "Tls", .CertificateFile = strPfx, .CertificatePassword = "t"})
        AddHandler m_vSrv.NewMessageReceived,
            Sub(s, str)
                Dim d As New XmlDocument
                d.LoadXml(str)
                Dim strFunc = d.DocumentElement.GetAttribute("func")
                If strFunc = "fSilent" Then Return
                If strFunc = "fClose" Then
                    s.Close()
                    Return
                End If
                If strFunc = "fSlow" Then
                    Task.Delay(35000).ContinueWith(Sub(t) s.SendResponse(String.Format("<res xmlns=""{0}"" version=""0.1"" id=""1"" func=""fSlow""><param/></res>", d.DocumentElement.NamespaceURI)))
                    Return
                End If
                For Each f In If(strFunc = "fSubscribeOn", {strFunc, "fPush"}, {strFunc})
                    s.SendResponse(String.Format("<res xmlns=""{0}"" version=""0.1"" id=""1"" func=""{1}""><param/></res>", d.DocumentElement.NamespaceURI, f))
                Next
            End Sub
        m_vSrv.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_vSrv.Stop()
    End Sub
End Class
