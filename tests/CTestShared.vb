''' <summary>
''' Helpers of the test projects, linked into each by tests/Directory.Build.props.
''' </summary>
Public Module CTestShared

    Public Function gPortFree() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        gPortFree = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>the text of the node an XPath (prefix a: the element's namespace) selects, Nothing if none</summary>
    Public Function gs(v As XmlElement, strXPath As String) As String
        Dim m As New XmlNamespaceManager(v.OwnerDocument.NameTable)
        m.AddNamespace("a", v.NamespaceURI)
        Dim n = v.SelectSingleNode(strXPath, m)
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    ''' <summary>the description of the first error of a res, Nothing if none</summary>
    Public Function gErr(v As XmlElement) As String
        Return gs(v, "a:errors/a:error/a:descr")
    End Function

    ''' <summary>waits up to iMs for a condition</summary>
    Public Function gfWait(f As Func(Of Boolean), iMs As Integer) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do Until f()
            If sw.ElapsedMilliseconds > iMs Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>a program of a folder (the test's output when none is given) under mono, as the
    ''' README starts it, its standard streams redirected</summary>
    Public Function gStart(strExe As String, strArgs As String, Optional strDir As String = Nothing, Optional vDictEnv As IDictionary(Of String, String) = Nothing) As Diagnostics.Process
        strDir = If(strDir, AppDomain.CurrentDomain.BaseDirectory)
        Dim vInfo As New Diagnostics.ProcessStartInfo("mono", String.Format("""{0}"" {1}", Path.Combine(strDir, strExe), strArgs)) With {
            .WorkingDirectory = strDir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        vInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        If vDictEnv IsNot Nothing Then
            For Each kv In vDictEnv
                vInfo.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Return Diagnostics.Process.Start(vInfo)
    End Function
End Module

''' <summary>
''' A copy of the engine's folder (the test's output, or strFrom) in a folder of its own: its
''' configuration edited, its log moved there; the engine started as the README starts it (console
''' mode), stopped with Enter (else ended); the folder removed on Dispose.
''' </summary>
Public Class CEngineDir
    Implements IDisposable

    Public ReadOnly m_strDir As String
    Public ReadOnly m_vDictEnv As New Dictionary(Of String, String)
    Private ReadOnly m_vListProcess As New List(Of Diagnostics.Process)

    Public Sub New(Optional strDir As String = Nothing, Optional strFrom As String = Nothing)
        m_strDir = If(strDir, Path.Combine(Path.GetTempPath(), "engine_" & Guid.NewGuid().ToString("N")))
        Directory.CreateDirectory(m_strDir)
        For Each f In Directory.GetFiles(If(strFrom, AppDomain.CurrentDomain.BaseDirectory))
            File.Copy(f, Path.Combine(m_strDir, Path.GetFileName(f)))
        Next
    End Sub

    Public ReadOnly Property fnConfig As String
        Get
            Return Path.Combine(m_strDir, "mitetia.webSocket.engine.exe.config")
        End Get
    End Property

    ''' <summary>the configuration's text changed by f, the log in this folder</summary>
    Public Sub configEdit(f As Func(Of String, String))
        File.WriteAllText(fnConfig, f(File.ReadAllText(fnConfig)).Replace("/var/tmp/mitetia/", m_strDir & "/"))
    End Sub

    ''' <summary>starts the engine of a type (g or s) and waits for its "started" line</summary>
    Public Function fStart(strType As String) As Diagnostics.Process
        Dim p = gStart("mitetia.webSocket.engine.exe", "-run -id 7 -type " & strType & " -mode c", m_strDir, m_vDictEnv)
        m_vListProcess.Add(p)
        Dim strLine = p.StandardOutput.ReadLine()
        If strLine Is Nothing OrElse Not strLine.Contains("started") Then Assert.Fail("engine start: " & strLine & p.StandardError.ReadToEnd())
        Return p
    End Function

    ''' <summary>stops an engine with Enter; True when it ended within 90 s (Mono 6.8's shutdown may lag up to 60 s, mono/mono#9000)</summary>
    Public Shared Function gfStop(p As Diagnostics.Process) As Boolean
        p.StandardInput.WriteLine()
        Return p.WaitForExit(90000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In m_vListProcess
            Try
                If Not p.HasExited AndAlso Not gfStop(p) Then p.Kill()
            Catch
            End Try
        Next
        For i = 1 To 3
            Try
                Directory.Delete(m_strDir, True)
                Exit For
            Catch
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub
End Class

''' <summary>an RFC 6455 client of the engine's servers; fPush answers are queued apart from the
''' answers to its requests</summary>
Public Class CWsClient
    Implements IDisposable

    Public Const NS As String = "http://www.mitetia.com/pki/identity/pi2/local/asweb/"
    Private ReadOnly m_vClientWebSocket As New Net.WebSockets.ClientWebSocket
    Private ReadOnly m_vQueueRes As New Concurrent.BlockingCollection(Of XmlElement)
    Public ReadOnly m_vQueuePush As New Concurrent.BlockingCollection(Of XmlElement)
    Public ReadOnly m_vClosed As New Threading.ManualResetEventSlim(False)

    Public Sub New(iPort As Integer, Optional strOrigin As String = Nothing)
        If strOrigin IsNot Nothing Then m_vClientWebSocket.Options.SetRequestHeader("Origin", strOrigin)
        m_vClientWebSocket.ConnectAsync(New Uri(String.Format("ws://127.0.0.1:{0}/", iPort)), New Threading.CancellationTokenSource(10000).Token).Wait()
        Threading.Tasks.Task.Run(AddressOf receiveLoop)
    End Sub

    Private Sub receiveLoop()
        Dim aBuf(65535) As Byte
        Try
            Do
                Dim ms As New MemoryStream
                Do
                    Dim r = m_vClientWebSocket.ReceiveAsync(New ArraySegment(Of Byte)(aBuf), Threading.CancellationToken.None).Result
                    If r.MessageType = Net.WebSockets.WebSocketMessageType.Close Then Exit Try
                    ms.Write(aBuf, 0, r.Count)
                    If r.EndOfMessage Then Exit Do
                Loop
                Dim d As New XmlDocument
                d.LoadXml(Text.Encoding.UTF8.GetString(ms.ToArray()))
                If d.DocumentElement.GetAttribute("func") = "fPush" Then m_vQueuePush.Add(d.DocumentElement) Else m_vQueueRes.Add(d.DocumentElement)
            Loop
        Catch
        End Try
        m_vClosed.Set()
    End Sub

    ''' <summary>sends a document as it is</summary>
    Public Sub send(str As String)
        m_vClientWebSocket.SendAsync(New ArraySegment(Of Byte)(Text.Encoding.UTF8.GetBytes(str)), Net.WebSockets.WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait()
    End Sub

    ''' <summary>sends a request of the namespace NS &amp; strNs</summary>
    Public Sub send(strNs As String, strFunc As String, strParam As String, Optional strParamAttr As String = "")
        send(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""{0}{1}"" version=""0.1"" id=""1"" func=""{2}""><header host=""t""/><param{3}>{4}</param></req>",
                           NS, strNs, strFunc, strParamAttr, strParam))
    End Sub

    ''' <summary>the next answer, Nothing when none came in iMs</summary>
    Public Function fRes(iMs As Integer) As XmlElement
        Dim v As XmlElement = Nothing
        m_vQueueRes.TryTake(v, iMs)
        Return v
    End Function

    ''' <summary>the next message pushed, Nothing when none came in iMs</summary>
    Public Function fPush(iMs As Integer) As XmlElement
        Dim v As XmlElement = Nothing
        m_vQueuePush.TryTake(v, iMs)
        Return v
    End Function

    ''' <summary>one request of the namespace NS &amp; strNs and its answer (the res element)</summary>
    Public Function fReq(strNs As String, strFunc As String, strParam As String, Optional strParamAttr As String = "") As XmlElement
        send(strNs, strFunc, strParam, strParamAttr)
        fReq = fRes(30000)
        Assert.True(fReq IsNot Nothing, strFunc & " answered within 30 s")
    End Function

    Public Function fGet(strNs As String, strFunc As String, strParam As String, strXPath As String) As String
        Return gs(fReq(strNs, strFunc, strParam), strXPath)
    End Function

    Public Function fErr(strNs As String, strFunc As String, strParam As String) As String
        Return gErr(fReq(strNs, strFunc, strParam))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            m_vClientWebSocket.CloseAsync(Net.WebSockets.WebSocketCloseStatus.NormalClosure, "", New Threading.CancellationTokenSource(3000).Token).Wait()
        Catch
        End Try
    End Sub
End Class
