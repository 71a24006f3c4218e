' Builds, sends and validates XML request and response exchanges with web services over HTTP.
' CWsClt wraps a parameter string in a req envelope that carries the namespace, the version, a
' process-wide sequential id and the function name. It passes that envelope to ExchangeComm, then
' XmlCheck parses the res envelope, turns any errors element into CError entries and leaves
' m_vXmlElement on the param element. CWsCltAspx implements ExchangeComm through a CHttp instance
' that shares the result buffer and carries the session cookie across calls. CWsCltSc2Ip builds
' authentication and SAML ticket requests and re-authenticates through caller-supplied delegates
' when the service answers "not authenticated".
Option Explicit On
Option Strict On
Imports mitetia.middleware.client.layer1.l1.CGlobal
Imports Mitetia.Pki.Identity.Pi2.Common


Namespace l1


''' <summary>
''' Subclasses set m_strName, m_strVer and m_strNs before calling Exchange, as CWsCltSc2Ip does,
''' because the version and namespace go into the envelope and XmlCheck compares them with the
''' response.
''' </summary>
Public MustInherit Class CWsClt
Inherits CWs
''' <summary>
''' Timeout in milliseconds that CWsCltAspx copies into CHttp on every call, so 30000 gives 30
''' seconds.
''' </summary>
Public m_dwToMsec As Integer = 30000
''' <summary>
''' Besides being the target, it supplies m_strHost for the error log, and Auth derives a page
''' address from it.
''' </summary>
Public m_strUrl As String
''' <summary>
''' Handed to CHttp before each call and read back afterwards, so successive exchanges carry the
''' same session value.
''' </summary>
Public m_strSession As String
' Possibly should be moved into CClt. Currenlty used for auth Pi2 WS
Public m_vCWsCltSc2Ip As CWsCltSc2Ip
' unique id of request
Public Shared m_gId As Integer = 0
''' <summary>
''' Longest IN or OUT text written by a successful exchange log; -1 turns truncation off, and error
''' logs always write the full text.
''' </summary>
Public Shared m_giLogLenMaxParam As Integer = -1
''' <summary>
''' CWsCltAspx hands this same builder to its CHttp, so the response is read into it; the request is
''' copied to m_strParamIn before Exchange1 runs, so that reuse does not lose it.
''' </summary>
Public Sub New()
    m_vStringBuilderRes = New Text.StringBuilder(1024)
End Sub

''' <summary>
''' Returns the param element of the validated response, serialised without its default namespace;
''' any failure is recorded as an err.gen CError, logged, and rethrown with the service name,
''' function and first error.
''' </summary>
Public Function Exchange(ByVal strFunc As String, ByVal strParamIn As String) As String
Try
' Errors left from an earlier call are dropped so that ExchangeCheck and the catch below look only
' at this call's errors.
m_vArrayListCError = Nothing
m_vStringBuilderRes.Length = 0
m_strParamOut = ""

' The first request in the process gets id "0" and the next gets "1"; XmlCheck requires the
' response to echo the same id.
m_strId = Id()
m_strFunc = strFunc
' Prepare req
m_vStringBuilderRes.AppendFormat("<?xml version=""1.0"" encoding=""utf-8"" ?>" & _
    "<req xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}""><header host=""{4}""/><param>", _
    m_strNs, m_strVer, m_strId, m_strFunc, m_gstrHost)
' ParamIn is an overridable hook; the base version returns the caller's parameters unchanged.
Dim strParamInExtra As String = ParamIn(strParamIn)
m_vStringBuilderRes.AppendFormat("{0}</param></req>", strParamInExtra)
m_strParamIn = m_vStringBuilderRes.ToString
Exchange1()
' XmlCheck must follow Exchange1 because it parses m_strParamOut; afterwards m_vXmlElement points
' at the param element.
XmlCheck()
' convert the xmlElem into a string
Exchange = CWs.XmlElemGetWithnoDefaultNs(m_vXmlElement, False)
LogExch(False)
Catch ex As Exception
' While the response host was never read and m_strHost still holds "UNK", the host part of the URL
' is logged instead.
If m_strHost = "UNK" Then
Dim uri As New Uri(m_strUrl)
m_strHost = uri.Host
End If
ThrowCError(New CError("err.gen", "", "in WS Exchange", "general", ex.Message), True, False)
' When no response text arrived, the first recorded error fills the OUT field of the error log.
If m_strParamOut = "" Then m_strParamOut = m_vArrayListCError(0).ToString
LogExch(True)
Throw New Exception($"Exception in calling WS {m_strName}:{m_strFunc} {m_vArrayListCError(0)}")
End Try
End Function

