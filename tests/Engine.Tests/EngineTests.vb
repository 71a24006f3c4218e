Imports System.Net
Imports System.Net.Sockets

' the engine processes, the servers and their ports are not shared between tests running at once
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module CTest
    Public Const REQ As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""{0}"" version=""0.1"" id=""1"" func=""fTest""><header host=""h""/><param>{1}</param></req>"

    Public Function gPortFree() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        gPortFree = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function
End Module

''' <summary>J1 / J13: the engine program as a user starts it, with its shipped configuration</summary>
Public Class EngineProgramTests
    Implements IDisposable

    Private ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "engine_" & Guid.NewGuid().ToString("N"))
    Private m_vProcess As Process
    Private m_iPort As Integer

    ''' <summary>a copy of the engine's folder whose configuration listens on a free port and logs here</summary>
    Private Function fStart(strType As String) As String
        Directory.CreateDirectory(m_strDir)
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(m_strDir, Path.GetFileName(f)))
        Next
        m_iPort = gPortFree()
        Dim fnConfig = Path.Combine(m_strDir, "mitetia.webSocket.engine.exe.config")
        ' every server on a free port; the dispatcher's (10230) is the one the tests call
        Dim strConfig = Text.RegularExpressions.Regex.Replace(File.ReadAllText(fnConfig), "port=""(?!10230)\d+""", Function(m) String.Format("port=""{0}""", gPortFree()))
        File.WriteAllText(fnConfig, strConfig.Replace("10230", m_iPort.ToString()).Replace("/var/tmp/mitetia/", m_strDir & "/").Replace("security=""Tls""", "security=""None"""))
        Dim vInfo As New ProcessStartInfo("mono", String.Format("mitetia.webSocket.engine.exe -run -id 7 -type {0} -mode c", strType)) With {
            .WorkingDirectory = m_strDir, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        vInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        m_vProcess = Process.Start(vInfo)
        Dim strLine = m_vProcess.StandardOutput.ReadLine()
        If strLine Is Nothing OrElse Not strLine.Contains("started") Then Assert.Fail("engine start: " & strLine & m_vProcess.StandardError.ReadToEnd())
        Return String.Format("ws://127.0.0.1:{0}/", m_iPort)
    End Function

    Private Function fStop() As String
        ' stopped as a service manager does it, by SIGTERM
        Process.Start("kill", "-TERM " & m_vProcess.Id).WaitForExit()
        Assert.True(m_vProcess.WaitForExit(20000), "engine stops on SIGTERM")
        Return m_vProcess.StandardOutput.ReadToEnd() & m_vProcess.StandardError.ReadToEnd() &
            String.Join("", Directory.GetFiles(m_strDir, "engine*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    <Fact>
    Public Sub EngineDispatchesToItsHandlersOverBothHandshakesAndTermsThemOnStop()
        Dim strUri = fStart("g")
        Using v = CWsClient.gOpenHybi00(strUri)
            Assert.Contains("<text>hello ABC</text><n>1</n>", v.fExchange(String.Format(REQ, "mitetia/example/managed", "abc")))
            Assert.Contains("<descr>unknown namespace mitetia/none</descr>", v.fExchange(String.Format(REQ, "mitetia/none", "")))
        End Using
        Assert.Contains("&lt;cba&gt;marap&lt;", CWsClient.gExchangeRfc6455(strUri, String.Format(REQ, "mitetia/example/native", "abc")))
        Dim strOut = fStop()
        Assert.Contains("engine 7 stopped", strOut)
        Assert.Contains("CHandlerExample::term|served 1", strOut)
        Assert.Contains("E TERM 2/2 HANDLER[exampleNative]", strOut)
        Assert.Contains("exp_Term after 1 requests", strOut)
    End Sub

    <Fact>
    Public Sub EngineOfTheOtherTypeLeavesTheDispatcherUnstarted()
        fStart("s")
        Using c As New TcpClient
            Assert.ThrowsAny(Of SocketException)(Sub() c.Connect(IPAddress.Loopback, m_iPort))
        End Using
        Assert.Contains("engine 7 stopped", fStop())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_vProcess IsNot Nothing AndAlso Not m_vProcess.HasExited Then m_vProcess.Kill()
        Try
            Directory.Delete(m_strDir, True)
        Catch
        End Try
    End Sub
End Class
