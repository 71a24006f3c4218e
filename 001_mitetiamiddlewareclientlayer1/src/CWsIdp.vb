Imports System.Xml
Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Pki.Identity.Pi2.Common.Win32.Capi
Imports mitetia.middleware.client.layer1.l1
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32

Partial Friend Class CWsIdp
    Inherits l1.CWsSrv

    ''' <summary>
    ''' Set by logout, spUrlGet and ticketGet just before their remote calls. A later "not
    ''' authenticated" failure then clears the shared authentication context in Process.
    ''' </summary>
    Friend m_bAuthClean As Boolean
    ''' <summary>
    ''' Taken from m_vObject at the start of Process. It tags log lines and is the caller id passed
    ''' to url() in urlRefresh.
    ''' </summary>
    Friend m_strGuid As String

    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs, strBinding)

        m_strName = "wsIdp"
        m_strVer = "1.0"
        m_strErrSrcDefault = "WS_IDP (" & System.Environment.MachineName & ")"
    End Sub

    ''' <summary>
    ''' Dispatches on the request's func attribute. Every exception is rethrown so the base class
    ''' can turn it into an error entry in the response.
    ''' </summary>
    Protected Overrides Sub Process()
        m_strGuid = CType(m_vObject, String)

        Try
            Select Case m_strFunc
                Case "fApicomMapPid"
                    apicomMapPid()

                Case "fCredentialGet"
                    credentialGet()
                Case "fCredentialSet"
                    credentialSet()

                Case "fCredentialsGet"
                    credentialsGet()

                Case "fCurrentOfficeSubOfficeUserGet"
                    currentOfficeSubOfficeUserGet()

                Case "fLogout"
                    logout()

                Case "fOfficesSubOfficeGet"
                    officesSubOfficeGet()

                Case "fSpUrlGet"
                    spUrlGet()
                Case "fTicketGet"
                    ticketGet()

                Case Else
                    Throw New Exception("unknown function")
            End Select
        Catch ex As Exception
            ' Only the exact message "not authenticated" clears the context, and only after
            ' m_bAuthClean is set. For example, a failure in fGet at the start of ticketGet comes
            ' before the flag is set, so the context stays intact.
            If ex.Message = "not authenticated" And m_bAuthClean Then CGlobal.authCtx.clean()

            ' Messages that begin with "not authenticated" are expected and are not logged. Every
            ' other failure is logged with the request guid before it is rethrown.
            If Not ex.Message.StartsWith("not authenticated") Then
                CGlobal.log.Write("CWsIdp::Process", "{e}", String.Format("EXCEPTION guid={0} {1}", m_strGuid, CMisc.gEx2Str(ex, 0)))
            End If
            Throw
        End Try
    End Sub

    '
    ' >>>>
    ' fIpMapPid: map o/so/user into a pid
    Public Sub apicomMapPid()
        m_vXmlElementIn = m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager)

        Dim strOffice As String = m_vXmlElementIn.GetAttribute("office")
        Dim strSubOffice As String = m_vXmlElementIn.GetAttribute("subOffice")
        Dim strUser As String = m_vXmlElementIn.GetAttribute("user")

        If strOffice = "" OrElse strSubOffice = "" OrElse strUser = "" Then
            Throw New Exception("invalid inputs")
        End If

        Dim vXmlDocument As XmlDocument = New XmlDocument()
        Dim strPid As String

        ' m_straOso holds the offices/suboffices/users XML from the current authentication data.
        vXmlDocument.LoadXml(CGlobal.authCtx.fGet(Me, False, False).m_straOso)

        ' Only the first usr under the matching office/suboffice pair is checked. If that usr does
        ' not belong to the requested user, the mapping fails even when a later usr would match.
        Dim vXmlElement As XmlElement = CType(vXmlDocument.SelectSingleNode(String.Format("//offices/office[@name='{0}']/suboffices/suboffice[@name='{1}']/usrs/usr[1]", strOffice, strSubOffice)), XmlElement)

        If vXmlElement Is Nothing Then Throw New Exception("o/so not compatible with the current auth context")

        strPid = vXmlElement.GetAttribute("name")
        ' The pid must be the user name followed directly by "[". For example, user "u1" accepts
        ' pid "u1[7]" but rejects "u1x[7]".
        If Not strPid.StartsWith(String.Format("{0}[", strUser)) Then
            Throw New Exception("o/so not compatible with the current auth context")
        End If

        ' Stored as office/suboffice/pid, for example "O/S/u1[7]". currentOfficeSubOfficeUserGet
        ' later cuts this back at the first "[".
        My.Computer.Registry.SetValue(CAuthCtx.STR_REG, "oSo", String.Format("{0}/{1}/{2}", strOffice, strSubOffice, strPid))
    End Sub
    ' <<<<
    ' fIpMapPid: map o/so/user into a pid
    '

    '
    ' >>>>
    ' fGet credential
    Public Sub credentialGet()
        Dim vCAuthPersist As CAuthPersist

        vCAuthPersist = CGlobal.authCtx.fGet(Me, False, False)

        m_vStringBuilderResParam.Append(String.Format("<credential  authClsInst=""{0}"" id=""{1}""
            descr=""{2}""/>", System.Security.SecurityElement.Escape(vCAuthPersist.m_strAuthType), System.Security.SecurityElement.Escape(vCAuthPersist.m_strAuthId), System.Security.SecurityElement.Escape(vCAuthPersist.m_strAuthDescr)))
    End Sub
    'fGet credential
    ' <<<<
    '

    '
    ' >>>>
    ' fSet credential
    Public Sub credentialSet()
        Dim strMachineId As String

        ' Asks the local COM component for the machine id. The result is read from m_vXmlElementX,
        ' and the id is formed as mid/sid.
        cltXexch("fMachineIdGet", "")
        strMachineId = String.Format("{0}/{1}", m_vXmlElementX.SelectSingleNode("//a:mid/text()", m_vXmlNamespaceManagerX).Value, m_vXmlElementX.SelectSingleNode("//a:sid/text()", m_vXmlNamespaceManagerX).Value)

        ' Must run before any use of m_vCWsCltSc2Ip, because it creates that client with the
        ' current IdP URL.
        urlRefresh()

        m_vXmlElementIn = m_vXmlElement.SelectSingleNode("a:credential", m_vXmlNamespaceManager)

        Dim strAuthClsInst As String = m_vXmlElementIn.GetAttribute("authClsInst")
        Dim strId As String = m_vXmlElementIn.GetAttribute("id")
        Dim strAuthDescr As String

        If strAuthClsInst = "" OrElse strId = "" Then
            Throw New Exception("invalid inputs")
        End If

        ' For FORM, id and extra go to form authentication. For PKI, id is the certificate
        ' thumbprint looked up in the current user's store.
        Select Case strAuthClsInst
            Case "FORM"
                Dim strExtra As String = m_vXmlElementIn.GetAttribute("extra")

                m_vCWsCltSc2Ip.fAuthForm(strId, strExtra, strMachineId)
                strAuthDescr = "Form Authentification"

            Case "PKI[pi2/p12.can]"
                ' Rejected in service mode because the certificate comes from the current user's
                ' store.
                If CGlobal.m_gCGlobal.m_bService Then
                    Throw New Exception("not supported in service mode")
                End If

                Dim vX509Certificate2 As X509Certificate2 = certGet(strId)
                Dim strName As String

                ' The certificate is attached to the client's HTTP object. An exchange with an
                ' empty body is made to the hello URL before fAuthPki is called.
                m_vCWsCltSc2Ip.m_vCHttp.m_vX509Certificate = vX509Certificate2
                m_vCWsCltSc2Ip.m_vCHttp.m_dwToMsec = 30 * 1000
                m_vCWsCltSc2Ip.m_vCHttp.Exchange("", CGlobal.authCtx.m_vCAuthPersist.m_strIpHelloUrl)

                strName = CCert.NameGet(vX509Certificate2.GetRawCertData(), True, Nothing, 2)
                m_vCWsCltSc2Ip.fAuthPki(strAuthClsInst, strName, strMachineId)
                strAuthDescr = vX509Certificate2.GetNameInfo(X509NameType.SimpleName, False)

            Case Else
                Throw New Exception("unknown authClsInst")
        End Select

        ' The new credential is stored only after authentication returns without an exception. Any
        ' failure leaves the context unchanged.
        CGlobal.authCtx.set(Me, strAuthClsInst, strId, strAuthDescr)
    End Sub
    ' fSet credential
    ' <<<<
    '

    '
    ' >>>>
    ' fGets credentials
    Public Sub credentialsGet()
        Dim iEnvId As Integer

        ' The environment code from urlRefresh (1, 2 or 4) selects which containers fEnumerate
        ' returns.
        iEnvId = urlRefresh()
        cltXexch("fEnumerate", String.Format("<env>{0}</env>", iEnvId))

        m_vStringBuilderResParam.Append("<credentials>")

        ' The form credential is always listed first, with an empty id.
        m_vStringBuilderResParam.Append("<credential authClsInst=""FORM"" id="""" descr=""Form Authentification""/>")

        Dim vXmlNodeList As XmlNodeList
        Dim vXmlElement As XmlElement
        Dim strH As String

        vXmlNodeList = m_vXmlElementX.SelectNodes("a:param/a:conts/a:cont", m_vXmlNamespaceManagerX)

        For Each vXmlElement In vXmlNodeList
            ' Only PKI[pi2/p12.can] containers are listed.
            If vXmlElement.GetAttribute("type") <> "PKI[pi2/p12.can]" Then Continue For

            ' Converts the base64 digest to uppercase hex without dashes, which is the thumbprint
            ' form. For example, bytes AB 01 give "AB-01" and then "AB01". If any thumbprint is
            ' missing from the store, certGet throws and the whole listing fails.
            strH = System.BitConverter.ToString(System.Convert.FromBase64String(vXmlElement.SelectSingleNode("a:digest/a:certh/text()", m_vXmlNamespaceManagerX).Value)).Replace("-", "")
            m_vStringBuilderResParam.Append(String.Format("<credential authClsInst=""PKI[pi2/p12.can]"" id=""{0}"" descr=""{1}"">", strH, certGet(strH).GetNameInfo(X509NameType.SimpleName, False)))

            m_vStringBuilderResParam.Append(vXmlElement.OuterXml)

            m_vStringBuilderResParam.Append("</credential>")
        Next

        m_vStringBuilderResParam.Append("</credentials>")
    End Sub
    ' fGets credentials
    ' <<<<
    '

    '
    ' >>>>
    ' current o/so/user
    Public Sub currentOfficeSubOfficeUserGet()
        ' Called only for its checks; the returned data is not used.
        CGlobal.authCtx.fGet(Me, False, False)

        Dim iAux As Integer
        Dim straAux() As String
        Dim strOsoSp As String = My.Computer.Registry.GetValue(CAuthCtx.STR_REG, "oSo", "")

        If strOsoSp = "" Then
            Throw New Exception("no default o/so")
        End If

        ' For example, "O/S/u1[7]" becomes "O/S/u1". A "[" at index 0 is not cut.
        iAux = strOsoSp.IndexOf("["c)
        If iAux > 0 Then
            strOsoSp = strOsoSp.Substring(0, iAux)
        End If

        straAux = strOsoSp.Split("/"c)
        ' Exactly three parts are required, so a "/" inside any name gives "bad format".
        If straAux Is Nothing OrElse straAux.Length <> 3 Then
            Throw New Exception(String.Format("bad format {0}", strOsoSp))
        End If

        m_vStringBuilderResParam.Append(String.Format("<info office=""{0}"" subOffice=""{1}"" user=""{2}""/>", straAux(0), straAux(1), straAux(2)))
    End Sub
    ' current o/so
    ' <<<<
    '

    '
    ' >>>>
    ' logout
    Public Sub logout()
        ' Once the context check passes, the flag is set so a "not authenticated" reply from
        ' fLogout also clears the context. The sp value "%" is sent as given.
        CGlobal.authCtx.fGet(Me, True, True)

        m_bAuthClean = True

        m_vCWsCltSc2Ip.Exchange("fLogout", "<info bIp=""True"" sp=""%""/>")
        CGlobal.authCtx.clean()
    End Sub
    ' logout
    ' <<<<
    '

    '
    ' >>>>
    ' fAllOsoGet
    Public Sub officesSubOfficeGet()
        ' The stored XML is appended without escaping, so the param holds it as child elements.
        m_vStringBuilderResParam.Append(CGlobal.authCtx.fGet(Me, False, False).m_straOso)
    End Sub
    ' <<<<
    ' fAllOsoGet
    '

    '
    ' >>>>
    ' fSpUrlGet
    Public Sub spUrlGet()
        Dim strUrl As String
        Dim iLo As Integer
        Dim iHi As Integer

        CGlobal.authCtx.fGet(Me, True, True)

        strUrl = m_vXmlElement.SelectSingleNode("a:info/@sp", m_vXmlNamespaceManager).Value
        If strUrl = "" Then
            Throw New Exception("invalid inputs")
        End If

        m_bAuthClean = True

        strUrl = m_vCWsCltSc2Ip.Exchange("fSpUrlGet", String.Format("<info sp=""{0}""/>", strUrl))

        ' Keeps the text from the first "<info " up to the last "</param>". For example,
        ' "<param><info url='x'/></param></res>" gives "<info url='x'/>". If either marker is
        ' missing, IndexOf returns -1 and Substring throws.
        iLo = strUrl.IndexOf("<info ")
        iHi = strUrl.LastIndexOf("</param>")

        m_vStringBuilderResParam.Append(strUrl.Substring(iLo, iHi - iLo))
    End Sub
    ' <<<<
    ' fSpUrlGet
    '

    '
    ' >>>>
    ' fTicketGet
    Public Sub ticketGet()
        Dim strOffice As String
        Dim strSubOffice As String
        Dim strSp As String
        Dim strUrlParams As String

        CGlobal.authCtx.fGet(Me, True, True)

        m_vXmlElementIn = m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager)

        strOffice = m_vXmlElementIn.GetAttribute("office")
        strSubOffice = m_vXmlElementIn.GetAttribute("subOffice")
        strSp = m_vXmlElementIn.GetAttribute("sp")
        strUrlParams = m_vXmlElementIn.GetAttribute("urlparams")

        ' office, subOffice and sp are required; urlparams is optional.
        If Not (strOffice <> "" AndAlso strSubOffice <> "") OrElse strSp = "" Then
            Throw New Exception("invalid inputs")
        End If

        If strUrlParams <> "" Then
            ' For example, urlparams "a=1" turns ".../ip" into ".../ip?a=1".
            m_vCWsCltSc2Ip.m_strUrl += String.Format("?{0}", strUrlParams)
        End If

        m_bAuthClean = True

        Dim strTicket As String

        ' The second argument is "office/subOffice". The ticket is wrapped in CDATA, so it is
        ' passed through without XML escaping.
        strTicket = m_vCWsCltSc2Ip.fSamlAuthnRequest(strSp, String.Format("{0}/{1}", strOffice, strSubOffice))

        m_vStringBuilderResParam.Append(String.Format("<![CDATA[{0}]]>", strTicket))
    End Sub
    ' <<<<
    ' fTicketGet
    '

    Public Function certGet(ByVal str As String) As X509Certificate2
        ' Searches the current user's personal store by thumbprint, including certificates that
        ' are not valid (validOnly False). Item(0) throws when nothing matches.
        Dim vX509Store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)

        vX509Store.Open(OpenFlags.[ReadOnly])

        Dim vX509Certificate2Collection As X509Certificate2Collection = vX509Store.Certificates.Find(X509FindType.FindByThumbprint, str, False)

        vX509Store.Close()

        Return vX509Certificate2Collection.Item(0)
    End Function

    Friend m_vXmlElementX As XmlElement
    ''' <summary>
    ''' Builds a req envelope in the wsCredentialSc2Local namespace with version 0.1 and sends it
    ''' through the COM component. strParam is inserted as raw XML. Callers then query
    ''' m_vXmlElementX using prefix "a" through m_vXmlNamespaceManagerX. If the reply has no a:res
    ''' root, m_vXmlElementX is Nothing.
    ''' </summary>
    Public Sub cltXexch(ByVal strFunc As String, ByVal strParam As String)
        Dim x As CLIENTXLib.Application = New CLIENTXLib.Application()
        Dim x2 As CLIENTXLib.IWsCredentialSc2Local = x.IWsCredentialSc2LocalCreate()
        Dim strIn As String = String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""http://www.mitetia.com/pki/identity/pi2/ip/wsCredentialSc2Local"" version=""0.1"" id=""1"" func=""{0}""><header host=""{1}""/><param>{2}</param></req>", strFunc, System.Environment.MachineName, strParam)
        Dim strOut As String

        strOut = x2.Exchange(strIn)

        Dim vXmlDocument As XmlDocument = New XmlDocument()

        vXmlDocument.LoadXml(strOut)

        m_vXmlNamespaceManagerX = New XmlNamespaceManager(vXmlDocument.NameTable)
        m_vXmlNamespaceManagerX.AddNamespace("a", "http://www.mitetia.com/pki/identity/pi2/ip/wsCredentialSc2Local")

        m_vXmlElementX = CType(vXmlDocument.SelectSingleNode("a:res", m_vXmlNamespaceManagerX), XmlElement)
    End Sub

    ''' <summary>
    ''' Replaced with a new client on every urlRefresh call.
    ''' </summary>
    Friend m_vCWsCltSc2Ip As l1.CWsCltSc2Ip

    Friend m_vXmlElementIn As XmlElement
    Friend m_vXmlNamespaceManagerX As XmlNamespaceManager

    ''' <summary>
    ''' Calls url() with the guid before reading m_strIpUrl. It returns 1 when the lower-cased URL
    ''' contains "-prdidp-" or "prod.auth.", 2 for "-stgidp-" or "qa.auth.", and 4 otherwise.
    ''' </summary>
    Public Function urlRefresh() As Integer
        CGlobal.authCtx.m_vCAuthPersist.url(Me.m_strGuid, "urlRefresh")
        m_vCWsCltSc2Ip = New l1.CWsCltSc2Ip()

        m_vCWsCltSc2Ip.m_strUrl = CGlobal.authCtx.m_vCAuthPersist.m_strIpUrl
        m_vCWsCltSc2Ip.m_dwToMsec = 30 * 1000

        Dim strA As String = m_vCWsCltSc2Ip.m_strUrl.ToLower()

        If strA.Contains("-prdidp-") OrElse strA.Contains("prod.auth.") Then
            Return 1
        ElseIf strA.Contains("-stgidp-") OrElse strA.Contains("qa.auth.") Then
            Return 2
        Else
            Return 4
        End If
    End Function

End Class