''' <summary>
''' Makes at most two attempts. When the first attempt fails with an err.auth error described as
''' "missing artifacts", it fetches tickets for the service providers named in that error's detail
''' and puts the artifacts in front of the parameters. Any other failure is rethrown with an
''' ExchangeCheck prefix.
''' </summary>
Public Function ExchangeCheck(ByVal strFunc As String, ByVal strParamIn As String) As Xml.XmlElement
Dim vXmlElement As Xml.XmlElement = Nothing
Dim bTicketsObtain As Boolean
Dim nIter As Integer
Dim vCErr As CError = Nothing
Do
Try
m_vArrayListCError = Nothing
' obtain new tickets if needed
Dim strParamInAuth As String = ""
' vCErr comes from the previous pass through the catch, and m_vCWsCltSc2Ip must already be
' assigned for tickets to be fetched.
If bTicketsObtain Then strParamInAuth = m_vCWsCltSc2Ip.fTicketsGet(vCErr.m_strDetail)
bTicketsObtain = False
Exchange(strFunc, strParamInAuth & strParamIn)
vXmlElement = m_vXmlElement
Exit Do
Catch ex As Exception
If Not (m_vArrayListCError Is Nothing OrElse m_vArrayListCError.Count = 0) Then
vCErr = CType(m_vArrayListCError.Item(0), CError)
' ex: llvl CError 0 {err.auth} {} {OSO[pNaCmuuIg/portal]} {} {}
If vCErr.m_strObjectName.StartsWith("err.auth") And vCErr.m_strDescr = "missing artifacts" Then
bTicketsObtain = True
Else
Throw New Exception("ExchangeCheck::" & strFunc & ":" & vCErr.m_strDescr)
End If
Else
Throw New Exception("ExchangeCheck::" & strFunc & ":" & ex.Message)
End If
End Try
nIter += 1
' Trace: the first attempt reports missing artifacts, so bTicketsObtain is True and nIter is 1,
' and the loop repeats. If the second attempt reports the same error, nIter is 2 and the loop
' exits, returning Nothing.
If Not bTicketsObtain Or nIter > 1 Then Exit Do
Loop
Return vXmlElement
End Function

