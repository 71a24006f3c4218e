Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Win32
Imports mitetia.middleware.client.layer1
Imports mitetia.middleware.client.layer1.l1

''' <summary>
''' The run's machine: under Mono the registry, the shared store and the certificate store are kept
''' in a temp folder (MONO_REGISTRY_PATH, XDG_DATA_HOME, XDG_CONFIG_HOME, inherited by the second
''' process); the identity provider stand-in on a free port, named by the AuthProxy registry values;
''' a certificate CN=alice (the stand-in's user) in the user's personal store.
''' </summary>
Public Class CLayer1Fixture
    Implements IDisposable

    ''' <summary>
    ''' Layer 1 reads the identity provider addresses from this key; because the constructor sets
    ''' MONO_REGISTRY_PATH first, under Mono the key lives in the temp folder.
    ''' </summary>
    Public Const STR_KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Mitetia\Middleware\Server\Engine\AuthProxy"
    ''' <summary>
    ''' The fixture saves the oSo value under this key before the tests and restores or deletes it
    ''' in Dispose.
    ''' </summary>
    Public Const STR_KEY_OSO As String = "HKEY_CURRENT_USER\SOFTWARE\Mitetia\pki\identity\pi2\sc\mwNew"
    ''' <summary>
    ''' Folder of the test assembly; wsSc2Ip.exe, its XML and Layer1Probe.exe are started from here.
    ''' </summary>
    Public Shared ReadOnly m_gstrBin As String = Path.GetDirectoryName(New Uri(GetType(CLayer1Fixture).Assembly.CodeBase).LocalPath)
    ''' <summary>
    ''' A unique folder for each fixture; it holds the registry, data and config trees and is
    ''' deleted in Dispose.
    ''' </summary>
    Public ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "l1test_" & Guid.NewGuid().ToString("N"))
    Public m_iPort As Integer
    Public m_vX509Certificate2 As X509Certificate2
    Private m_vProcessIp As Process
    Private m_vObjectOsoPrev As Object

    Public Sub New()
        ' The three variables must be set before any Registry or X509Store call so those land
        ' under the temp folder; child processes started later inherit them.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(m_strDir, "reg"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(m_strDir, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(m_strDir, "config"))
        m_iPort = gPortFree()

        Registry.SetValue(STR_KEY, "IP_Url", String.Format("http://127.0.0.1:{0}/ip/ws.aspx", m_iPort))
        Registry.SetValue(STR_KEY, "IP_Url_ClientAuth", String.Format("http://127.0.0.1:{0}/ip/frmHello.aspx", m_iPort))
        ' Nothing here means no value existed, and Dispose then deletes the value instead of
        ' writing it back.
        m_vObjectOsoPrev = Registry.GetValue(STR_KEY_OSO, "oSo", Nothing)

        m_vProcessIp = gStart("wsSc2Ip.exe", String.Format("{0} ""{1}""", m_iPort, Path.Combine(m_gstrBin, "wsSc2Ip.xml")), m_gstrBin)
        Dim vTask = m_vProcessIp.StandardOutput.ReadLineAsync()
        ' Waits up to 30 seconds for the first output line to start with "listening"; the "" &
        ' prefix turns a Nothing line at end of stream into an empty string, so StartsWith does
        ' not throw.
        If Not vTask.Wait(30000) OrElse Not ("" & vTask.Result).StartsWith("listening") Then Throw New Exception("wsSc2Ip did not start")

        ' A self-signed 1024-bit RSA certificate is built with BouncyCastle: issuer and subject
        ' are the same name.
        Dim vRsaKeyPairGenerator As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        vRsaKeyPairGenerator.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 1024))
        Dim vKeyPair = vRsaKeyPairGenerator.GenerateKeyPair()
        Dim vX509Name As New Org.BouncyCastle.Asn1.X509.X509Name("CN=alice, O=layer1 test")
        Dim vGen As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        ' The current tick count gives the certificate a new serial number on each run.
        vGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.UtcNow.Ticks))
        vGen.SetIssuerDN(vX509Name)
        vGen.SetSubjectDN(vX509Name)
        ' A validity window of one day on either side of the current time keeps the certificate
        ' valid throughout the run.
        vGen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        vGen.SetNotAfter(DateTime.UtcNow.AddDays(1))
        vGen.SetPublicKey(vKeyPair.Public)
        ' Only the DER encoding goes into X509Certificate2, so the stored certificate has no
        ' private key attached.
        m_vX509Certificate2 = New X509Certificate2(vGen.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", vKeyPair.Private)).GetEncoded())
        ' Adding it to the current user's personal store lets layer 1 list it by thumbprint.
        storeDo(Sub(v) v.Add(m_vX509Certificate2))
    End Sub

    ''' <summary>
    ''' Opens the personal store read-write for a single action and closes it afterwards.
    ''' </summary>
    Private Shared Sub storeDo(ByVal vAction As Action(Of X509Store))
        Dim vX509Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        vX509Store.Open(OpenFlags.ReadWrite)
        vAction(vX509Store)
        vX509Store.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            m_vProcessIp.Kill()
            m_vProcessIp.WaitForExit(10000)
        Catch
        End Try
        ' Removes the same certificate object the constructor added.
        storeDo(Sub(v) v.Remove(m_vX509Certificate2))
        If m_vObjectOsoPrev IsNot Nothing Then
            Registry.SetValue(STR_KEY_OSO, "oSo", m_vObjectOsoPrev)
        Else
            ' False makes DeleteValue quiet when the value is already gone.
            Using vRegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Mitetia\pki\identity\pi2\sc\mwNew", True)
                If vRegistryKey IsNot Nothing Then vRegistryKey.DeleteValue("oSo", False)
            End Using
        End If
        ' A failed delete of the temp folder does not fail the run.
        Try
            Directory.Delete(m_strDir, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Layer 1 as its callers use it: an XML req to New CMain().exchange, answered with a res
''' document; the wsIdp state shared with a second process (Layer1Probe, the same call from stdin).
''' </summary>
Public Class Layer1Tests
    Implements IClassFixture(Of CLayer1Fixture)

    ''' <summary>
    ''' Each service name is appended to this base to form the request and answer namespace.
    ''' </summary>
    Private Const STR_NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/"
    Private ReadOnly m_vCLayer1Fixture As CLayer1Fixture
    ''' <summary>
    ''' Each load call replaces this manager, so sel, descr and ok always resolve "a" against the
    ''' last loaded document.
    ''' </summary>
    Private m_vXmlNamespaceManager As XmlNamespaceManager

    Public Sub New(ByVal vCLayer1Fixture As CLayer1Fixture)
        m_vCLayer1Fixture = vCLayer1Fixture
    End Sub

    ''' <summary>
    ''' The version is 0.1 for wsCredentialSc2Local and 1.0 for every other service; id 9 is checked
    ''' in the first test; with bOtherProcess the request goes through Layer1Probe instead of this
    ''' process.
    ''' </summary>
    Private Function exch(ByVal strSrv As String, ByVal strFunc As String, ByVal strParam As String, Optional ByVal bOtherProcess As Boolean = False) As XmlElement
        Dim strReq = String.Format("<req xmlns=""{0}{1}"" version=""{2}"" id=""9"" func=""{3}""><header host=""test""/><param>{4}</param></req>",
                                   STR_NS, strSrv, If(strSrv = "wsCredentialSc2Local", "0.1", "1.0"), strFunc, strParam)
        Return load(If(bOtherProcess, exchOther(strReq), New CMain().exchange(strReq)))
    End Function

    ''' <summary>
    ''' Reading stdout starts before stdin is written, so a large reply cannot block both sides;
    ''' closing stdin ends the probe's ReadToEnd, and after 60 seconds the probe is killed and
    ''' Result holds whatever it printed.
    ''' </summary>
    Private Shared Function exchOther(ByVal strReq As String) As String
        Using vProcess = gStart("Layer1Probe.exe", "", CLayer1Fixture.m_gstrBin)
            Dim vTask = vProcess.StandardOutput.ReadToEndAsync()
            vProcess.StandardInput.Write(strReq)
            vProcess.StandardInput.Close()
            If Not vProcess.WaitForExit(60000) Then vProcess.Kill()
            Return vTask.Result
        End Using
    End Function

    ''' <summary>
    ''' Prefix "a" is bound to the root's own namespace, so the same relative paths work for every
    ''' service.
    ''' </summary>
    Private Function load(ByVal strRes As String) As XmlElement
        Dim vXmlDocument As New XmlDocument()
        vXmlDocument.LoadXml(strRes)
        m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDocument.NameTable)
        m_vXmlNamespaceManager.AddNamespace("a", vXmlDocument.DocumentElement.NamespaceURI)
        Return vXmlDocument.DocumentElement
    End Function

    ''' <summary>
    ''' Returns Nothing when the path matches no node, so Assert.Equal can also check for absent
    ''' values.
    ''' </summary>
    Private Function sel(ByVal vXmlElement As XmlElement, ByVal strPath As String) As String
        Dim vXmlNode = vXmlElement.SelectSingleNode(strPath, m_vXmlNamespaceManager)
        Return If(vXmlNode Is Nothing, Nothing, vXmlNode.InnerText)
    End Function

    Private Function descr(ByVal vXmlElement As XmlElement) As String
        Return sel(vXmlElement, "a:errors/a:error/a:descr")
    End Function

    ''' <summary>
    ''' The whole answer is the failure message, so a failing check shows the errors element.
    ''' </summary>
    Private Sub ok(ByVal vXmlElement As XmlElement)
        Assert.True(vXmlElement.SelectSingleNode("a:errors", m_vXmlNamespaceManager) Is Nothing, vXmlElement.OuterXml)
    End Sub

    <Fact>
    Public Sub WsIntAndWsMisc_AnswerVersionTestFileAndLocalHttp()
        Dim v = exch("wsInt", "fVer", "")
        Assert.Equal(STR_NS & "wsInt", v.NamespaceURI)
        Assert.Equal({"fVer", "9"}, {v.GetAttribute("func"), v.GetAttribute("id")})
        Assert.Equal(GetType(CMain).Assembly.GetName().Version.ToString(), sel(v, "a:param/a:info/@ver"))
        ' The version must equal the assembly's version and also the fixed value 1.0.0.0.
        Assert.Equal("1.0.0.0", sel(v, "a:param/a:info/@ver"))

        ' fTest answers the file the code names (under Mono a path below the current folder)
        Directory.CreateDirectory("c:/download/a")
        ' The path is written as the service names it; on Windows this is a drive path, on Mono a
        ' relative one.
        File.WriteAllText("c:/download/a/a.xml", "<x>1</x>")
        Try
            v = exch("wsInt", "fTest", "")
            Assert.Equal("1", sel(v, "a:param/a:a/a:x"))
        Finally
            File.Delete("c:/download/a/a.xml")
            ' Under Mono none of the three paths is rooted, so they are removed innermost first;
            ' on Windows "c:/download/a" is rooted and the loop exits at once.
            For Each strDir In {"c:/download/a", "c:/download", "c:"}
                If Path.IsPathRooted(strDir) Then Exit For
                Directory.Delete(strDir)
            Next
        End Try

        v = exch("wsMisc", "fHttp", String.Format("<info url=""http://127.0.0.1:{0}/ip/frmHello.aspx""/><data/>", m_vCLayer1Fixture.m_iPort))
        ok(v)
        Assert.Equal("hello", sel(v, "a:param/a:data/a:html/a:body"))
    End Sub

    <Fact>
    Public Sub UnknownNamespaceFunctionVersionOrBadXml_AnswerTheErrorsDocument()
        Dim v = exch("wsNone", "fVer", "")
        Assert.Equal("unknown namespace " & STR_NS & "wsNone", descr(v))
        v = exch("wsInt", "fNone", "")
        Assert.Equal({"fNone", "unknown function"}, {v.GetAttribute("func"), descr(v)})
        ' The request is written by hand because exch only sends versions 0.1 and 1.0.
        v = load(New CMain().exchange("<req xmlns=""" & STR_NS & "wsInt"" version=""2.0"" id=""1"" func=""fVer""><header host=""t""/><param/></req>"))
        Assert.Equal({"err.xml.valid.version", "bad version"}, {sel(v, "a:errors/a:error/a:objectName"), descr(v)})
        ' A truncated document still gets an errors reply instead of an exception.
        v = load(New CMain().exchange("<req"))
        Assert.Equal("err.xml.syntax", sel(v, "a:errors/a:error/a:objectName"))
    End Sub

    <Fact>
    Public Sub WsCredentialSc2Local_ForwardsApduCommandsToTheCardMiddleware()
        Dim v = exch("wsCredentialSc2Local", "fBeidApdu", "<cmds><cmd>0084000008</cmd></cmds>")
        ok(v)
        ' The check expects sixteen hex digits followed by the status 9000.
        Assert.Matches("^[0-9A-F]{16}9000$", sel(v, "a:param/a:cmds/a:cmd/@res"))
    End Sub

    <Fact>
    Public Sub WsIdp_FormSignIn_ServesTheIdentityProvider_SharedWithAnotherProcess_UntilLogout()
        ' Before any sign-in, the list starts with FORM and includes the store certificate under
        ' its thumbprint.
        Dim v = exch("wsIdp", "fCredentialsGet", "")
        ok(v)
        Assert.Equal("FORM", sel(v, "a:param/a:credentials/a:credential[1]/@authClsInst"))
        Assert.Equal("alice", sel(v, String.Format("a:param/a:credentials/a:credential[@id='{0}']/@descr", m_vCLayer1Fixture.m_vX509Certificate2.Thumbprint)))

        ' The FORM sign-in made here is the state every later call in this test relies on.
        ok(exch("wsIdp", "fCredentialSet", "<credential authClsInst=""FORM"" id=""alice"" extra=""alice-pw""/>"))
        v = exch("wsIdp", "fCredentialGet", "")
        Assert.Equal({"FORM", "alice"}, {sel(v, "a:param/a:credential/@authClsInst"), sel(v, "a:param/a:credential/@id")})
        v = exch("wsIdp", "fOfficesSubOfficeGet", "")
        Assert.Equal("alice[P200]", sel(v, "a:param/a:offices/a:office[@name='OF2']/a:suboffices/a:suboffice[@name='SO3']/a:usrs/a:usr/@name"))
        v = exch("wsIdp", "fCurrentOfficeSubOfficeUserGet", "")
        Assert.Equal({"OF1", "SO1", "alice"}, {sel(v, "a:param/a:info/@office"), sel(v, "a:param/a:info/@subOffice"), sel(v, "a:param/a:info/@user")})

        ' Mapping to OF2/SO3 changes the current office; a pair outside the signed-in context is
        ' then refused.
        ok(exch("wsIdp", "fApicomMapPid", "<info office=""OF2"" subOffice=""SO3"" user=""alice""/>"))
        v = exch("wsIdp", "fCurrentOfficeSubOfficeUserGet", "")
        Assert.Equal({"OF2", "SO3"}, {sel(v, "a:param/a:info/@office"), sel(v, "a:param/a:info/@subOffice")})
        Assert.Equal("o/so not compatible with the current auth context", descr(exch("wsIdp", "fApicomMapPid", "<info office=""OF1"" subOffice=""SO9"" user=""alice""/>")))

        v = exch("wsIdp", "fSpUrlGet", "<info sp=""portal""/>")
        Assert.Equal("http://127.0.0.1/portal/login.aspx", sel(v, "a:param/a:info/@url"))
        v = exch("wsIdp", "fTicketGet", "<info office=""OF1"" subOffice=""SO2"" sp=""portal""/>")
        ok(v)
        ' The param's text is itself a document; loading it rebinds "a" to its root namespace, and
        ' "s" is added for the assertion elements.
        Dim vXmlElementTicket = load(sel(v, "a:param"))
        m_vXmlNamespaceManager.AddNamespace("s", "urn:oasis:names:tc:SAML:2.0:assertion")
        Assert.Equal("Response", vXmlElementTicket.LocalName)
        Assert.Equal({"alice[P101]", "portal"}, {sel(vXmlElementTicket, "s:Assertion/s:Subject/s:NameID"), sel(vXmlElementTicket, "s:Assertion/s:Conditions/s:AudienceRestriction/s:Audience")})

        ' The probe process sees the same sign-in, so the wsIdp state is stored outside this
        ' process.
        v = exch("wsIdp", "fCredentialGet", "", True)
        Assert.Equal({"FORM", "alice"}, {sel(v, "a:param/a:credential/@authClsInst"), sel(v, "a:param/a:credential/@id")})

        ' After logout neither this process nor the probe is signed in.
        ok(exch("wsIdp", "fLogout", ""))
        Assert.StartsWith("not authenticated", descr(exch("wsIdp", "fCredentialGet", "")))
        Assert.StartsWith("not authenticated", descr(exch("wsIdp", "fCredentialGet", "", True)))
    End Sub

    <Fact>
    Public Sub WsIdp_PkiCredential_SignsInWithTheCertificateOfTheStore()
        Dim strThumb = m_vCLayer1Fixture.m_vX509Certificate2.Thumbprint
        ' without the client-auth address the sign-in stops at its own check
        Dim strHello = Registry.GetValue(CLayer1Fixture.STR_KEY, "IP_Url_ClientAuth", "")
        Registry.SetValue(CLayer1Fixture.STR_KEY, "IP_Url_ClientAuth", "")
        Try
            Assert.Equal("some ip EPs are empty", descr(exch("wsIdp", "fCredentialSet", String.Format("<credential authClsInst=""PKI[pi2/p12.can]"" id=""{0}""/>", strThumb))))
        Finally
            Registry.SetValue(CLayer1Fixture.STR_KEY, "IP_Url_ClientAuth", strHello)
        End Try
        ok(exch("wsIdp", "fCredentialSet", String.Format("<credential authClsInst=""PKI[pi2/p12.can]"" id=""{0}""/>", strThumb)))
        Dim v = exch("wsIdp", "fCredentialGet", "")
        Assert.Equal({"PKI[pi2/p12.can]", strThumb, "alice"}, {sel(v, "a:param/a:credential/@authClsInst"), sel(v, "a:param/a:credential/@id"), sel(v, "a:param/a:credential/@descr")})
        ok(exch("wsIdp", "fLogout", ""))
    End Sub

    <Fact>
    Public Sub WsIdp_WrongPasswordOrUnknownCredential_IsRefusedAndSignsNobodyIn()
        ' A wrong password and an unknown authClsInst are both refused, and the calls after them
        ' find nobody signed in.
        Assert.Contains("authentication failed", descr(exch("wsIdp", "fCredentialSet", "<credential authClsInst=""FORM"" id=""alice"" extra=""wrong""/>")))
        Assert.Equal("unknown authClsInst", descr(exch("wsIdp", "fCredentialSet", "<credential authClsInst=""OTP"" id=""alice""/>")))
        Assert.StartsWith("not authenticated", descr(exch("wsIdp", "fCredentialGet", "")))
        Assert.StartsWith("not authenticated", descr(exch("wsIdp", "fTicketGet", "<info office=""OF1"" subOffice=""SO1"" sp=""portal""/>")))
    End Sub

    ' J19: an element's markup without its default namespace: a self-closing element has no inner
    ' markup, and one without a default namespace comes back as it is
    <Fact>
    Public Sub XmlElemGetWithnoDefaultNs_EmptyElementAndNoDefaultNamespace()
        Dim vXmlDocument As New XmlDocument()
        vXmlDocument.LoadXml("<a x=""1""/>")
        ' True asks for the inner markup, which a self-closing element does not have.
        Assert.Equal("", CWs.XmlElemGetWithnoDefaultNs(vXmlDocument.DocumentElement, True))
        Assert.Equal("<a x=""1"" />", CWs.XmlElemGetWithnoDefaultNs(vXmlDocument.DocumentElement, False))
    End Sub

    <Fact>
    Public Sub Store_LockedByOneProcess_HoldsOffTheOther()
        ' Another thread holds the shared store lock for 4 seconds; the 300 ms sleep lets it take
        ' the lock before the probe starts.
        Dim vTask = Task.Run(Sub() CGlobal.m_gCGlobal.lock(Sub() Thread.Sleep(4000)))
        Thread.Sleep(300)
        Dim vStopwatch = Stopwatch.StartNew()
        ' The probe's call must wait for the lock, so at least 3500 ms passes before its answer
        ' arrives.
        Assert.StartsWith("not authenticated", descr(exch("wsIdp", "fCredentialGet", "", True)))
        Assert.True(vStopwatch.ElapsedMilliseconds >= 3500, vStopwatch.ElapsedMilliseconds.ToString())
        ' The lock holder must also finish within 10 seconds.
        Assert.True(vTask.Wait(10000))
    End Sub
End Class
