Imports System.Net
Imports System.Net.Sockets

''' <summary>a client of the 008 servers: WebSocket4Net draft-76 (002's kind) or RFC 6455 (browsers');
''' fPush answers are queued apart from the answers to its requests</summary>
Public Class CWsc
    Implements IDisposable

    Public Const NS_MSG As String = "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/msg"
    Private Const REQ As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""{0}"" version=""0.1"" id=""1"" func=""{1}""><header host=""t""/><param{2}>{3}</param></req>"

    Private m_vWebSocket4Net As WebSocket4Net.WebSocket
    Private m_vClientWebSocket As ClientWebSocket
    Private ReadOnly m_vQueueRes As New BlockingCollection(Of XmlElement)
    Private ReadOnly m_vQueuePush As New BlockingCollection(Of XmlElement)
    Public ReadOnly m_vClosed As New ManualResetEventSlim(False)

    Public Shared Function gOpenDraft76(iPort As Integer, Optional strOrigin As String = "http://localhost") As CWsc
        Dim v As New CWsc, vOpened As New ManualResetEventSlim(False), strErr = ""
        v.m_vWebSocket4Net = New WebSocket4Net.WebSocket(String.Format("ws://127.0.0.1:{0}/", iPort), "", Nothing, Nothing, "", strOrigin, WebSocket4Net.WebSocketVersion.DraftHybi00, Nothing,
            System.Security.Authentication.SslProtocols.Tls12, 0)
        AddHandler v.m_vWebSocket4Net.Opened, Sub(s, e) vOpened.Set()
        AddHandler v.m_vWebSocket4Net.MessageReceived, Sub(s, e) v.onMessage(e.Message)
        AddHandler v.m_vWebSocket4Net.Closed, Sub(s, e) v.m_vClosed.Set()
        AddHandler v.m_vWebSocket4Net.Error, Sub(s, e)
                                                 strErr = e.Exception.ToString()
                                                 v.m_vClosed.Set()
                                             End Sub
        v.m_vWebSocket4Net.Open()
        Assert.True(vOpened.Wait(10000), "draft-76 handshake " & strErr)
        Return v
    End Function

    Public Shared Function gOpenRfc6455(iPort As Integer) As CWsc
        Dim v As New CWsc With {.m_vClientWebSocket = New ClientWebSocket}
        v.m_vClientWebSocket.ConnectAsync(New Uri(String.Format("ws://127.0.0.1:{0}/", iPort)), New CancellationTokenSource(10000).Token).Wait()
        Task.Run(AddressOf v.receiveLoop)
        Return v
    End Function

    Private Sub receiveLoop()
        Dim aBuf(262143) As Byte
        Try
            Do
                Dim n = 0
                Do
                    Dim r = m_vClientWebSocket.ReceiveAsync(New ArraySegment(Of Byte)(aBuf, n, aBuf.Length - n), CancellationToken.None).Result
                    If r.MessageType = WebSocketMessageType.Close Then Exit Try
                    n += r.Count
                    If r.EndOfMessage Then Exit Do
                Loop
                onMessage(Text.Encoding.UTF8.GetString(aBuf, 0, n))
            Loop
        Catch
        End Try
        m_vClosed.Set()
    End Sub

    Private Sub onMessage(str As String)
        Dim d As New XmlDocument
        d.LoadXml(str)
        If d.DocumentElement.GetAttribute("func") = "fPush" Then m_vQueuePush.Add(d.DocumentElement) Else m_vQueueRes.Add(d.DocumentElement)
    End Sub

    ''' <summary>one request and its answer (the res element)</summary>
    Public Function fReq(strFunc As String, strParam As String, Optional strNs As String = NS_MSG, Optional strParamAttr As String = "") As XmlElement
        Dim str = String.Format(REQ, strNs, strFunc, strParamAttr, strParam)
        If m_vWebSocket4Net IsNot Nothing Then
            m_vWebSocket4Net.Send(str)
        Else
            m_vClientWebSocket.SendAsync(New ArraySegment(Of Byte)(Text.Encoding.UTF8.GetBytes(str)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
        End If
        Dim v As XmlElement = Nothing
        Assert.True(m_vQueueRes.TryTake(v, 10000), strFunc & " answered within 10 s")
        Return v
    End Function

    ''' <summary>the next message pushed, Nothing when none came in iMs</summary>
    Public Function fPush(iMs As Integer) As XmlElement
        Dim v As XmlElement = Nothing
        m_vQueuePush.TryTake(v, iMs)
        Return v
    End Function

    ''' <summary>the text of the node an XPath (prefix a: the answer's namespace) selects, Nothing if none</summary>
    Public Shared Function gs(v As XmlElement, strXPath As String) As String
        Dim m As New XmlNamespaceManager(v.OwnerDocument.NameTable)
        m.AddNamespace("a", v.NamespaceURI)
        Dim n = v.SelectSingleNode(strXPath, m)
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    Public Shared Function gPortFree() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        gPortFree = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If m_vWebSocket4Net IsNot Nothing Then
                If m_vWebSocket4Net.State = WebSocket4Net.WebSocketState.Open Then m_vWebSocket4Net.Close()
            ElseIf m_vClientWebSocket.State = WebSocketState.Open Then
                m_vClientWebSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "", New CancellationTokenSource(5000).Token).Wait()
            End If
        Catch
        End Try
        m_vClosed.Wait(5000)
    End Sub
End Class

''' <summary>the session server of 008 started in this process through its own code on loopback, on a
''' free port, refusing the Origin http://refused.example and publishing the origins it sees to a
''' listener here</summary>
Public Class CSessSrv
    Implements IDisposable

    Public ReadOnly m_iPort As Integer = CWsc.gPortFree()
    Public ReadOnly m_vQueuePub As New BlockingCollection(Of String)
    Private ReadOnly m_vHttpListener As New HttpListener
    Private ReadOnly m_vBootstrap As SuperSocket.SocketEngine.Bootstrap
    Private ReadOnly m_strFn As String = Path.GetTempFileName()

    Public Sub New()
        Dim strPub = String.Format("http://127.0.0.1:{0}/pub/", CWsc.gPortFree())
        m_vHttpListener.Prefixes.Add(strPub)
        m_vHttpListener.Start()
        Task.Run(Sub()
                     Try
                         Do
                             Dim c = m_vHttpListener.GetContext()
                             m_vQueuePub.Add(Uri.UnescapeDataString(c.Request.RawUrl))
                             c.Response.Close()
                         Loop
                     Catch
                     End Try
                 End Sub)
        File.WriteAllText(m_strFn, String.Format(
            "<superSocket><servers><server name=""sess"" serverType=""mitetia.webSocket.wsXml.CWebSocketServer, mitetia.webSocket.wsXml"" ip=""127.0.0.1"" port=""{0}"" type=""session"" byWndType=""0"" bLaunch=""0"">" &
            "<xmlFull><originCtl><deny>^http://refused\.example$</deny><pub url=""{1}"" nTop=""5"" periodMin=""0"" validMin=""5""/></originCtl></xmlFull>" &
            "</server></servers></superSocket>", m_iPort, strPub))
        m_vBootstrap = New SuperSocket.SocketEngine.Bootstrap(m_strFn)
        m_vBootstrap.Initialize()
        m_vBootstrap.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_vBootstrap.Stop()
        m_vHttpListener.Stop()
        File.Delete(m_strFn)
    End Sub
End Class

<CollectionDefinition("sess")>
Public Class CSessCollection
    Implements ICollectionFixture(Of CSessSrv)
End Class