''' <summary>
''' Parameters of fAuth carry credentials, so "[hidden]" is logged instead. With a limit of 100, a
''' 250-character response logs its first 100 characters, while a 40-character response is logged
''' whole.
''' </summary>
Public Overrides Sub LogExch(ByVal bErr As Boolean)
    ' credentials sent to fAuth are not written to the log
    Dim strParamInLog As String = If(m_strFunc = "fAuth", "[hidden]", m_strParamIn)
    If bErr Then
        log.WriteFmt("CWsClt::Exchange", "{e}", "WS ERROR {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]", m_strName, m_strFunc, m_gstrHost, m_strHost, strParamInLog, m_strParamOut)
        Return
    End If

    Dim strParamIn As String
    Dim strParamOut As String

    If m_giLogLenMaxParam = -1 Then
        strParamIn = strParamInLog
        strParamOut = m_strParamOut
    Else
        strParamIn = strParamInLog.Substring(0, Math.Min(strParamInLog.Length, m_giLogLenMaxParam))
        strParamOut = m_strParamOut.Substring(0, Math.Min(m_strParamOut.Length, m_giLogLenMaxParam))
    End If
    log.WriteFmt("CWsClt::Exchange", "", "WS {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]", m_strName, m_strFunc, m_gstrHost, m_strHost, strParamIn, strParamOut)
End Sub

''' <summary>
''' Validation order: parse, root res, errors, version, id, func, then header host. Each check reads
''' attributes from the root before m_vXmlElement moves on to param.
''' </summary>
Public Sub XmlCheck()
Dim strAttr As String
Dim vCError As New CError

Dim vXmlDocument As New Xml.XmlDocument
Try
' A response that is not well-formed XML is recorded as err.xml.syntax.
vXmlDocument.LoadXml(m_strParamOut)
m_vXmlElement = vXmlDocument.DocumentElement
Catch ex As Exception
ThrowCError(New CError("err.xml.syntax", "", "xml parsing of the response", "bad syntax", ex.Message), False, True)
End Try

' The prefix "a" is bound to the service namespace so that XPath such as "/a:res" matches elements
' in the default namespace.
m_vXmlNamespaceManager = New Xml.XmlNamespaceManager(vXmlDocument.NameTable)
m_vXmlNamespaceManager.AddNamespace("a", m_strNs)

' general xmlElement
vCError.m_strObjectName = "err.xml.valid"
vCError.m_strCtxt = "general validation of the response"
vCError.m_strDescr = "the XML is not valid"
' The root must be res in the service namespace, otherwise err.xml.valid is raised.
m_vXmlElement = CType(SelectSingleNodeCheck(vCError, "/a:res", "", Nothing, True), Xml.XmlElement)

' detect errors
Dim vXmlElement As Xml.XmlElement = CType(m_vXmlElement.SelectSingleNode("a:errors", m_vXmlNamespaceManager), Xml.XmlElement)
' Each child of errors becomes a CError; the "errors element is empty" error is raised only after
' XmlCheckError returns without throwing.
If vXmlElement IsNot Nothing Then
m_vXmlElement = vXmlElement
XmlCheckError()
vCError.m_strObjectName = "err.gen"
vCError.m_strDescr = "the errors element is empty"
ThrowCError(vCError, True, True)
End If

' check version
strAttr = SelectSingleNodeCheck(vCError, "@version", "", Nothing, True).Value
' A mismatch turns the object name into err.xml.valid.version, with detail such as "0.1 expected
' but 0.2 received".
If strAttr <> m_strVer Then vCError.m_strObjectName &= ".version" : vCError.m_strDescr = "bad version" : vCError.m_strDetail = m_strVer & " expected but " & strAttr & " received" : ThrowCError(vCError, False, True)
' check identifier
strAttr = SelectSingleNodeCheck(vCError, "@id", "", Nothing, True).Value
' The echoed id ties the response to the id that Id() issued for this request.
If strAttr <> m_strId Then vCError.m_strDescr = "bad id" : vCError.m_strDetail = m_strId & " expected but " & strAttr & " received" : ThrowCError(vCError, False, True)
' check function identifier
strAttr = SelectSingleNodeCheck(vCError, "@func", "", Nothing, True).Value
If strAttr <> m_strFunc Then vCError.m_strDescr = "bad function" : vCError.m_strDetail = m_strFunc & " expected but " & strAttr & " received" : ThrowCError(vCError, False, True)
' check host
m_strHost = SelectSingleNodeCheck(vCError, "a:header/@host", "", Nothing, True).Value
' param xmlElement
m_vXmlElement = CType(m_vXmlElement.SelectSingleNode("a:param", m_vXmlNamespaceManager), Xml.XmlElement)
End Sub

''' <summary>
''' Each child of errors must hold objectName, src, ctxt, descr and detail elements, and each child
''' is recorded through ThrowCError.
''' </summary>
Public Sub XmlCheckError()
Dim vXmlElement As Xml.XmlElement
For Each vXmlElement In m_vXmlElement.ChildNodes
Dim vCError As New CError
vCError.m_strObjectName = SelectSingleNodeCheck(Nothing, "a:objectName", "", vXmlElement, True).InnerText
vCError.m_strSrc = SelectSingleNodeCheck(Nothing, "a:src", "", vXmlElement, True).InnerText
vCError.m_strCtxt = SelectSingleNodeCheck(Nothing, "a:ctxt", "", vXmlElement, True).InnerText
vCError.m_strDescr = SelectSingleNodeCheck(Nothing, "a:descr", "", vXmlElement, True).InnerText
vCError.m_strDetail = SelectSingleNodeCheck(Nothing, "a:detail", "", vXmlElement, True).InnerText
ThrowCError(vCError, False, False)
Next
End Sub

''' <summary>
''' A transport failure becomes an err.ws CError, with the URL in its context and the transport
''' message in its description.
''' </summary>
Public Sub Exchange1()
Dim vCError As New CError
Try
vCError.m_strObjectName &= "err.ws"
vCError.m_strCtxt = "WS Exchange to " & m_strUrl
Try
m_strParamOut = ExchangeComm(m_strParamIn, m_strUrl)
Catch ex As Exception
Throw New Exception("WS Exception (" & ex.Message & ")")
End Try
Catch ex As Exception
vCError.m_strDescr = ex.Message
ThrowCError(vCError, True, True)
End Try
End Sub

''' <summary>
''' SyncLock on the type object makes the read and the increment one step across threads, so
''' concurrent requests never receive the same id.
''' </summary>
Public Function Id() As String
Dim intId As Integer
SyncLock GetType(CWsClt)
  intId = m_gId
  m_gId += 1
End SyncLock
Return CStr(intId)
End Function

''' <summary>
''' Sends the request text to the URL and returns the response text.
''' </summary>
Public MustOverride Function ExchangeComm(ByVal strReq As String, ByVal strUrl As String) As String
Public Overridable Function ParamIn(ByVal strParamIn As String) As String
Return strParamIn
End Function
End Class

