Imports System.Diagnostics
Imports System.IO.Compression

''' <summary>
''' The example web application (004_MitetiaPkiIdentityPi2Common/example/web, its bin built by
''' ExampleWeb.vbproj) copied to a folder of its own and served by xsp4 on a free loopback port,
''' beside an SMTP server (Debian's python3-aiosmtpd, printing what it gets) for bfLoggingSmtpMy
''' and a listener for the Application Insights channel of bfLoggingAiTrace. Dispose stops them.
''' </summary>
Public Class CWebHost
    Implements IDisposable

    ''' <summary>
    ''' The namespace Req puts on each request unless a test passes another; tests also give it to
    ''' clients as m_strNs.
    ''' </summary>
    Public Const NS As String = "urn:mitetia:example:web"
    ''' <summary>
    ''' m_strRoot holds the copied site and m_strRun is the working folder of the started processes,
    ''' where tests look for the log folder; m_strUrl ends with "/" so paths are appended directly.
    ''' </summary>
    Public m_strDir, m_strRoot, m_strRun, m_strUrl As String
    ''' <summary>
    ''' Every stdout and stderr line of the SMTP server, appended under a lock on the builder; tests
    ''' poll ToString for mailed text.
    ''' </summary>
    Public m_vStringBuilderSmtp As New StringBuilder()
    ''' <summary>
    ''' One entry per body posted to the Application Insights listener, decompressed if gzip.
    ''' </summary>
    Public m_vListAi As New List(Of String)
    Private m_vListProcess As New List(Of Process)
    Private m_vHttpListenerAi As New HttpListener()

    ''' <summary>
    ''' Lets xUnit build the shared fixture without web.config changes.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <param name="vdgConfig">changes to the copy's web.config</param>
    Friend Sub New(ByVal vdgConfig As Action(Of XmlDocument))
        m_strDir = Path.Combine(Path.GetTempPath(), "aspnet_" & Guid.NewGuid().ToString("N"))
        m_strRoot = Path.Combine(m_strDir, "web")
        m_strRun = Path.Combine(m_strDir, "run")
        Dim strSrc = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output until a parent holds 004_MitetiaPkiIdentityPi2Common;
        ' TrimEnd drops a trailing slash so GetDirectoryName yields the parent, not the same
        ' folder. With no such parent the walk ends in an exception.
        Do Until Directory.Exists(Path.Combine(strSrc, "004_MitetiaPkiIdentityPi2Common"))
            strSrc = Path.GetDirectoryName(strSrc.TrimEnd("/"c))
        Loop
        strSrc = Path.Combine(strSrc, "004_MitetiaPkiIdentityPi2Common", "example", "web")
        For Each strFile In Directory.GetFiles(strSrc, "*", SearchOption.AllDirectories)
            ' Substring drops the source folder and its separator, so <src>/bin/x.dll is copied to
            ' <m_strRoot>/bin/x.dll.
            Dim strTo = Path.Combine(m_strRoot, strFile.Substring(strSrc.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(strTo))
            File.Copy(strFile, strTo)
        Next
        Directory.CreateDirectory(m_strRun)
        ' Each port comes from a listener that is closed again; the servers bind it later.
        Dim iSmtp = gPortFree(), iAi = gPortFree(), iWeb = gPortFree()
        Dim vXmlDocument As New XmlDocument()
        vXmlDocument.Load(Path.Combine(m_strRoot, "web.config"))
        ' A web.config without a LogEntry info element carrying a port attribute fails here.
        CType(vXmlDocument.SelectSingleNode("//LogEntry/info[@port]"), XmlElement).SetAttribute("port", iSmtp.ToString())
        ' Runs after the port edit and before saving, so a test's changes reach the file xsp4
        ' reads.
        If vdgConfig IsNot Nothing Then vdgConfig(vXmlDocument)
        vXmlDocument.Save(Path.Combine(m_strRoot, "web.config"))
        Dim strAi = Path.Combine(m_strRoot, "ApplicationInsights.config")
        File.WriteAllText(strAi, File.ReadAllText(strAi).Replace("127.0.0.1:8091", "127.0.0.1:" & iAi))

        m_vHttpListenerAi.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", iAi))
        m_vHttpListenerAi.Start()
        ' Background thread so a blocked GetContext does not keep the test process alive; Dispose
        ' closes the listener, which ends the loop.
        Dim vThread As New Threading.Thread(AddressOf AiReceive) With {.IsBackground = True}
        vThread.Start()
        ' -u makes Python unbuffered, so each message reaches m_vStringBuilderSmtp as it arrives.
        Start("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" & iSmtp, m_vStringBuilderSmtp)
        Start("mono", String.Format("""{0}/bin/xsp4.exe"" --port {1} --address 127.0.0.1 --root ""{0}"" --nonstop", m_strRoot, iWeb), New StringBuilder())
        m_strUrl = String.Format("http://127.0.0.1:{0}/", iWeb)
        ' the first request compiles Global.asax and starts the application
        Dim dtEnd = DateTime.Now.AddSeconds(120)
        ' Until 120 s pass, a WebException while xsp4 starts is retried every 300 ms; then
        ' everything is torn down and the exception rethrown.
        Do
            Try
                If Send("configExample.xml", Nothing).Item1.StatusCode = HttpStatusCode.OK Then Exit Do
            Catch ex As WebException
                If DateTime.Now > dtEnd Then
                    ' The constructor is about to throw, so no caller could dispose this instance.
                    Dispose()
                    Throw
                End If
                Threading.Thread.Sleep(300)
            End Try
        Loop
        ' each page and handler once, so that their first compilation is not timed by a test
        For Each strPath In {"ws.aspx", "ws.asmx", "wsSync.ashx", "wsAsync.ashx"}
            ' Errors of these warm-up requests are ignored; only their compilation matters.
            Try
                Send(strPath, Nothing)
            Catch ex As WebException
            End Try
        Next
    End Sub

    Private Sub Start(ByVal strFile As String, ByVal strArgs As String, ByVal vStringBuilder As StringBuilder)
        Dim vProcessStartInfo As New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = m_strRun}
        vProcessStartInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim vProcess As New Process() With {.StartInfo = vProcessStartInfo}
        ' e.Data is Nothing at end of stream, which AppendLine writes as an empty line.
        AddHandler vProcess.OutputDataReceived, Sub(o, e) SyncLockAppend(vStringBuilder, e.Data)
        AddHandler vProcess.ErrorDataReceived, Sub(o, e) SyncLockAppend(vStringBuilder, e.Data)
        vProcess.Start()
        ' Asynchronous reads keep both pipes drained, so the child does not block on a full pipe.
        vProcess.BeginOutputReadLine()
        vProcess.BeginErrorReadLine()
        m_vListProcess.Add(vProcess)
    End Sub

    ''' <summary>
    ''' Output and error events arrive on different threads, so appends to a shared builder are
    ''' serialized.
    ''' </summary>
    Private Shared Sub SyncLockAppend(ByVal vStringBuilder As StringBuilder, ByVal str As String)
        SyncLock vStringBuilder
            vStringBuilder.AppendLine(str)
        End SyncLock
    End Sub

    Private Sub AiReceive()
        Try
            Do
                Dim vContext = m_vHttpListenerAi.GetContext()
                Dim vStream As Stream = vContext.Request.InputStream
                If vContext.Request.Headers("Content-Encoding") = "gzip" Then vStream = New GZipStream(vStream, CompressionMode.Decompress)
                Dim str = New StreamReader(vStream).ReadToEnd()
                SyncLock m_vListAi
                    m_vListAi.Add(str)
                End SyncLock
                ' Closing the response answers the channel with an empty body.
                vContext.Response.Close()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>One request (GET when strBody is Nothing): the answer and its body's bytes as sent.</summary>
    Public Function Send(ByVal strPath As String, ByVal strBody As String) As Tuple(Of HttpWebResponse, Byte())
        ' A new request without a cookie container, so no session carries over between calls.
        Dim vHttpWebRequest = DirectCast(WebRequest.Create(m_strUrl & strPath), HttpWebRequest)
        vHttpWebRequest.Timeout = 60000
        ' Nothing means GET; an empty string still posts an empty body.
        If strBody IsNot Nothing Then
            vHttpWebRequest.Method = "POST"
            vHttpWebRequest.ContentType = "text/xml;charset=utf-8"
            Dim aByte = Encoding.UTF8.GetBytes(strBody)
            Using vStream = vHttpWebRequest.GetRequestStream()
                vStream.Write(aByte, 0, aByte.Length)
            End Using
        End If
        ' GetResponse throws WebException for error statuses, so callers get only successful
        ' answers.
        Dim vHttpWebResponse = DirectCast(vHttpWebRequest.GetResponse(), HttpWebResponse)
        Using vStream = vHttpWebResponse.GetResponseStream(), vMemoryStream As New MemoryStream()
            vStream.CopyTo(vMemoryStream)
            ' The body is copied before Close; status and headers stay readable on the returned
            ' response.
            vHttpWebResponse.Close()
            Return Tuple.Create(vHttpWebResponse, vMemoryStream.ToArray())
        End Using
    End Function

    ''' <summary>A request document of the example service.</summary>
    Public Shared Function Req(ByVal strFunc As String, ByVal strParam As String, Optional ByVal strVer As String = "1.0", Optional ByVal strNs As String = NS) As String
        ' id is always 7; strParam is inserted as raw XML, e.g. Req("fEcho", "<a>1</a>") gives
        ' <param><a>1</a></param>.
        Return String.Format("<?xml version=""1.0"" encoding=""utf-8""?><req xmlns=""{0}"" version=""{1}"" id=""7"" func=""{2}""><header host=""t""/><param>{3}</param></req>", strNs, strVer, strFunc, strParam)
    End Function

    ''' <summary>The text of a file the host's process may still be writing.</summary>
    Public Shared Function gRead(ByVal strFile As String) As String
        ' Sharing ReadWrite and Delete lets the open succeed while the server still writes the
        ' file.
        Using vStreamReader As New StreamReader(New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return vStreamReader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Errors are swallowed per process so the remaining processes, the listener and the folder are
    ''' still handled.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each vProcess In m_vListProcess
            Try
                If Not vProcess.HasExited Then vProcess.Kill()
                vProcess.WaitForExit(10000)
            Catch ex As Exception
            End Try
        Next
        m_vHttpListenerAi.Close()
        Try
            ' A failed delete leaves the folder behind instead of failing the test.
            Directory.Delete(m_strDir, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
