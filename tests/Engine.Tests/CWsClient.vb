Imports System.Net.WebSockets

''' <summary>the two kinds of client the engine has: WebSocket4Net draft-76 (002's), RFC 6455 (browsers')</summary>
Public Class CWsClient
    Implements IDisposable

    Public m_vWebSocket As WebSocket4Net.WebSocket
    Public m_vQueue As New Concurrent.BlockingCollection(Of String)
    Public m_vClosed As New ManualResetEventSlim(False)

    ''' <summary>opens a draft-76 / hybi-00 connection, as 002's CConn does (TLS for wss)</summary>
    Public Shared Function gOpenHybi00(strUri As String) As CWsClient
        Dim v As New CWsClient
        v.m_vWebSocket = New WebSocket4Net.WebSocket(strUri, "", Nothing, Nothing, "", "http://localhost", WebSocket4Net.WebSocketVersion.DraftHybi00, Nothing,
            Security.Authentication.SslProtocols.Tls Or Security.Authentication.SslProtocols.Tls11 Or Security.Authentication.SslProtocols.Tls12, 0)
        v.m_vWebSocket.Security.AllowUnstrustedCertificate = True
        v.m_vWebSocket.Security.AllowNameMismatchCertificate = True
        Dim vOpened As New ManualResetEventSlim(False)
        AddHandler v.m_vWebSocket.Opened, Sub(s, e) vOpened.Set()
        AddHandler v.m_vWebSocket.MessageReceived, Sub(s, e) v.m_vQueue.Add(e.Message)
        AddHandler v.m_vWebSocket.Closed, Sub(s, e) v.m_vClosed.Set()
        Dim strErr As String = ""
        AddHandler v.m_vWebSocket.Error, Sub(s, e)
                                             strErr = e.Exception.Message
                                             v.m_vClosed.Set()
                                         End Sub
        v.m_vWebSocket.Open()
        If Not vOpened.Wait(10000) Then Assert.Fail("draft-76 handshake: " & strErr)
        Return v
    End Function

    Public Function fExchange(str As String) As String
        m_vWebSocket.Send(str)
        Dim strRes As String = Nothing
        Assert.True(m_vQueue.TryTake(strRes, 10000), "answer within 10 s")
        Return strRes
    End Function

    ''' <summary>one request and its answer over RFC 6455 (ClientWebSocket)</summary>
    Public Shared Function gExchangeRfc6455(strUri As String, str As String) As String
        Using v As New ClientWebSocket, vCts As New CancellationTokenSource(10000)
            v.ConnectAsync(New Uri(strUri), vCts.Token).Wait()
            Dim a = Text.Encoding.UTF8.GetBytes(str)
            v.SendAsync(New ArraySegment(Of Byte)(a), WebSocketMessageType.Text, True, vCts.Token).Wait()
            Dim aBuf(65535) As Byte, n As Integer = 0
            Do
                Dim r = v.ReceiveAsync(New ArraySegment(Of Byte)(aBuf, n, aBuf.Length - n), vCts.Token).Result
                n += r.Count
                If r.EndOfMessage Then Exit Do
            Loop
            v.CloseAsync(WebSocketCloseStatus.NormalClosure, "", vCts.Token).Wait()
            Return Text.Encoding.UTF8.GetString(aBuf, 0, n)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_vWebSocket.State = WebSocket4Net.WebSocketState.Open Then m_vWebSocket.Close()
    End Sub
End Class