Public Class CWsCltAspx
Inherits CWsClt
Public m_vCHttp As New CHttp
Public Sub New()
' Shares the result buffer with the base class so that HTTP responses are read into the same
' builder.
m_vCHttp.m_vStringBuilder = m_vStringBuilderRes
End Sub
''' <summary>
''' The session goes into CHttp before the call and is copied back afterwards, so a session set by
''' the server carries over.
''' </summary>
Public Overrides Function ExchangeComm(ByVal strReq As String, ByVal strUrl As String) As String
m_vCHttp.m_dwToMsec = m_dwToMsec
m_vCHttp.m_strSession = m_strSession
ExchangeComm = m_vCHttp.Exchange(strReq, strUrl)
m_strSession = m_vCHttp.m_strSession
End Function
End Class

Public Class CWsCltSc2Ip
Inherits CWsCltAspx
''' <summary>
''' One row per usr element in the form {office, subOffice, usr}, filled by fOfficesSubOfficeSpGet.
''' </summary>
Public m_aastrOSoUsr As String()()
Public Sub New()
    m_strName = "wsSc2Ip"

    m_strErrSrcDefault = $"Sc2Ip ({System.Environment.MachineName})"

    m_strVer = "0.1"
    m_strNs = "http://www.mitetia.com/pki/identity/pi2/ip/wsSc2Ip"
End Sub

''' <summary>
''' Shadows the base Exchange, so it applies only when called through this type. The failure is
''' reduced to the first CError's description, such as "not authenticated", which fTicketGet tests.
''' When no CError was recorded, nothing is rethrown and "" is returned.
''' </summary>
Public Shadows Function Exchange(ByVal strFunc As String, ByVal strParamIn As String) As String
Dim strExchange As String = ""
Try
strExchange = MyBase.Exchange(strFunc, strParamIn)
Catch ex As Exception
If Not (m_vArrayListCError Is Nothing OrElse m_vArrayListCError.Count = 0) Then
' ex: llvl CError 0 {err.auth} {} {not authenticated} {} {} {}
Dim vCError As CError = CType(m_vArrayListCError.Item(0), CError)
Throw New Exception(vCError.m_strDescr)
End If
End Try
Return strExchange
End Function

Public Sub fAuthExtern(ByVal strScope As String, ByVal strToken As String, ByVal strMid As String)
' HtmlEncode escapes <, >, & and quotes so that the values can sit inside attributes and element
' text.
strScope = System.Web.HttpUtility.HtmlEncode(strScope)
strToken = System.Web.HttpUtility.HtmlEncode(strToken)
strMid = System.Web.HttpUtility.HtmlEncode(strMid)
' External token login is sent as step 0, with the scope inside EXT[...] and the token as the id.
Dim strParamIn As String = String.Format("<credential authClsInst=""EXT[{0}]"" id=""{1}""/>" & "<info step=""0"" devId=""{2}""></info>", strScope, strToken, strMid)
strParamIn = Exchange("fAuth", strParamIn)
End Sub

Public Sub fAuthForm(ByVal strUser As String, ByVal strPw As String, ByVal strMid As String)
strUser = System.Web.HttpUtility.HtmlEncode(strUser)
strPw = System.Web.HttpUtility.HtmlEncode(strPw)
strMid = System.Web.HttpUtility.HtmlEncode(strMid)
' Form login puts the user in the id attribute and the password as the text of info, at step 0.
Dim strParamIn As String = String.Format("<credential authClsInst=""FORM"" id=""{0}""/>" & "<info step=""0"" devId=""{1}"">{2}</info>", strUser, strMid, strPw)
strParamIn = Exchange("fAuth", strParamIn)
End Sub

Public Sub fAuthPki(ByVal strAuthCls As String, ByVal strDn As String, ByVal strMid As String)
strDn = System.Web.HttpUtility.HtmlEncode(strDn)
strAuthCls = System.Web.HttpUtility.HtmlEncode(strAuthCls)
strMid = System.Web.HttpUtility.HtmlEncode(strMid)
' Certificate login is sent as step 1, with a caller-chosen authentication class and the subject
' DN as the id.
Dim strParamIn As String = String.Format("<credential authClsInst=""{0}"" id=""{1}""/>" & "<info step=""1"" devId=""{2}""></info>", strAuthCls, strDn, strMid)
strParamIn = Exchange("fAuth", strParamIn)
End Sub

