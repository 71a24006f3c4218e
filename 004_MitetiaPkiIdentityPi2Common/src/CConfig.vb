Imports System.Xml
Imports System.Web
Imports Mitetia.Logging
Imports System.IO
Imports System.Linq
':::CConfig:::

Public Class CConfig

    ''' <summary>
    ''' Dir where config files will be cached
    ''' </summary>
    Public Shared m_gstrCacheConfigDir As String

    ''' <summary>
    ''' X509Certificate2 will be used as client certificate for web-socket connection.
    ''' </summary>
    Public Shared m_gvX509Certificate2 As System.Security.Cryptography.X509Certificates.X509Certificate2

    ''' <summary>
    ''' Read configuration file from cache dir.
    ''' </summary>
    ''' <param name="strFn">Configuration file name.</param>
    ''' <returns>Configuration file is defined by parameter, null if error occured.</returns>
    Public Shared Function gCacheRead(ByVal strFn As String) As XmlElement

        ' An unset (Nothing) or empty cache dir compares equal to "" in VB, so reading is off
        ' until gLoadMain sets the dir.
        If (m_gstrCacheConfigDir = "") Then
            Return Nothing
        End If

        Dim xmlElement As XmlElement = Nothing
        Try
            ' strFn is relative to the cache dir. A missing file throws and is handled by the
            ' Catch below.
            Dim strXml As String = File.ReadAllText(String.Format("{0}\{1}", m_gstrCacheConfigDir, strFn))
            bfLogging.Write("CConfig::gCacheRead", "", "OK read")
            ' An empty cached file counts as no cache.
            If (strXml = "") Then Return Nothing
            Dim xmlDocument As New XmlDocument()
            xmlDocument.LoadXml(strXml)
            xmlElement = xmlDocument.DocumentElement
        Catch ex As Exception
            ' Any failure, such as a missing file or bad XML, is logged and gives Nothing.
            ' This method never throws.
            bfLogging.Write("CConfig::gCacheRead", "{e}", String.Format("fn={0} e={1} stack=[{2}]", strFn, ex.Message, ex.StackTrace))
        End Try

        Return xmlElement
    End Function

    ''' <summary>
    ''' Write config file into cache dir.
    ''' </summary>
    ''' <param name="strFn">Configuration file name.</param>
    ''' <param name="strXml">Configuration file content.</param>
    Public Shared Sub gCacheWrite(ByVal strFn As String, ByVal strXml As String)

        If (m_gstrCacheConfigDir = "") Then Exit Sub

        Dim strDir As String = ""
        Try
            ' Builds the subdirectory part of strFn, e.g. "cfg/sub/x.xml" gives strDir
            ' "\cfg\sub". CreateDirectory then makes "<cacheDir>\cfg\sub" before the write.
            Dim str As String = strFn.Replace("/", "\")
            Dim n As Integer = str.LastIndexOf("\")
            If (n >= 0) Then strDir = String.Format("\{0}", str.Substring(0, n))

            Directory.CreateDirectory(String.Format("{0}{1}", m_gstrCacheConfigDir, strDir))
            File.WriteAllText(String.Format("{0}\{1}", m_gstrCacheConfigDir, strFn), strXml)
            bfLogging.Write("CConfig::gCacheWrite", "", "OK written")
        Catch ex As Exception
            ' Write failures are only logged, so a failed cache write never fails the download
            ' that called it.
            bfLogging.Write("CConfig::gCacheWrite", "{e}", String.Format("fn={0} e={1} stack=[{2}]", strFn, ex.Message, ex.StackTrace))
        End Try

    End Sub

    ''' <summary>
    ''' Download configuration file by given name.
    ''' If download will fail, function tries to find config file in cache.
    ''' </summary>
    ''' <param name="strName">Downloaded file will be named 'config&lt;name&gt;.xml.</param>
    ''' <param name="strFn">Full name of downloaded file.</param>
    ''' <returns>The XmlElement of downloaded file or null if download failed.</returns>
    Public Shared Function gDownload(ByVal strName As String, ByVal strFn As String) As XmlElement
        bfLogging.Write("CConfig::gDownload", "", String.Format("B name={0} fn={1}", strName, strFn))

        ' The cache name carries the application id so several applications can share one
        ' cache dir, e.g. "cfg/x.xml" with id "/LM/W3SVC/1/ROOT" gives
        ' "cfg\x__LM_W3SVC_1_ROOT.xml".
        Dim strCacheFn As String = String.Format("{0}\{1}_{2}{3}",
                   IO.Path.GetDirectoryName(strFn), IO.Path.GetFileNameWithoutExtension(strFn), HttpRuntime.AppDomainAppId.Replace("/", "_"), IO.Path.GetExtension(strFn))
        Dim xmlElement As XmlElement = Nothing

        Try
            Dim http As New CHttp()
            http.m_dwToMsec = 30000
            If Not (m_gvX509Certificate2 Is Nothing) Then
                http.m_vX509Certificate = m_gvX509Certificate2
            End If

            ' m_gstrUrl is set by gLoadMain, so gLoadMain must run before any remote download.
            Dim strXml As String = http.Exchange("", String.Format("{0}/{1}", m_gstrUrl, strFn))

            Dim xmlDocument As New XmlDocument()
            ' The text is parsed before it is cached, so only well-formed XML reaches the
            ' cache.
            xmlDocument.LoadXml(strXml)
            bfLogging.Write("CConfig::gLoad", "", "OK downloaded")
            xmlElement = xmlDocument.DocumentElement
            CConfig.gCacheWrite(strCacheFn, strXml)
        Catch ex As Exception
            bfLogging.Write("CConfig::gLoad", "{e}", String.Format("e={0} stack=[{1}]", ex.Message, ex.StackTrace))
            ' Any download or parse error falls back to the cached copy. The result is Nothing
            ' if that also fails.
            GoTo l_Cache_Read
        End Try
        GoTo l_End
l_Cache_Read:
        xmlElement = CConfig.gCacheRead(strCacheFn)
        If (xmlElement Is Nothing) Then
            bfLogging.Write("CConfig::gDownload", "{e}", String.Format("no config could be read from cache [{0}]", m_gstrCacheConfigDir))
        End If
l_End:
        bfLogging.Write("CConfig::gDownload", "", "E")
        Return xmlElement
    End Function

    ''' <summary>
    ''' Read main configuration and set URL of repository.
    ''' If repository is not defined - return all.
    ''' </summary>
    ''' <returns>Main or all configuration.</returns>
    Public Shared Function gLoadMain() As XmlElement
        bfLogging.Write("CConfig::gLoadMain", "", "B")

        ' The "mitetia.web" section must exist, because the attribute reads below need a
        ' non-null element.
        Dim xmlElement As XmlElement = CType(System.Configuration.ConfigurationManager.GetSection("mitetia.web"), XmlElement)
        m_gstrUrl = xmlElement.GetAttribute("repo")

        ' Without a repo the local section itself is returned. No client certificate or cache
        ' dir is set, so caching stays off.
        If (m_gstrUrl = "") Then
        Else
            Dim strCert As String = xmlElement.GetAttribute("certClient")
            If Not (strCert = "") Then
                ' A path without ":" is taken as relative to the application root.
                If (strCert.IndexOf(":"c) = -1) Then strCert = String.Format("{0}{1}", HttpRuntime.AppDomainAppPath, strCert)
                m_gvX509Certificate2 = New System.Security.Cryptography.X509Certificates.X509Certificate2(strCert)
            End If

            m_gstrCacheConfigDir = xmlElement.GetAttribute("cacheConfigDir")
            If Not (m_gstrCacheConfigDir = "") Then
                If (m_gstrCacheConfigDir.IndexOf(":"c) = -1) Then m_gstrCacheConfigDir = String.Format("{0}{1}", HttpRuntime.AppDomainAppPath, m_gstrCacheConfigDir)
            End If
            ' The main config replaces the local section as the result. It is Nothing when
            ' both download and cache fail.
            xmlElement = CConfig.gDownload("main", "configMain.xml")
        End If

        bfLogging.Write("CConfig::gLoadMain", "", String.Format("E repo=[{0}] cacheConfigDir=[{1}]", m_gstrUrl, m_gstrCacheConfigDir))
        Return xmlElement
    End Function

    ''' <summary>
    ''' vo is used late-bound and must expose name and bRemote. Remote configs use the
    ''' download-with-cache path. Local files are loaded directly, and their errors propagate to
    ''' the caller.
    ''' </summary>
    Public Shared Function gInitConfigHandler(ByVal vo As Object, ByVal str As String) As XmlElement
        bfLogging.Write("CConfig::gInitConfigHandler", "", String.Format("B name={0} {1} loc={2}", vo.name, If(CBool(vo.bRemote), "http", "fs"), str))
        Dim xmlElement As XmlElement
        If vo.bRemote Then
            xmlElement = CConfig.gDownload(vo.name, str)
        Else
            Dim xmlDocument As New XmlDocument()
            If (str.IndexOf(":"c) = -1) Then str = String.Format("{0}{1}", HttpRuntime.AppDomainAppPath, str)
            bfLogging.Write("CConfig::gInitConfigHandler", "", String.Format("load local B {0}", str))
            xmlDocument.Load(str)
            bfLogging.Write("CConfig::gInitConfigHandler", "", String.Format("load local E {0}", str))
            xmlElement = xmlDocument.DocumentElement
        End If
        bfLogging.Write("CConfig::gInitConfigHandler", "", "E")
        Return xmlElement
    End Function

    ''' <summary>
    ''' Repository base URL, set only by gLoadMain.
    ''' </summary>
    Public Shared m_gstrUrl As String
End Class
