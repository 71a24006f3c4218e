' Registers and hosts the program as a Windows service. The installer, found by install tools
' through RunInstaller, sets up a LocalSystem, auto-start service, rewrites its launch command
' before install and records a config path in the registry afterwards. At run time gRun wraps the
' arguments in a ServiceBase whose start runs moduleMain.main1 in the background, while stop and
' shutdown hand teardown to the shared CService instance.
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration.Install
Imports SuperSocket.SocketEngine

''' <summary>
''' create installer class
''' </summary>
<RunInstaller(True)>
Public Class CInstallerMy
    Inherits Installer

    Private m_vServiceProcessInstaller As ServiceProcessInstaller
    Private m_vServiceInstaller As ServiceInstaller

    Public Sub New()
        MyBase.New()
        Me.m_vServiceProcessInstaller = New ServiceProcessInstaller()
        Me.m_vServiceInstaller = New ServiceInstaller()
        ' set the privileges
        Me.m_vServiceProcessInstaller.Account = ServiceAccount.LocalSystem
        ' The service name is fixed in naked mode. Otherwise it comes from the "Glob" event log
        ' source, which CServiceBaseMy always uses as its running name.
        Me.m_vServiceInstaller.ServiceName = If(moduleMain.m_bNaked,
                                                           "MitetiaMiddlewareWebSocket",
                                                           CEventLog.m_gvCEventLog.srcName("Glob"))
        Me.m_vServiceInstaller.DisplayName = String.Format("{0} {1} {2}", "Mitetia Middleware Web Socket", CService.m_gId, "Glob")
        Me.m_vServiceInstaller.Description = "the local ASWEB Web Socket global service -- " & CService.m_gId
        Me.m_vServiceInstaller.StartType = ServiceStartMode.Automatic
        Me.m_vServiceInstaller.DelayedAutoStart = False
        Me.Installers.Add(Me.m_vServiceProcessInstaller)
        Me.Installers.Add(Me.m_vServiceInstaller)
    End Sub

    Public Overrides Sub Install(ByVal mySavedState As System.Collections.IDictionary)
        Try
            MyBase.Install(mySavedState)
        Catch ex As Exception
            ' Only the already-exists failure is swallowed, and it is matched by its exact message
            ' text, so reinstalling does not fail. All other errors propagate.
            If ex.Message <> "The specified service already exists" Then
                Throw
            End If
        End Try
    End Sub

    Protected Overrides Sub OnAfterInstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.OnAfterInstall(savedState)

        Dim lvKey = Microsoft.Win32.Registry.LocalMachine
        lvKey = lvKey.CreateSubKey("Software\mitetia\middleware\server\webSocket")
        If lvKey.GetValue("fnConfig") Is Nothing Then
            ' Splitting on the double quote that OnBeforeInstall added gives an empty string, the
            ' path and the arguments, so index 1 is the executable path. An fnConfig value that
            ' already exists is kept.
            lvKey.SetValue("fnConfig", Context.Parameters("assemblypath").Split(Chr(34))(1) & ".config")
        End If
        lvKey.Close()
    End Sub

    Protected Overrides Sub OnBeforeInstall(ByVal savedState As IDictionary)
        MyBase.OnBeforeInstall(savedState)

        ' The service is registered to launch with -run, this id, type g and mode s.
        Context.Parameters("assemblypath") = String.Format("""{0}"" -run -id {1} -type g -mode s", Context.Parameters("assemblypath"), CService.m_gId)
    End Sub

    Public Overrides Sub Uninstall(ByVal mySavedState As System.Collections.IDictionary)
        MyBase.Uninstall(mySavedState)
    End Sub
End Class

''' <summary>
''' create a service base class
''' </summary>
Friend Class CServiceBaseMy
    Inherits ServiceBase

    Private Shared m_gvCServiceBaseMy As CServiceBaseMy
    Private m_args() As String

    Public Sub New(ByVal args() As String)
        MyBase.New()
        Me.ServiceName = CEventLog.m_gvCEventLog.srcName("Glob")
        Me.AutoLog = True
        Me.m_args = args
    End Sub

    Public Shared Sub gRun(ByVal args() As String)
        m_gvCServiceBaseMy = New CServiceBaseMy(args)
        ' Run blocks until the service stops.
        ServiceBase.Run(New ServiceBase() {m_gvCServiceBaseMy})
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' OnStart returns at once, and main1 receives the constructor arguments rather than these
        ' start parameters.
        Threading.Tasks.Task.Run(Sub() moduleMain.main1(m_args))
    End Sub

    Protected Overrides Sub OnStop()
        ' This is skipped if main1 has not yet created the shared CService instance.
        If CService.m_gvCService IsNot Nothing Then
            CService.m_gvCService.term()
        End If
        MyBase.OnStop()
    End Sub

    Protected Overrides Sub OnShutdown()
        If CService.m_gvCService IsNot Nothing Then
            CService.m_gvCService.term()
        End If
        MyBase.OnShutdown()
    End Sub

End Class
