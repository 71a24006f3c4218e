Imports System.Net

''' <summary>the session server of 008 started in this process through its own code on loopback, on a
''' free port, refusing the Origin http://refused.example and publishing the origins it sees to a
''' listener here</summary>
Public Class CSessSrv
    Implements IDisposable

    ''' <summary>
    ''' The port is picked before the config is written, because the config text below embeds it as
    ''' the session server's port and the tests connect to it.
    ''' </summary>
    Public ReadOnly m_iPort As Integer = gPortFree()
    ''' <summary>
    ''' Holds each request path the listener receives, unescaped and in arrival order; J12 takes
    ''' from it with a timeout.
    ''' </summary>
    Public ReadOnly m_vQueuePub As New BlockingCollection(Of String)
    Private ReadOnly m_vHttpListener As New HttpListener
    Private ReadOnly m_vBootstrap As SuperSocket.SocketEngine.Bootstrap
    Private ReadOnly m_strFn As String = Path.GetTempFileName()

    Public Sub New()
        ' A second free port, for the publication listener; the prefix ends in /pub/, so every
        ' publication path the tests match starts with /pub/.
        Dim strPub = String.Format("http://127.0.0.1:{0}/pub/", gPortFree())
        m_vHttpListener.Prefixes.Add(strPub)
        m_vHttpListener.Start()
        ' Each request is answered with an empty response after its raw URL is queued; once
        ' Dispose stops the listener, GetContext throws and the empty Catch ends the loop.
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
        ' The config binds one server to loopback on m_iPort, denies the Origin through an
        ' anchored regex and points its pub url at the listener above; the pub attributes are
        ' passed as written.
        File.WriteAllText(m_strFn, String.Format(
            "<superSocket><servers><server name=""sess"" serverType=""mitetia.webSocket.wsXml.CWebSocketServer, mitetia.webSocket.wsXml"" ip=""127.0.0.1"" port=""{0}"" type=""session"" byWndType=""0"" bLaunch=""0"">" &
            "<xmlFull><originCtl><deny>^http://refused\.example$</deny><pub url=""{1}"" nTop=""5"" periodMin=""0"" validMin=""5""/></originCtl></xmlFull>" &
            "</server></servers></superSocket>", m_iPort, strPub))
        ' Bootstrap reads the file, so it must be written first, and Initialize must run before
        ' AppServers is filled; only the first server is started.
        m_vBootstrap = New SuperSocket.SocketEngine.Bootstrap(m_strFn)
        m_vBootstrap.Initialize()
        m_vBootstrap.AppServers(0).Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server stops first, then the listener, which ends the background loop; the temp
        ' config file is deleted last.
        m_vBootstrap.Stop()
        m_vHttpListener.Stop()
        File.Delete(m_strFn)
    End Sub
End Class

''' <summary>
''' xUnit creates one CSessSrv for every class in the collection "sess", shares it and disposes it
''' after them; tests in one collection do not run in parallel.
''' </summary>
<CollectionDefinition("sess")>
Public Class CSessCollection
    Implements ICollectionFixture(Of CSessSrv)
End Class
