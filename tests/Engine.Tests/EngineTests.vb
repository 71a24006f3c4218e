Imports System.Net
Imports System.Net.Sockets

' the engine processes, the servers and their ports are not shared between tests running at once
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module CTest
    Public Const REQ As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""{0}"" version=""0.1"" id=""1"" func=""fTest""><header host=""h""/><param>{1}</param></req>"

    ''' <summary>one request and its answer</summary>
    Public Function gfExchange(v As CWsClient, str As String) As String
        v.send(str)
        Dim r = v.fRes(10000)
        Assert.True(r IsNot Nothing, "answer within 10 s")
        Return r.OuterXml
    End Function
End Module

''' <summary>J1 / J13: the engine program as a user starts it, with its shipped configuration</summary>
Public Class EngineProgramTests
    Implements IDisposable

    Private ReadOnly m_vCEngineDir As New CEngineDir
    Private m_vProcess As Process
    Private m_iPort As Integer

    ''' <summary>the engine in its folder's copy, every server on a free port (TLS off), the dispatcher's is the one the tests call</summary>
    Private Sub start(strType As String)
        m_iPort = gPortFree()
        m_vCEngineDir.configEdit(Function(str) Text.RegularExpressions.Regex.Replace(str, "port=""(?!10230)\d+""", Function(m) String.Format("port=""{0}""", gPortFree())).
            Replace("10230", m_iPort.ToString()).Replace("security=""Tls""", "security=""None"""))
        m_vProcess = m_vCEngineDir.fStart(strType)
    End Sub

    Private Function fStop() As String
        Assert.True(CEngineDir.gfStop(m_vProcess), "engine stops on Enter")
        Return m_vProcess.StandardOutput.ReadToEnd() & m_vProcess.StandardError.ReadToEnd() & String.Join("", Directory.GetFiles(m_vCEngineDir.m_strDir, "engine*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    <Fact>
    Public Sub EngineDispatchesToItsHandlersAndTermsThemOnStop()
        start("g")
        Using v As New CWsClient(m_iPort)
            Assert.Contains("<text>hello ABC</text><n>1</n>", gfExchange(v, String.Format(REQ, "mitetia/example/managed", "abc")))
            Assert.Contains("<descr>unknown namespace mitetia/none</descr>", gfExchange(v, String.Format(REQ, "mitetia/none", "")))
            Assert.Contains("&lt;cba&gt;marap&lt;", gfExchange(v, String.Format(REQ, "mitetia/example/native", "abc")))
        End Using
        Dim strOut = fStop()
        Assert.Contains("engine 7 stopped", strOut)
        Assert.Contains("CHandlerExample::term|served 1", strOut)
        Assert.Contains("E TERM 2/2 HANDLER[exampleNative]", strOut)
        Assert.Contains("exp_Term after 1 requests", strOut)
    End Sub

    <Fact>
    Public Sub EngineOfTheOtherTypeLeavesTheDispatcherUnstarted()
        start("s")
        Using c As New TcpClient
            Assert.ThrowsAny(Of SocketException)(Sub() c.Connect(IPAddress.Loopback, m_iPort))
        End Using
        Assert.Contains("engine 7 stopped", fStop())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_vCEngineDir.Dispose()
    End Sub
End Class
