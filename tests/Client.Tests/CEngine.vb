Imports System.Reflection

''' <summary>
''' The engine as the README starts it (two processes, -type g and -type s) from a copy of its
''' folder: the global server keeps 10219 (002's CConnGlob calls it), the session server and the
''' dispatcher move to free ports; the servers get their TLS certificate made here (openssl)
''' and trusted in Mono's user store for the run. fnConfig is set in a registry under the copy
''' (MONO_REGISTRY_PATH). Then, as the README says, the session server's port is put into
''' CConnSess's shared port by reflection (fTcpPortGet cannot give it under Mono).
''' </summary>
Public Class CEngine
    Implements IDisposable

    Public Const NS As String = "http://www.mitetia.com/pki/identity/pi2/"
    Public ReadOnly m_vCEngineDir As New CEngineDir
    Public ReadOnly m_strDir As String = m_vCEngineDir.m_strDir
    Public ReadOnly m_strPfx As String = Path.Combine(m_strDir, "engine.pfx")
    Public m_iPortSess, m_iPortDisp As Integer
    ''' <summary>CConnSess's shared port of the session server</summary>
    Public Shared ReadOnly m_gvFieldTcpPort As FieldInfo = GetType(connMsg).Assembly.GetType("mitetia.webSocket.client.CConnSess").GetField("m_gTcpPort", BindingFlags.NonPublic Or BindingFlags.Static)
    Private m_strTrust As String

    Public Shared Function gReq(strNs As String, strFunc As String, strParam As String) As String
        Return String.Format("<req xmlns=""{0}{1}"" version=""0.1"" id=""1"" func=""{2}"" dt=""{3:yyyy-MM-ddTHH:mm:ssZ}""><header host=""t""/><param>{4}</param></req>",
                             NS, strNs, strFunc, DateTime.UtcNow, strParam)
    End Function

    Private Function fRun(strFile As String, strArgs As String) As String
        Dim vInfo As New ProcessStartInfo(strFile, strArgs) With {.WorkingDirectory = m_strDir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(vInfo)
            Dim str = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            Assert.True(p.WaitForExit(30000) AndAlso p.ExitCode = 0, strFile & " " & strArgs & ": " & str)
            Return str.Trim()
        End Using
    End Function

    Public Sub New()
        ' the certificate for 127.0.0.1 (-legacy: Mono reads no AES/PBKDF2 pfx), trusted where btls looks
        fRun("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout engine.key -out engine.pem -days 2 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1")
        fRun("openssl", "pkcs12 -export -legacy -out engine.pfx -inkey engine.key -in engine.pem -passout pass:t")
        Dim strTrustDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust")
        Directory.CreateDirectory(strTrustDir)
        Dim strHash = fRun("openssl", "x509 -hash -noout -in engine.pem"), i = 0
        Do While File.Exists(Path.Combine(strTrustDir, strHash & "." & i))
            i += 1
        Loop
        m_strTrust = Path.Combine(strTrustDir, strHash & "." & i)
        File.Copy(Path.Combine(m_strDir, "engine.pem"), m_strTrust)

        Dim vXmlDocument As New XmlDocument
        vXmlDocument.Load(m_vCEngineDir.fnConfig)
        Dim strPortDisp As String = Nothing
        For Each e As XmlElement In vXmlDocument.SelectNodes("//superSocket/servers/server")
            If e.GetAttribute("serverType").Contains("dispatcher") Then strPortDisp = e.GetAttribute("port")
            If e.GetAttribute("type") = "session" Then
                m_iPortSess = gPortFree()
                e.SetAttribute("port", m_iPortSess.ToString())
            End If
            For Each c As XmlElement In e.SelectNodes("certificate")
                c.SetAttribute("filePath", m_strPfx)
                c.SetAttribute("password", "t")
            Next
        Next
        m_iPortDisp = gPortFree()
        m_vCEngineDir.configEdit(Function(str) vXmlDocument.OuterXml.Replace(strPortDisp, m_iPortDisp.ToString()).Replace("%ENV_HOME%/mitetia/", m_strDir & "/"))

        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(m_strDir, "registry"))
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\mitetia\middleware\server\webSocket", "fnConfig", m_vCEngineDir.fnConfig)

        m_vCEngineDir.fStart("g")
        m_vCEngineDir.fStart("s")
        ' for the run only: the session server's port into CConnSess's shared port
        m_gvFieldTcpPort.SetValue(Nothing, m_iPortSess)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CConn.gTerm()
        If m_strTrust IsNot Nothing Then File.Delete(m_strTrust)
        m_vCEngineDir.Dispose()
    End Sub
End Class

<CollectionDefinition("engine")>
Public Class CEngineCollection
    Implements ICollectionFixture(Of CEngine)
End Class
