Imports mitetia.webSocket.wsXml.dispatcher
Imports SuperSocket.SocketBase

''' <summary>
''' EXAMPLE names the handler as "assembly,class"; the two managed handlers share it and differ only
''' in id, namespace pattern and greeting, so the reply's greeting shows which one answered.
''' </summary>
Module CDispatcherConfig
    Private Const EXAMPLE As String = "mitetia.webSocket.wsXml.dispatcher.example,mitetia.webSocket.wsXml.dispatcher.example.CHandlerExample"
    ''' <summary>two handlers matching mitetia/example/managed (the first one in order wins) and the native one</summary>
    Public ReadOnly HANDLERS As String = "<global><impl><handlers>" &
        "<handler id=""first"" ns=""^mitetia/example/"" classAssembly=""" & EXAMPLE & """ greeting=""first "" />" &
        "<handler id=""second"" ns=""^mitetia/example/managed$"" classAssembly=""" & EXAMPLE & """ greeting=""second "" />" &
        "<handler id=""native"" ns=""^mitetia/asweb/service/reverse$"" dll=""libexampleHandler.so"" />" &
        "</handlers></impl></global>"
End Module

''' <summary>J13: the dispatch rules of CWebSocketServer.dispatch over handlers loaded by CHandler.gInit</summary>
<Collection("dispatcher")>
Public Class DispatcherTests
    Implements IDisposable

    ''' <summary>
    ''' The tests never call Setup or Start on this server; they call dispatch directly, in process,
    ''' against the handlers the constructor loaded.
    ''' </summary>
    Private ReadOnly m_vServer As New CWebSocketServer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from its own gInit and ends
    ''' with Dispose's gTerm; the shared "dispatcher" collection keeps these tests apart from the
    ''' server tests, which load the same handlers.
    ''' </summary>
    Public Sub New()
        CHandler.gInit(HANDLERS)
    End Sub

    <Fact>
    Public Sub FirstHandlerWhoseRegexMatchesTheNamespaceAnswers()
        ' mitetia/example/managed matches both managed patterns; the reply carries the greeting
        ' "first " and the param upper-cased, so the handler declared first is the one that
        ' answers.
        Assert.Contains("<text>first ABC</text>", m_vServer.dispatch("g", String.Format(REQ, "mitetia/example/managed", "abc")))
    End Sub

    <Fact>
    Public Sub UnknownNamespaceGetsTheXmlErrorDocument()
        ' The error reply's root is in the request's own namespace, so the XPath needs a prefix
        ' bound to mitetia/none.
        Dim vXmlDocument As New XmlDocument
        vXmlDocument.LoadXml(m_vServer.dispatch("g", String.Format(REQ, "mitetia/none", "abc")))
        Dim vNs As New XmlNamespaceManager(vXmlDocument.NameTable)
        vNs.AddNamespace("a", "mitetia/none")
        Assert.Equal("unknown namespace mitetia/none", vXmlDocument.SelectSingleNode("/a:res/a:errors/a:error/a:descr", vNs).InnerText)
    End Sub

    <Fact>
    Public Sub ASWebRequestWithoutXmlnsIsRoutedByItsServiceName()
        ' Without an xmlns the request is routed by its Service Name; the reply's root declares
        ' mitetia/example/native, and its text is the whole request reversed and then XML-escaped.
        Dim strRes = m_vServer.dispatch("g", "<ASWeb><Service Name=""reverse"" /></ASWeb>")
        Assert.StartsWith("<res xmlns=""mitetia/example/native""", strRes)
        Assert.Contains("&gt;beWSA/&lt;&gt;/ ""esrever""=emaN ecivreS&lt;&gt;beWSA&lt;", strRes)
    End Sub

    <Fact>
    Public Sub NativeAnswerLargerThanItsFirstBufferGrowsThroughTheReallocCallback()
        ' The 20000-character payload makes the reply longer than 16384 characters, the size the
        ' test name ties to the native handler's first buffer.
        Dim strIn = "<ASWeb><Service Name=""reverse"">" & New String("x"c, 20000) & "</Service></ASWeb>"
        Dim strRes = m_vServer.dispatch("g", strIn)
        Assert.True(strRes.Length > 16384)
        ' The payload's x's lead the reply's text because the handler reverses it; the escaped
        ' tail is the opening markup read backwards.
        Assert.EndsWith(New String("x"c, 20000) & "&gt;""esrever""=emaN ecivreS&lt;&gt;beWSA&lt;</param></res>", strRes)
    End Sub

    <Fact>
    Public Sub HandlerWithoutIdStopsTheLoadingAndTermSkipsItsSlot()
        ' gTerm first unloads what the constructor loaded, so gInit starts from an empty table.
        CHandler.gTerm()
        ' With the second handler's id removed, gInit must throw exactly "id is mandatory"; the
        ' gTerm that follows runs over the partly filled table, and the last gInit reloads the
        ' full set for Dispose.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() CHandler.gInit(HANDLERS.Replace("id=""second""", "")))
        Assert.Equal("id is mandatory", ex.Message)
        CHandler.gTerm()
        CHandler.gInit(HANDLERS)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CHandler.gTerm()
    End Sub
End Class

''' <summary>J13: CGlobal's sweep closes a session idle for 5 minutes; the dispatcher goes on answering</summary>
<Collection("dispatcher")>
Public Class DispatcherServerTests
    Implements IDisposable

    ''' <summary>
    ''' This server is set up and started on a real port, and it gets its handlers from the xmlNode
    ''' option instead of a direct gInit.
    ''' </summary>
    Private ReadOnly m_vServer As New CWebSocketServer

    <Fact>
    Public Sub SessionIdleForFiveMinutesIsClosedAndTheDispatcherGoesOn()
        Dim iPort = gPortFree()
        m_vServer.Setup(New ServerConfig With {.Name = "dispatcher", .Port = iPort})
        ' The option is filled after Setup and before Start; the first exchange then shows that
        ' the handlers came from it.
        m_vServer.Config.Options("xmlNode") = HANDLERS
        m_vServer.Start()
        Using c As New CWsClient(iPort)
            Assert.Contains("<text>first ABC</text>", gfExchange(c, String.Format(REQ, "mitetia/example/managed", "abc")))
            ' the session's last activity moved 5 minutes back, then the timer's sweep
            Dim vType = GetType(CWebSocketServer).Assembly.GetType("mitetia.webSocket.wsXml.dispatcher.CGlobal")
            ' CGlobal's private shared session table is read by reflection; the test treats
            ' element 1 of each value array as the session's last activity time.
            Dim vHashtable = DirectCast(vType.GetField("m_gHashtableCWebSocketSession", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Hashtable)
            For Each va As Object() In vHashtable.Values
                ' Moving every session five minutes back puts it at the idle limit the sweep
                ' checks.
                va(1) = DateTime.Now.AddMinutes(-5)
            Next
            ' The sweep is called directly with a null state argument instead of waiting for the
            ' timer.
            vType.GetMethod("gProcAsync").Invoke(Nothing, {Nothing})
            ' The client has up to 10 seconds to see its connection closed; after that the session
            ' table must be empty.
            Assert.True(c.m_vClosed.Wait(10000), "idle session closed")
            Assert.Equal(0, vHashtable.Count)
        End Using
        ' A new connection to the same server shows the dispatcher still answers after the sweep.
        Using c As New CWsClient(iPort)
            Assert.Contains("<text>first XYZ</text>", gfExchange(c, String.Format(REQ, "mitetia/example/managed", "xyz")))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_vServer.Stop()
    End Sub
End Class
