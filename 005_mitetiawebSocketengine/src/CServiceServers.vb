Imports SuperSocket.SocketEngine

''' <summary>
''' The running engine: the servers its configuration names (superSocket/servers/server) whose
''' "engine" option is this engine's -type (g or s; no option: every type). term() stops them.
''' </summary>
Public Class CService

    Public Shared m_gId As String = "0"
    Public Shared m_gType As String = "g"
    Public Shared m_gvCService As CService

    Private m_vBootstrap As Bootstrap
    Private m_bTerm As Boolean

    Public Sub New(ByVal strFnConfig As String)
        m_vBootstrap = New Bootstrap(strFnConfig)
        m_vBootstrap.Initialize()
        Try
            For Each vIAppServer In m_vBootstrap.AppServers
                Dim strEngine As String = vIAppServer.Config.Options("engine")
                If strEngine IsNot Nothing AndAlso strEngine <> m_gType Then Continue For
                vIAppServer.Start()
                bfLogging.WriteFmt("CService::New", "", "server {0} listening on {1}:{2}", vIAppServer.Name, vIAppServer.Config.Ip, vIAppServer.Config.Port)
            Next
        Catch
            m_vBootstrap.Stop()
            Throw
        End Try
    End Sub

    Public Sub term()
        SyncLock Me
            If m_bTerm Then Return
            m_bTerm = True
        End SyncLock
        bfLogging.Write("CService::term", "", "B")
        m_vBootstrap.Stop()
        bfLogging.Write("CService::term", "", "E")
    End Sub

End Class