''' <summary>
''' Sends an AuthnRequest with ID "_" plus a new GUID and the current UTC time in invariant format,
''' then returns the param element from the response.
''' </summary>
Public Function fSamlAuthnRequest(ByVal strSp As String, ByVal strOso As String) As String
strSp = System.Web.HttpUtility.HtmlEncode(strSp)
strOso = System.Web.HttpUtility.HtmlEncode(strOso)
Dim strParamIn As String = String.Format(Globalization.CultureInfo.InvariantCulture, "<samlp:AuthnRequest xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns:ds=""http://www.w3.org/2000/09/xmldsig#"" xmlns=""urn:oasis:names:tc:SAML:2.0:assertion"" ID=""_{0}"" Version=""2.0"" IssueInstant=""{1:yyyy-MM-ddTHH:mm:ssZ}"">" & _
    "<Issuer>{2}</Issuer><Subject><NameID Format=""urn:mitetia:pki:pi2:nameid-format:oso"">{3}</NameID></Subject></samlp:AuthnRequest>", _
    Guid.NewGuid().ToString(), DateTime.UtcNow, strSp, strOso)
strParamIn = Exchange("fSaml", strParamIn)
Return hlpXmlElemGetWithnoDefaultNs(m_vXmlElement, "", True)
End Function

Public Sub fOfficesSubOfficeSpGet(ByVal strSp As String)
' Sends "%" for office and subOffice together with the encoded service provider.
Dim strParamIn As String = String.Format("<info office=""%"" subOffice=""%"" sp=""{0}"" columns=""office,subOffice,usr""/>", System.Web.HttpUtility.HtmlEncode(strSp))
Exchange("fOfficeSubOfficeSpGet", strParamIn)
Dim vXmlNodeList As Xml.XmlNodeList = m_vXmlElement.SelectNodes("//a:usr", m_vXmlNamespaceManager)
' With no usr elements, m_aastrOSoUsr is left as it was, and fTicketGet then throws "no OSo for
' the credential" if it is still Nothing.
If vXmlNodeList.Count = 0 Then Exit Sub
Dim c As Integer
ReDim m_aastrOSoUsr(vXmlNodeList.Count - 1)
For Each vXmlElement As Xml.XmlElement In vXmlNodeList
ReDim m_aastrOSoUsr(c)(2)
' The fourth ancestor of usr gives the office name and the second gives the sub-office name, so
' this depends on the nesting of the response.
m_aastrOSoUsr(c)(0) = CType(vXmlElement.ParentNode.ParentNode.ParentNode.ParentNode, Xml.XmlElement).GetAttribute("name")
m_aastrOSoUsr(c)(1) = CType(vXmlElement.ParentNode.ParentNode, Xml.XmlElement).GetAttribute("name")
m_aastrOSoUsr(c)(2) = vXmlElement.GetAttribute("name")
c += 1
Next
End Sub

''' <summary>
''' An empty service provider yields "". An empty OSo is chosen from the stored rows. "not
''' authenticated" triggers Auth and a retry, and any other error is rethrown with the SP and OSo.
''' </summary>
Public Function fTicketGet(ByVal strSp As String, ByVal strOso As String) As String
fTicketGet = ""
Do
Try
If strSp = "" Then Return ""
If strOso = "" Then
' it is given with property
If m_aastrOSoUsr Is Nothing Then fOfficesSubOfficeSpGet(strSp)
If m_aastrOSoUsr Is Nothing Then Throw New Exception("no OSo for the credential")
' With one row {"A","B","u1"}, or with no chooser delegate, strOso becomes "A/B"; otherwise
' m_vdgOso picks from all rows.
If m_aastrOSoUsr.Length = 1 OrElse m_vdgOso Is Nothing Then
strOso = m_aastrOSoUsr(0)(0) & "/" & m_aastrOSoUsr(0)(1)
Else
strOso = m_vdgOso(m_aastrOSoUsr)
End If
End If

fTicketGet = fSamlAuthnRequest(strSp, strOso)
Catch ex As Exception
If ex.Message <> "not authenticated" Then
Throw New Exception($"fTicketGet SP={strSp} strOso={strOso} err={ex.Message}")
Else
' On the retry strOso is already filled from the first pass, so the same OSo is requested again.
Auth()
Continue Do
End If

End Try
Exit Do
Loop
End Function

''' <summary>
''' Given "sp1,sp2", it returns &lt;artifacts&gt; holding one artifact element per SP, whose sp
''' attribute is encoded and whose ticket text is inserted as returned.
''' </summary>
Public Function fTicketsGet(ByVal strSps As String) As String
Dim strSp As String
fTicketsGet = "<artifacts>"
For Each strSp In strSps.Split(","c)
fTicketsGet &= $"<artifact sp=""{System.Web.HttpUtility.HtmlEncode(strSp)}"">{fTicketGet(strSp, "")}</artifact>"
Next
fTicketsGet &= "</artifacts>"
End Function

