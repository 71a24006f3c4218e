Imports mitetia.webSocket.wsXml.dispatcher
Imports SuperSocket.SocketBase
Imports System.Net.Sockets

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

    Private ReadOnly m_vServer As New CWebSocketServer

    Public Sub New()
        CHandler.gInit(HANDLERS)
    End Sub

    <Fact>
    Public Sub FirstHandlerWhoseRegexMatchesTheNamespaceAnswers()
        Assert.Contains("<text>first ABC</text>", m_vServer.dispatch("g", String.Format(REQ, "mitetia/example/managed", "abc")))
    End Sub

    <Fact>
    Public Sub UnknownNamespaceGetsTheXmlErrorDocument()
        Dim vXmlDocument As New XmlDocument
        vXmlDocument.LoadXml(m_vServer.dispatch("g", String.Format(REQ, "mitetia/none", "abc")))
        Dim vNs As New XmlNamespaceManager(vXmlDocument.NameTable)
        vNs.AddNamespace("a", "mitetia/none")
        Assert.Equal("unknown namespace mitetia/none", vXmlDocument.SelectSingleNode("/a:res/a:errors/a:error/a:descr", vNs).InnerText)
    End Sub

    <Fact>
    Public Sub ASWebRequestWithoutXmlnsIsRoutedByItsServiceName()
        Dim strRes = m_vServer.dispatch("g", "<ASWeb><Service Name=""reverse"" /></ASWeb>")
        Assert.StartsWith("<res xmlns=""mitetia/example/native""", strRes)
        Assert.Contains("&gt;beWSA/&lt;&gt;/ ""esrever""=emaN ecivreS&lt;&gt;beWSA&lt;", strRes)
    End Sub

    <Fact>
    Public Sub NativeAnswerLargerThanItsFirstBufferGrowsThroughTheReallocCallback()
        Dim strIn = "<ASWeb><Service Name=""reverse"">" & New String("x"c, 20000) & "</Service></ASWeb>"
        Dim strRes = m_vServer.dispatch("g", strIn)
        Assert.True(strRes.Length > 16384)
        Assert.EndsWith(New String("x"c, 20000) & "&gt;""esrever""=emaN ecivreS&lt;&gt;beWSA&lt;</param></res>", strRes)
    End Sub

    <Fact>
    Public Sub HandlerWithoutIdStopsTheLoadingAndTermSkipsItsSlot()
        CHandler.gTerm()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() CHandler.gInit(HANDLERS.Replace("id=""second""", "")))
        Assert.Equal("id is mandatory", ex.Message)
        CHandler.gTerm()
        CHandler.gInit(HANDLERS)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CHandler.gTerm()
    End Sub
End Class

''' <summary>the dispatcher over TLS with the draft-76 handshake, as 002's client library reaches it (wss); idle sessions are closed</summary>
<Collection("dispatcher")>
Public Class DispatcherServerTests
    Implements IDisposable

    Private ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "disp_" & Guid.NewGuid().ToString("N"))
    Private m_vServer As CWebSocketServer

    Private Sub openssl(strArgs As String)
        Dim p = Process.Start(New ProcessStartInfo("openssl", strArgs) With {.WorkingDirectory = m_strDir, .UseShellExecute = False, .RedirectStandardError = True})
        p.StandardError.ReadToEnd()
        Assert.True(p.WaitForExit(30000) AndAlso p.ExitCode = 0, "openssl " & strArgs)
    End Sub

    <Fact>
    Public Sub TlsDraft76SessionGetsItsAnswerAndIsClosedWhenIdle()
        Directory.CreateDirectory(m_strDir)
        openssl("req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 2 -subj /CN=127.0.0.1")
        openssl("pkcs12 -export -out c.pfx -inkey k.pem -in c.pem -passout pass:pw -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
        Dim iPort = gPortFree()
        m_vServer = New CWebSocketServer
        m_vServer.Setup(New ServerConfig With {.Name = "dispatcher", .Port = iPort, .Security = "Tls",
                        .CertificateFile = Path.Combine(m_strDir, "c.pfx"), .CertificatePassword = "pw", .IdleSessionTimeOut = 3})
        m_vServer.Config.Options("xmlNode") = HANDLERS
        m_vServer.Start()
        Using c As New TcpClient("127.0.0.1", iPort), vSsl As New Net.Security.SslStream(c.GetStream(), False, Function(a, b, cc, d) True)
            c.ReceiveTimeout = 15000
            vSsl.AuthenticateAsClient("127.0.0.1")
            ' draft-76: keys 123/2 = 61 and 456/2 = 228, then 8 bytes; the answer is MD5 of the three
            fWrite(vSsl, Text.Encoding.ASCII.GetBytes("GET / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Upgrade: WebSocket" & vbCrLf & "Connection: Upgrade" & vbCrLf &
                "Sec-WebSocket-Key1: 1 2 3" & vbCrLf & "Sec-WebSocket-Key2: 4 5 6" & vbCrLf & "Origin: http://localhost" & vbCrLf & vbCrLf & "12345678"))
            Dim strHead = Text.Encoding.ASCII.GetString(fReadUntil(vSsl, {13, 10, 13, 10}))
            Assert.StartsWith("HTTP/1.1 101 ", strHead)
            Dim aChallenge = {0, 0, 0, 61, 0, 0, 0, 228}.Select(Function(x) CByte(x)).Concat(Text.Encoding.ASCII.GetBytes("12345678")).ToArray()
            Assert.Equal(Security.Cryptography.MD5.Create().ComputeHash(aChallenge), Enumerable.Range(0, 16).Select(Function(x) CByte(vSsl.ReadByte())).ToArray())
            Dim sw = Stopwatch.StartNew()
            fWrite(vSsl, New Byte() {0}.Concat(Text.Encoding.UTF8.GetBytes(String.Format(REQ, "mitetia/example/managed", "abc"))).Concat({CByte(255)}).ToArray())
            Assert.Contains("<text>first ABC</text>", Text.Encoding.UTF8.GetString(fReadUntil(vSsl, {255})))
            ' then nothing: the server closes the idle session with 0xFF 0x00
            Assert.Equal(New Byte() {255, 0}, {CByte(vSsl.ReadByte()), CByte(vSsl.ReadByte())})
            Assert.InRange(sw.Elapsed.TotalSeconds, 2.5, 15)
        End Using
    End Sub

    Private Shared Sub fWrite(st As Stream, a() As Byte)
        st.Write(a, 0, a.Length)
        st.Flush()
    End Sub

    Private Shared Function fReadUntil(st As Stream, aEnd() As Byte) As Byte()
        Dim l As New List(Of Byte)
        Do
            Dim b = st.ReadByte()
            Assert.True(b >= 0, "connection closed")
            l.Add(CByte(b))
        Loop Until l.Count >= aEnd.Length AndAlso l.Skip(l.Count - aEnd.Length).SequenceEqual(aEnd)
        Return l.ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_vServer IsNot Nothing Then m_vServer.Stop()
        Directory.Delete(m_strDir, True)
    End Sub
End Class
