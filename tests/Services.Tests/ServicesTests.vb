''' <summary>J4, J11, J12 and the rules of the message bus, on the session server</summary>
<Collection("sess")>
Public Class SessionServerTests

    ''' <summary>
    ''' The shared server, injected by xUnit through the collection fixture; each test reaches it
    ''' only through its port and its publication queue.
    ''' </summary>
    Private ReadOnly m_vCSessSrv As CSessSrv

    Public Sub New(v As CSessSrv)
        m_vCSessSrv = v
    End Sub

    ''' <summary>
    ''' Every message bus request in these tests goes to this path.
    ''' </summary>
    Private Const MSG As String = "sess/msg"

    Private Function fOpen() As CWsClient
        Return New CWsClient(m_vCSessSrv.m_iPort)
    End Function

    ''' <summary>
    ''' strMore is inserted as raw attribute text, so callers pass quoted attributes such as
    ''' ttl="60"; with "" the element is &lt;info urn="x" /&gt;.
    ''' </summary>
    Private Shared Function fInfo(strUrn As String, Optional strMore As String = "") As String
        Return String.Format("<info urn=""{0}"" {1}/>", strUrn, strMore)
    End Function

    ''' <summary>
    ''' The body goes in CDATA so markup in it is sent as text; the result is nPush, the number of
    ''' subscriptions the post was pushed to, e.g. 0 in J4 once its subscription is gone.
    ''' </summary>
    Private Shared Function fPost(v As CWsClient, strUrn As String, strMore As String, Optional strBody As String = "b") As Integer
        Dim r = v.fReq(MSG, "fPost", fInfo(strUrn, strMore) & "<body><![CDATA[" & strBody & "]]></body>")
        Return CInt(gs(r, "a:param/a:info/@nPush"))
    End Function

    ''' <summary>the guids of the subscriptions the messages pushed within iMs went to</summary>
    Private Shared Function fPushed(v As CWsClient, iMs As Integer) As List(Of String)
        ' The first push is awaited for iMs, each later one for 300 ms, so the list ends at the
        ' first 300 ms gap and is empty if nothing comes within iMs.
        Dim l As New List(Of String), r As XmlElement = v.fPush(iMs)
        Do While r IsNot Nothing
            l.Add(gs(r, "a:param/a:info/@guidSubscr"))
            r = v.fPush(300)
        Loop
        Return l
    End Function

    <Fact>
    Public Sub J4_NodePostPushReadDelete()
        Using a = fOpen(), b = fOpen()
            Assert.Equal("1", gs(a.fReq(MSG, "fNodeCreate", fInfo("j4.n", "ttl=""60""")), "a:param/a:node/@bNew"))
            ' The subscription is on the parent j4, and a post on j4.n still reaches it, hence
            ' nPush 1.
            Dim strSubscr = gs(b.fReq(MSG, "fSubscribeOn", fInfo("j4", "who=""bob""")), "a:param/a:info/@guidUrn")
            Dim r = a.fReq(MSG, "fPost", fInfo("j4.n", "tags=""t"" sender=""a""") & "<body><![CDATA[hello <b>]]></body>")
            Dim strGuid = gs(r, "a:param/a:info/@guid")
            Assert.Equal("1", gs(r, "a:param/a:info/@nPush"))

            Dim p = b.fPush(10000)
            Assert.NotNull(p)
            ' The body returns as "hello <b>", which shows the CDATA content comes back as text.
            Assert.Equal({strSubscr, strGuid, "j4.n", "hello <b>"},
                         {gs(p, "a:param/a:info/@guidSubscr"), gs(p, "a:param/a:info/@guid"), gs(p, "a:param/a:node/@urn"), gs(p, "a:param/a:body")})
            Assert.Equal(strGuid, gs(a.fReq(MSG, "fReadNext", fInfo("j4.n")), "a:param/a:info/@guid"))
            r = a.fReq(MSG, "fDump", fInfo("j4"))
            ' The dump of j4 counts one subscription on j4 and one message in its child node.
            Assert.Equal({"1", "1"}, {gs(r, "a:param/a:node/a:subscr/@n"), gs(r, "a:param/a:node/a:node/a:msgs/@n")})

            a.fReq(MSG, "fMsgDelete", String.Format("<info guid=""{0}""/>", strGuid))
            ' With its message deleted, fReadNext returns no info element, and deleting again
            ' names the missing guid.
            Assert.Null(gs(a.fReq(MSG, "fReadNext", fInfo("j4.n")), "a:param/a:info"))
            Assert.Equal("message not found " & strGuid, a.fErr(MSG, "fMsgDelete", String.Format("<info guid=""{0}""/>", strGuid)))

            b.fReq(MSG, "fSubscribeOff", String.Format("<info guidUrn=""{0}""/>", strSubscr))
            Assert.Equal("0", gs(a.fReq(MSG, "fDump", fInfo("j4")), "a:param/a:node/a:subscr/@n"))
            Assert.Equal("subscription not found " & strSubscr, b.fErr(MSG, "fSubscribeOff", String.Format("<info guidUrn=""{0}""/>", strSubscr)))
            ' With no subscription left, the post is pushed to no one.
            Assert.Equal(0, fPost(a, "j4.n", ""))

            ' closing the second session drops its subscription
            b.fReq(MSG, "fSubscribeOn", fInfo("j4"))
            Assert.Equal("1", gs(a.fReq(MSG, "fDump", fInfo("j4")), "a:param/a:node/a:subscr/@n"))
            b.Dispose()
            ' m_vClosed is set once the client's connection closes; the server drops the
            ' subscription separately, so the count is polled 50 times every 100 ms, about 5 s.
            Assert.True(b.m_vClosed.Wait(5000))
            Dim strN As String = Nothing
            For i = 1 To 50
                strN = gs(a.fReq(MSG, "fDump", fInfo("j4")), "a:param/a:node/a:subscr/@n")
                If strN = "0" Then Exit For
                Thread.Sleep(100)
            Next
            Assert.Equal("0", strN)

            ' Deleting j4 removes j4.n with it, as the read error shows; the empty urn is the
            ' root.
            a.fReq(MSG, "fNodeDelete", fInfo("j4"))
            Assert.Equal("node not found j4.n", a.fErr(MSG, "fReadNext", fInfo("j4.n")))
            Assert.Equal("the root node cannot be deleted", a.fErr(MSG, "fNodeDelete", fInfo("")))
        End Using
    End Sub

    <Fact>
    Public Sub J11_MobOrderAnswersItsErrorAndTimeoutIdleClosesTheIdleSession()
        Using v = fOpen()
            ' The fourth argument adds timeoutIdle="1" to the request; the error reply leaves the
            ' connection open at first, and the idle timeout closes it within 5 s.
            Dim r = v.fReq("sess/mgtCred", "fMobOrder", "<info/>", " timeoutIdle=""1""")
            Assert.Equal("no longer supported", gErr(r))
            Assert.False(v.m_vClosed.IsSet)
            Assert.True(v.m_vClosed.Wait(5000), "closed after 1 s idle")
        End Using
    End Sub

    <Fact>
    Public Sub J12_RefusedOriginIsClosedAndSeenOriginsArePublished()
        ' The Origin matches the deny pattern, so the server closes the connection.
        Using v As New CWsClient(m_vCSessSrv.m_iPort, "http://refused.example")
            Assert.True(v.m_vClosed.Wait(5000), "refused Origin closed")
        End Using
        ' every Origin seen is counted once in what is published: "_$<origin>;<n>;<last seen>$"; a
        ' publication empties the counts after its post, so the second session waits for the first's
        Dim n = 0, str As String = Nothing
        For i = 1 To 2
            Using v As New CWsClient(m_vCSessSrv.m_iPort, "http://count.example")
                Assert.NotNull(gs(v.fReq(MSG, "fDump", fInfo("")), "a:param/a:node"))
            End Using
            ' The wait is 3 s in the first round and 10 s in the second; it stops once n reaches
            ' the number of sessions opened so far.
            Do While n < i AndAlso m_vCSessSrv.m_vQueuePub.TryTake(str, If(i = 1, 3000, 10000))
                ' The regex needs /pub/?info=, text without "_", then "_0", then lazily any other
                ' $…$ entries before the count.example entry; group 2 is its count, and the counts
                ' across publications add up to 2.
                Dim m = Text.RegularExpressions.Regex.Match(str, "^/pub/\?info=[^_]+_0(_\$[^$]*\$)*?_\$http://count\.example;(\d+);")
                If m.Success Then n += CInt(m.Groups(2).Value)
            Loop
            Thread.Sleep(1000)
        Next
        Assert.Equal(2, n)
    End Sub

    <Fact>
    Public Sub BubbledMessagesReachOnlyTheParentSubscriptionsThatTakeThem()
        Using v = fOpen()
            ' r1 has a default subscription and one with bBubbledMsg="0"; a post on r1.c reaches
            ' the child and only the default parent, 2 in all, in no fixed order, so both sides
            ' are sorted.
            Dim strParent = gs(v.fReq(MSG, "fSubscribeOn", fInfo("r1")), "a:param/a:info/@guidUrn")
            v.fReq(MSG, "fSubscribeOn", fInfo("r1", "bBubbledMsg=""0"""))
            Dim strChild = gs(v.fReq(MSG, "fSubscribeOn", fInfo("r1.c")), "a:param/a:info/@guidUrn")
            Assert.Equal(2, fPost(v, "r1.c", ""))
            Assert.Equal({strChild, strParent}.OrderBy(Function(x) x), fPushed(v, 5000).OrderBy(Function(x) x))
            ' bBubble="0" on the post keeps it to the child subscription.
            Assert.Equal(1, fPost(v, "r1.c", "bBubble=""0"""))
            Assert.Equal({strChild}, fPushed(v, 5000))
        End Using
    End Sub

    <Fact>
    Public Sub FilterMatchesInTheTagsAndAudienceNamesWhoGetsIt()
        Using v = fOpen()
            ' Post by post: "xabc" reaches both subscriptions (2), "xyz" only who (1), "ab" with
            ' bob in the audience both (2), and "zz" for dave neither (0), so the filter gets 2
            ' and who gets 3.
            Dim strFilter = gs(v.fReq(MSG, "fSubscribeOn", fInfo("r2", "filterTag=""ab""")), "a:param/a:info/@guidUrn")
            Dim strWho = gs(v.fReq(MSG, "fSubscribeOn", fInfo("r2", "who=""bob""")), "a:param/a:info/@guidUrn")
            Assert.Equal(2, fPost(v, "r2", "tags=""xabc"""))
            Assert.Equal(1, fPost(v, "r2", "tags=""xyz"""))
            Assert.Equal(2, fPost(v, "r2", "tags=""ab"" audience=""carl,bob"""))
            Assert.Equal(0, fPost(v, "r2", "tags=""zz"" audience=""dave"""))
            Dim l = fPushed(v, 5000)
            Assert.Equal(2, l.Where(Function(x) x = strFilter).Count)
            Assert.Equal(3, l.Where(Function(x) x = strWho).Count)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveOnceMessageGoesToOneSubscriberAndWaitsForTheFirst()
        Using a = fOpen(), b = fOpen()
            ' With no subscriber the post pushes to 0 and is held; a's later subscription receives
            ' it, after which fReadNext finds nothing.
            Assert.Equal(0, fPost(a, "r3", "bRcvOnce=""1""", "first"))
            a.fReq(MSG, "fSubscribeOn", fInfo("r3"))
            Assert.Equal("first", gs(a.fPush(5000), "a:param/a:body"))
            Assert.Null(gs(a.fReq(MSG, "fReadNext", fInfo("r3")), "a:param/a:info"))

            b.fReq(MSG, "fSubscribeOn", fInfo("r3"))
            Assert.Equal(1, fPost(a, "r3", "bRcvOnce=""1"""))
            ' With two subscribers, a receive-once message reaches exactly one, so the two counts
            ' add up to 1, while a plain post reaches both.
            Assert.Equal(1, fPushed(a, 2000).Count + fPushed(b, 100).Count)
            Assert.Equal(2, fPost(a, "r3", ""))
        End Using
    End Sub

    <Fact>
    Public Sub MessagesLastTheirNodeTtlAndAPostCanRequireTheNode()
        Using v = fOpen()
            ' bMustExist makes the post fail while r4 is absent.
            Assert.Equal("node not found r4", v.fErr(MSG, "fPost", fInfo("r4", "bMustExist=""1""") & "<body/>"))
            v.fReq(MSG, "fNodeCreate", fInfo("r4", "ttl=""3"""))
            fPost(v, "r4", "bMustExist=""1""")
            Assert.NotNull(gs(v.fReq(MSG, "fReadNext", fInfo("r4")), "a:param/a:info"))
            ' 5 s is longer than the ttl of 3 s, so the message is gone and the dump counts 0.
            Thread.Sleep(5000)
            Assert.Null(gs(v.fReq(MSG, "fReadNext", fInfo("r4")), "a:param/a:info"))
            Assert.Equal("0", gs(v.fReq(MSG, "fDump", fInfo("r4")), "a:param/a:node/a:msgs/@n"))
        End Using
    End Sub

    ' J4: a second session server stopped and started again answers each request once, and its
    ' stop leaves the message bus of the first one running (its messages still end with their ttl)
    <Fact>
    Public Sub ASecondServerRestartedAnswersOnceAndItsStopLeavesTheBusRunning()
        ' A separate server with its own port, config and an empty originCtl; it is stopped and
        ' started again before use.
        Dim iPort = gPortFree(), strFn = Path.GetTempFileName()
        File.WriteAllText(strFn, String.Format("<superSocket><servers><server name=""sess2"" serverType=""mitetia.webSocket.wsXml.CWebSocketServer, mitetia.webSocket.wsXml"" ip=""127.0.0.1"" port=""{0}"" type=""session""><xmlFull><originCtl/></xmlFull></server></servers></superSocket>", iPort))
        Dim vBootstrap As New SuperSocket.SocketEngine.Bootstrap(strFn)
        vBootstrap.Initialize()
        Dim vServer = vBootstrap.AppServers(0)
        vServer.Start()
        vServer.Stop()
        vServer.Start()
        Try
            Using v As New CWsClient(iPort)
                v.fReq(MSG, "fNodeCreate", fInfo("r5"))
                ' After fReq has its answer, no further response arrives within 1 s, so the
                ' request was answered once.
                Assert.Null(v.fRes(1000))
            End Using
        Finally
            ' The second server is stopped and its file deleted even when an assert fails.
            vServer.Stop()
            File.Delete(strFn)
        End Try
        Using v = fOpen()
            v.fReq(MSG, "fNodeCreate", fInfo("r6", "ttl=""1"""))
            fPost(v, "r6", "")
            ' gfWait polls the dump for up to 5 s until the ttl of 1 s has emptied r6 on the
            ' shared server.
            Assert.True(gfWait(Function() gs(v.fReq(MSG, "fDump", fInfo("r6")), "a:param/a:node/a:msgs/@n") = "0", 5000))
        End Using
    End Sub
End Class

''' <summary>J2: the engine as the README starts it (-type g), in a copy of its folder whose servers
''' listen on free ports</summary>
Public Class GlobalServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new class instance for each test and disposes it after, so each test gets
    ''' its own folder copy.
    ''' </summary>
    Private ReadOnly m_vCEngineDir As New CEngineDir

    <Fact>
    Public Sub J2_TcpPortGetAnswersOnTheGlobalServer()
        Dim iPort = gPortFree()
        ' 10219 becomes the port the client connects to, 10230 becomes another free port, and TLS
        ' is turned off so the plain client can connect.
        m_vCEngineDir.configEdit(Function(str) str.Replace("10219", iPort.ToString()).Replace("10230", gPortFree().ToString()).Replace("security=""Tls""", "security=""None"""))
        Dim p = m_vCEngineDir.fStart("g")
        Using v As New CWsClient(iPort)
            ' Mono shows session 0 for every process, so no engine of the caller's session is found
            Assert.Equal("no wsk process running in the user session", v.fErr("glob/gen", "fTcpPortGet", ""))
            Assert.Equal("unknown function", v.fErr("glob/gen", "fNone", ""))
        End Using
        ' gfStop returns whether the process stopped.
        Assert.True(CEngineDir.gfStop(p), "engine stops on Enter")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_vCEngineDir.Dispose()
    End Sub
End Class