''' <summary>
''' m_vdgAuth must be assigned; it fills the device id, the class, the certificate stored in
''' m_vCHttp, and the user and password by reference.
''' </summary>
Public Sub Auth()
Dim strMid As String = ""
Dim strClsInst As String = ""
Dim strUser As String = ""
Dim strPw As String = ""
m_vdgAuth(strMid, strClsInst, m_vCHttp.m_vX509Certificate, strUser, strPw)

If strClsInst = "FORM" Then
fAuthForm(strUser, strPw, strMid)
Else
' will be better initiated from S2S. When STS is not positive then call wsScw session
ExchangeComm("", m_strUrl.Replace("ws.aspx", "frmHello.aspx").Replace("exts-", ""))
' The preceding ExchangeComm sends no body to frmHello.aspx on the URL with "exts-" removed, so
' any session cookie it returns is kept. The certificate's subject name is then used as the DN.
fAuthPki(strClsInst, Win32.Capi.CCert.NameGet(m_vCHttp.m_vX509Certificate.GetRawCertData, True, Nothing, 2), strMid)
End If
End Sub

Public m_vdgAuth As dgAuth
''' <summary>
''' Callback that supplies the credentials Auth needs; every argument is passed by reference.
''' </summary>
Public Delegate Sub dgAuth(ByRef strMid As String, ByRef strClsInst As String, ByRef vX509Certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByRef strUser As String, ByRef strPw As String)
Public m_vdgOso As dgOso
''' <summary>
''' Callback that picks one "office/subOffice" from the stored rows when more than one exists.
''' </summary>
Public Delegate Function dgOso(ByVal astrOso As String()()) As String
End Class

''' <summary>
''' Performs one HTTP exchange at a time per instance and keeps the last response open until the
''' next call.
''' </summary>
Public Class CHttp
Public Shared m_gvCHttp As New CHttp

''' <summary>
''' Ensures the process-wide TLS protocol and proxy snapshots are set up once, by the first
''' instance.
''' </summary>
Public Shared m_gbTlsInit As Boolean
Public Shared m_gstrVer As String
''' <summary>
''' When set, it replaces the proxy of every request.
''' </summary>
Public Shared m_gWebProxy As System.Net.WebProxy
Public Shared m_gIWebProxyDef As System.Net.IWebProxy
Public Shared m_gIWebProxySys As System.Net.IWebProxy

Public m_bAutoRedirect As Boolean
''' <summary>
''' UTF-8 bytes of the last request body.
''' </summary>
Public m_aByte() As Byte
Public m_dwToMsec As Integer
Public m_strContentType As String
Public m_strVerb As String
Public m_strSession As String
''' <summary>
''' Body of the last HTTP error response, or "" when there was none.
''' </summary>
Public m_strEx As String

Public m_vStringBuilder As Text.StringBuilder ' receives XML
Public m_vHttpWebResponse As System.Net.HttpWebResponse
Public m_vX509Certificate As Security.Cryptography.X509Certificates.X509Certificate
''' <summary>
''' Each instance creates its own container, so the m_strSession Cookie header is used only if this
''' is set to Nothing.
''' </summary>
Public m_vCookieContainer As Net.CookieContainer

Public Sub New()
' change and define app version, it will be used to identify the version
If m_gstrVer = "" Then m_gstrVer = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

If Not m_gbTlsInit Then

SyncLock GetType(CHttp)
' new HTTP stack, to support tls 1.1 1.2
System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
' The default and system proxies are captured once so that every request can log them next to its
' own proxy.
m_gIWebProxyDef = Net.WebRequest.DefaultWebProxy
m_gIWebProxySys = Net.WebRequest.GetSystemWebProxy
m_gbTlsInit = True
End SyncLock
End If


m_strContentType = "text/xml;charset=utf-8"
m_bAutoRedirect = True
m_vCookieContainer = New Net.CookieContainer
End Sub

''' <summary>
''' A known ContentLength is read straight into an array of that size; otherwise the body is copied
''' through a 65536-byte buffer. If ContentLength is 10 but the stream ends after 6 bytes, the
''' length exception is thrown.
''' </summary>
Public Function Exchange2aByte(ByVal strReq As String, ByVal strUrl As String) As Byte()
Dim vInpStream As System.IO.Stream = Nothing
Dim vMemoryStream As System.IO.MemoryStream = Nothing
Try
vInpStream = Exchange2Stream(strReq, strUrl)
' initial test, mecm, possibly should be integrated to exchange2stream
If m_vHttpWebResponse.ContentLength > 0 Then
' no need for intermediate stream
Dim aByte(CInt(m_vHttpWebResponse.ContentLength - 1)) As Byte
Dim intLen As Integer = CInt(m_vHttpWebResponse.ContentLength)
Dim dwTotal As Integer, dwLen As Integer
While dwTotal < intLen
dwLen = vInpStream.Read(aByte, dwTotal, intLen - dwTotal)
If dwLen <= 0 Then Exit While
dwTotal += dwLen
End While
If dwTotal <> m_vHttpWebResponse.ContentLength Then
Throw New Exception($"length read {dwTotal} differs from length expected {m_vHttpWebResponse.ContentLength}")
Else
Exchange2aByte = aByte
End If
Else
' we need an intermeditate stream
vMemoryStream = New System.IO.MemoryStream
Dim aByteBuff(65535) As Byte
Dim dwRead As Integer
Do
dwRead = vInpStream.Read(aByteBuff, 0, aByteBuff.Length)
If dwRead <= 0 Then Exit Do
vMemoryStream.Write(aByteBuff, 0, dwRead)
Loop
Exchange2aByte = vMemoryStream.ToArray
End If
Finally
If vMemoryStream IsNot Nothing Then vMemoryStream.Close()
If vInpStream IsNot Nothing Then vInpStream.Close()
End Try
End Function

''' <summary>
''' Returns the open response stream, and the caller must close it. Status codes other than 200 and
''' 201 are thrown as "HTTP ERROR".
''' </summary>
Public Function Exchange2Stream(ByVal strReq As String, ByVal strUrl As String) As System.IO.Stream
Dim vInpStream As System.IO.Stream = Nothing
Dim vHttpWebRequest As System.Net.HttpWebRequest = Nothing
m_strEx = ""
Try
Dim strProxies As String
Dim strProxy As String
' The previous response stays open in m_vHttpWebResponse until this point, so it is closed here
' before it is replaced.
If m_vHttpWebResponse IsNot Nothing Then m_vHttpWebResponse.Close()
m_vHttpWebResponse = Nothing

vHttpWebRequest = CType(Net.HttpWebRequest.Create(strUrl), Net.HttpWebRequest)
vHttpWebRequest.AllowAutoRedirect = m_bAutoRedirect
' reuse session ids
If m_vCookieContainer IsNot Nothing Then
vHttpWebRequest.CookieContainer = m_vCookieContainer
Else
If m_strSession <> "" Then vHttpWebRequest.Headers.Add("Cookie", m_strSession)
End If
vHttpWebRequest.UserAgent = $"mitetiaPkiIdentityPi2Common/{m_gstrVer}"

' Overridable hook that sees the request before the proxy, certificate and timeout are set.
WebRequestProcess(vHttpWebRequest)

If Not m_gWebProxy Is Nothing Then
vHttpWebRequest.Proxy = m_gWebProxy
End If
' registra proxies usados, para mecm
strProxies = ""
' Logs the instance, default and system proxies as "INST:… DEF:… SYS:…"; GetProxy returns the
' destination itself when a proxy is bypassed.
For n As Integer = 0 To 2
Dim vIWebProxy As Net.IWebProxy = Nothing
Select Case n
Case 0
vIWebProxy = vHttpWebRequest.Proxy
Case 1
vIWebProxy = m_gIWebProxyDef
Case 2
vIWebProxy = m_gIWebProxySys
End Select
If vIWebProxy IsNot Nothing Then
strProxy = vIWebProxy.GetProxy(New Uri(strUrl)).ToString
Else
strProxy = "NONE"
End If
strProxies &= $"{If(n = 0, "INST", If(n = 1, "DEF", "SYS"))}:{strProxy} "
Next
CGlobal.log.Write("CHttp::Exchange2Stream", "", $"url={strUrl} PROXY={strProxies}")

If Not m_vX509Certificate Is Nothing Then vHttpWebRequest.ClientCertificates.Add(m_vX509Certificate)
vHttpWebRequest.Timeout = m_dwToMsec

' An empty request sets no method and sends no body, so the request goes out as a GET.
If strReq.Length > 0 Then
vHttpWebRequest.Method = If(m_strVerb = "", "POST", m_strVerb)
vHttpWebRequest.ContentType = m_strContentType
m_aByte = System.Text.Encoding.UTF8.GetBytes(strReq)
vHttpWebRequest.ContentLength = m_aByte.Length
vInpStream = vHttpWebRequest.GetRequestStream
vInpStream.Write(m_aByte, 0, m_aByte.Length)
vInpStream.Flush()
vInpStream.Close()
vInpStream = Nothing
End If
m_vHttpWebResponse = CType(vHttpWebRequest.GetResponse, Net.HttpWebResponse)

' With redirects turned off, a 302 arrives here, and its Location header replaces the status text
' in the message.
If m_vHttpWebResponse Is Nothing OrElse Not (m_vHttpWebResponse.StatusCode = Net.HttpStatusCode.OK _
    OrElse m_vHttpWebResponse.StatusCode = Net.HttpStatusCode.Created) Then
    If m_vHttpWebResponse Is Nothing Then Throw New Exception("no HTTP response received")
    Dim strMsg As String = m_vHttpWebResponse.StatusDescription
    If m_vHttpWebResponse.StatusCode = Net.HttpStatusCode.Found Then strMsg = m_vHttpWebResponse.Headers("Location")
    Throw New Exception($"HTTP ERROR: Server={m_vHttpWebResponse.Server} -- code={CInt(m_vHttpWebResponse.StatusCode)} -- Msg={strMsg}")
End If

' use a simpler stream
Exchange2Stream = m_vHttpWebResponse.GetResponseStream()
Catch ex As Exception
' The error body is captured into m_strEx before logging, and the original exception is rethrown.
Exchange2StreamEx(ex)
CGlobal.log.Write("CHttp::Exchange2Stream", "{e}", $"EXCEPTION {CMisc.gEx2Str(ex, 0)}")
Throw
Finally
If vInpStream IsNot Nothing Then vInpStream.Close()
' no need to close the request
If vHttpWebRequest IsNot Nothing Then vHttpWebRequest = Nothing
End Try
End Function

''' <summary>
''' Only a WebException that carries a response yields a body; for any other exception m_strEx stays
''' "".
''' </summary>
Public Sub Exchange2StreamEx(ByVal ex As Exception)
Dim vWebException As System.Net.WebException
Dim vHttpWebResponse As Net.HttpWebResponse
Dim vInpStream As System.IO.Stream = Nothing
Dim vStreamReader As System.IO.StreamReader = Nothing
vHttpWebResponse = Nothing
Try
If Not TypeOf ex Is System.Net.WebException Then Exit Sub
vWebException = CType(ex, System.Net.WebException)
vHttpWebResponse = CType(vWebException.Response, Net.HttpWebResponse)
If vHttpWebResponse Is Nothing Then Exit Sub

vInpStream = vHttpWebResponse.GetResponseStream()
Dim vStringBuilder As New Text.StringBuilder(1024)
vStringBuilder.Length = 0
vStreamReader = New System.IO.StreamReader(vInpStream, System.Text.Encoding.UTF8)
vStringBuilder.Append(vStreamReader.ReadToEnd())
m_strEx = vStringBuilder.ToString()
Finally
If vInpStream IsNot Nothing Then vInpStream.Close()
If vStreamReader IsNot Nothing Then vStreamReader.Close()
End Try
End Sub

''' <summary>
''' Reads the whole response as UTF-8 into m_vStringBuilder, creating it if needed, and returns the
''' text.
''' </summary>
Public Function Exchange(ByVal strReq As String, ByVal strUrl As String) As String
Dim vInpStream As System.IO.Stream = Nothing
Dim vStreamReader As System.IO.StreamReader = Nothing
Try
vInpStream = Exchange2Stream(strReq, strUrl)

If m_vStringBuilder Is Nothing Then m_vStringBuilder = New Text.StringBuilder(4096)
m_vStringBuilder.Length = 0

vStreamReader = New System.IO.StreamReader(vInpStream, System.Text.Encoding.UTF8)
m_vStringBuilder.Append(vStreamReader.ReadToEnd())
Return m_vStringBuilder.ToString
Finally
If vInpStream IsNot Nothing Then vInpStream.Close()
If vStreamReader IsNot Nothing Then vStreamReader.Close()
End Try
End Function

Public Overridable Sub WebRequestProcess(ByVal vHttpWebRequest As Net.HttpWebRequest)

End Sub
End Class

''' <summary>
''' Shared factory that creates CWsSrv instances for a namespace and binding; m_gCWsSrvFactory holds
''' the instance in use.
''' </summary>
Public MustInherit Class CWsSrvFactory

Public MustOverride Function CreateCWsSrv(ByVal strNs As String, ByVal strBinding As String) As CWsSrv
Public Shared m_gCWsSrvFactory As CWsSrvFactory
End Class

End Namespace
