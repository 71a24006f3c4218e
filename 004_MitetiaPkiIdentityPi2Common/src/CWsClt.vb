' Sends a versioned XML request to a web service and checks the reply, with a server-side SOAP
' entry point alongside. CWsClt.Exchange wraps the caller's parameters in a req element carrying
' namespace, version, a process-wide id and the function name. ExchangeComm sends it, through a
' SOAP proxy in CWsCltAsmx or an HTTP post through CHttp in CWsCltAspx. XmlCheck then parses the
' reply and leaves m_vXmlElement on its param element. CWsCltSc2Ip adds authentication and ticket
' calls, and ExchangeCheck retries a call once with tickets when the server reports missing
' artifacts.
Imports System.Web.Services
Imports System.Web.Services.Protocols

'** Web Security
'********************************** WS serevr object factory basic class
Public MustInherit Class CWsSrvFactory
    ''' <summary>
    ''' Shared factory slot; a derived class supplies CreateCWsSrv to build a CWsSrv for a namespace
    ''' and binding.
    ''' </summary>
    Public Shared m_gCWsSrvFactory As CWsSrvFactory

    Public MustOverride Function CreateCWsSrv(ByVal strNs As String, ByVal strBinding As String) As CWsSrv
End Class

'********************************** WS server object
<System.Web.Services.WebServiceAttribute(Namespace:="http://tempuri.org/")> _
Public Class CWsSrvAsmx
    Inherits System.Web.Services.WebService

    Public Sub New()
        MyBase.New()
        'This call is required by the Web Services Designer.
        InitializeComponent()
        'Add your own initialization code after the InitializeComponent() call
    End Sub
    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
    'Overrides dispose to clean up the component we will be using.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Exchange")> _
    <System.Web.Services.WebMethod()> _
    Public Function Exchange(ByVal strXml As String) As String
        ' A new CWsSrv handles each call, with binding "asmx" and the two remaining arguments
        ' passed as Nothing.
        Dim vCWsSrv As New CWsSrv()
        Return vCWsSrv.Exchange(strXml, "asmx", Nothing, Nothing)
    End Function

    '***** catch le eccezioni (CError or Exception) e le trasforma in eccezzioni SOAP
    Public Shared Sub ThrowSoapException(ByVal strMess As String)
        ' The message goes into a SOAP detail element, so a client's SoapException handler can
        ' read it from Detail.
        Dim vXmlDocument As New Xml.XmlDocument
        Dim vXmlNode As Xml.XmlNode = vXmlDocument.CreateNode(Xml.XmlNodeType.Element,
            SoapException.DetailElementName.Name, SoapException.DetailElementName.Namespace)
        vXmlNode.InnerText = strMess
        Mitetia.Logging.bfLogging.Write("main::ThrowSoapException", "{e}", strMess)
        ' Uses HttpContext.Current for the fault actor, so it must be called while a web request
        ' is being served.
        Throw New SoapException(strMess, SoapException.ClientFaultCode,
            Web.HttpContext.Current.Request.Url.AbsoluteUri, vXmlNode)
    End Sub

End Class

'********************************** Client WS basic class (vitual)
Public MustInherit Class CWsClt
    Inherits CWs

    ''' <summary>
    ''' Process-wide counter behind Id(); each exchange takes the next value, starting at 0.
    ''' </summary>
    Public Shared m_gId As Integer = 0
    ''' <summary>
    ''' -1 logs full request and reply on success; any other value truncates both, e.g. 200 keeps
    ''' the first 200 characters. Error logs always show them in full.
    ''' </summary>
    Public Shared m_giLogLenMaxParam As Integer = -1
    '*****
    Public m_dwToMsec As Integer = 30000
    ''' <summary>
    ''' m_strSession carries the session cookie text between calls in CWsCltAspx.
    ''' </summary>
    Public m_strUrl, m_strSession As String
    Public m_vCWsCltSc2Ip As CWsCltSc2Ip

    Public Sub New()
        ' One builder per client, reused for every request; CWsCltAspx also hands it to its CHttp.
        m_vStringBuilderRes = New Text.StringBuilder(1024)
    End Sub

    '*** control exchange WS
    Public Function Exchange(ByVal strFunc As String, ByVal strParamIn As String) As String
        ' Errors from an earlier exchange are dropped so item 0 of m_vArrayListCError always
        ' belongs to this call.
        Dim strParamInRes As String
        Try
            'Init global or property exchange error
            m_vArrayListCError = Nothing
            '*********************************
            '*****   DEFINISCE STATO CORRENTE
            '*********************************
            'libera buffer code
            m_vStringBuilderRes.Length = 0
            ' Cleared so the Catch can tell whether any reply text arrived.
            m_strParamOut = ""
            'id
            m_strId = Id()
            ' The id and function name are kept because XmlCheck requires the reply to echo both.
            m_strFunc = strFunc
            '*********************************
            '*****   exchange request IN XML-STRING CWsClt::ExchangeComm -> exchange OUT XML-STRING se OK
            '*********************************
            m_vStringBuilderRes.AppendFormat("<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}""><header host=""{4}""/><param>",
                    m_strNs, m_strVer, m_strId, m_strFunc, CWs.m_gstrHost)
            strParamInRes = ParamIn(strParamIn)
            ' The request takes the form <req xmlns="ns" version="0.1" id="7" func="fAuth"><header
            ' host="h"/><param>…</param></req>, with the caller's text inside param after ParamIn.
            m_vStringBuilderRes.AppendFormat("{0}</param></req>", strParamInRes)
            ' Copied out before Exchange1, because CWsCltAspx's CHttp clears this same builder
            ' while reading the reply.
            m_strParamIn = m_vStringBuilderRes.ToString()
            Exchange1()
            '*********************************
            '*****   CHECK SINTASSI GENERALE RESPONSE IN XML-STRING -> XmlRoot returned
            '*********************************
            XmlCheck()
            ' Reaches this line only after XmlCheck, which leaves m_vXmlElement on the reply's
            ' param element.
            Exchange = XmlElemGetWithnoDefaultNs(m_vXmlElement, False)
            LogExch(False)
        Catch ex As Exception
            ' When the reply supplied no host, the URL's host is used so the error log names the
            ' target.
            If (m_strHost = "UNK") Then
                Dim uri As Uri = New Uri(m_strUrl)
                m_strHost = uri.Host
            End If
            ThrowCError(New CError("err.gen", "", "in WS Exchange", "general", ex.Message), True, False)
            ' When no reply text came back, the first recorded error fills the OUT part of the
            ' error log.
            If (m_strParamOut = "") Then m_strParamOut = m_vArrayListCError.Item(0).ToString()
            LogExch(True)
            ' The message carries the first recorded error, so callers see the most specific
            ' cause.
            Throw New Exception(String.Format("Exception in calling WS {0}:{1} {2}", m_strName, m_strFunc, m_vArrayListCError.Item(0)))
        End Try
    End Function

    'controlla ticket and eventualmente lo recupera -- riprova exchagne in caso di necessity authentication, se previsto
    Public Function ExchangeCheck(ByVal strFunc As String, ByVal strParamIn As String) As Xml.XmlElement
        ' bCkTicket marks that the next pass must fetch tickets; dw counts passes.
        Dim bCkTicket As Boolean
        Dim dw As Integer
        Dim ce As CError = Nothing
        While (True)
            Try
                m_vArrayListCError = Nothing
                Dim strParamInAp As String = ""
                ' On the retry, the auth error's detail is taken as a comma-separated list of
                ' services and passed to fTicketsGet. With detail "a,b", an artifacts element
                ' holding one artifact per service is put before the caller's parameters.
                If (bCkTicket) Then
                    ' m_vCWsCltSc2Ip must be set before an auth failure can be retried, since
                    ' tickets come from it.
                    strParamInAp = m_vCWsCltSc2Ip.fTicketsGet(ce.m_strDetail)
                End If
                bCkTicket = False
                Exchange(strFunc, strParamInAp & strParamIn)
                ' Returns the reply's param element as left by XmlCheck.
                Return m_vXmlElement
            Catch ex2 As Exception
                'in case di errore exchange controllo tipoe error and analisce if authentication necessaria and is riuscito a recuperare il ticket (a run di retry)
                'in ogni caso, send eventuale eccezione originaria, senza informazioni perse
                If (m_vArrayListCError IsNot Nothing AndAlso m_vArrayListCError.Count > 0) Then
                    ' Only the first recorded error decides whether the failure is the retryable
                    ' "missing artifacts" case.
                    ce = DirectCast(m_vArrayListCError.Item(0), CError)
                    ' Only the first failure fetches tickets; the retry's failure is thrown.
                    If (ce.m_strObjectName.StartsWith("err.auth") And ce.m_strDescr = "missing artifacts" And dw = 0) Then
                        bCkTicket = True
                    Else
                        Throw New Exception("ExchangeCheck::" & strFunc & ":" & ce.m_strDescr)
                    End If
                Else
                    Throw New Exception("ExchangeCheck::" & strFunc & ":" & ex2.Message)
                End If
            Finally
            End Try
            dw += 1
            ' The retry returns or throws, so the loop never gets past dw = 1.
            If (Not bCkTicket Or dw > 1) Then Exit While
        End While
        Return Nothing
    End Function

    '**************************** LOG exchange (escluso exchange request )
    Public Overrides Sub LogExch(ByVal bErr As Boolean)
        ' Errors are logged with request and reply in full, ignoring m_giLogLenMaxParam.
        If (bErr) Then
            Mitetia.Logging.bfLogging.WriteFmt("CWsClt::Exchange", "{e}",
                "WS ERROR {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]",
                m_strName, m_strFunc, CWs.m_gstrHost, m_strHost, m_strParamIn, m_strParamOut)
        Else
            Dim strParamIn, strParamOut As String
            If (m_giLogLenMaxParam = -1) Then
                strParamIn = m_strParamIn
                strParamOut = m_strParamOut
            Else
                ' Math.Min keeps Substring within range for strings shorter than the limit.
                strParamIn = m_strParamIn.Substring(0, Math.Min(m_strParamIn.Length, m_giLogLenMaxParam))
                strParamOut = m_strParamOut.Substring(0, Math.Min(m_strParamOut.Length, m_giLogLenMaxParam))
            End If
            Mitetia.Logging.bfLogging.WriteFmt("CWsClt::Exchange", "",
                "WS {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]",
                m_strName, m_strFunc, CWs.m_gstrHost, m_strHost, strParamIn, strParamOut)
        End If
    End Sub

    '******************************************** Check validity response XML
    Public Sub XmlCheck()
        Dim strVal As String
        Dim ce As New CError()
        Dim vXmlDocument As New Xml.XmlDocument()
        Try
            '*** LOAD STRING IN OBJECT XMLDOM
            vXmlDocument.LoadXml(m_strParamOut)
            ' On a parse failure an err.xml.syntax error is recorded from the parser's message.
            m_vXmlElement = vXmlDocument.DocumentElement
        Catch ex As Exception
            ThrowCError(New CError("err.xml.syntax", "", "xml parsing of the response", "bad syntax", ex.Message), , True)
        End Try

        '*****  check sintassi valida
        '***** get root element
        m_vXmlNamespaceManager = New Xml.XmlNamespaceManager(vXmlDocument.NameTable)
        ' Prefix "a" is bound to m_strNs; every XPath here and in CWsCltSc2Ip depends on it, so
        ' reply elements must be in that namespace.
        m_vXmlNamespaceManager.AddNamespace("a", m_strNs)
        ' One CError is reused for each check below; only the fields each check needs are changed.
        ce.m_strObjectName = "err.xml.valid"
        ce.m_strCtxt = "general validation of the response"
        ce.m_strDescr = "the XML is not valid"
        '*** FORCE XML ROOT RES /a:res OR SPECIFIC ROOT ELEMENT
        m_vXmlElement = DirectCast(SelectSingleNodeCheck(ce, "/a:res", , , True), Xml.XmlElement)

        '** get errors, se presente -- dwispose  and forza eccezzione
        Dim vXmlElementAp As Xml.XmlElement = DirectCast(m_vXmlElement.SelectSingleNode("a:errors", m_vXmlNamespaceManager), Xml.XmlElement)
        ' An errors element means the call failed. XmlCheckError records each listed error, then
        ' one more general error is raised, so an errors element with no children still ends the
        ' exchange in an error.
        If (vXmlElementAp IsNot Nothing) Then
            m_vXmlElement = vXmlElementAp
            Me.XmlCheckError()
            ce.m_strObjectName = "err.gen"
            ce.m_strDescr = "the errors element is empty"
            ThrowCError(ce, True, True)
        End If

        '*** check version and consistence id
        strVal = SelectSingleNodeCheck(ce, "@version", , , True).Value
        ' Version, id and function must all match what was sent; the id check ties the reply to
        ' this exchange's counter value.
        If (strVal <> m_strVer) Then
            ce.m_strObjectName &= ".version"
            ce.m_strDescr = "bad version"
            ce.m_strDetail = m_strVer & " expected but " & strVal & " received"
            ThrowCError(ce, , True)
        End If
        strVal = SelectSingleNodeCheck(ce, "@id", , , True).Value
        If (strVal <> m_strId) Then
            ce.m_strDescr = "bad id"
            ce.m_strDetail = m_strId & " expected but " & strVal & " received"
            ThrowCError(ce, , True)
        End If
        strVal = SelectSingleNodeCheck(ce, "@func", , , True).Value
        If (strVal <> m_strFunc) Then
            ce.m_strDescr = "bad function"
            ce.m_strDetail = m_strFunc & " expected but " & strVal & " received"
            ThrowCError(ce, , True)
        End If
        ' The server's host from the reply header is kept for the exchange log.
        m_strHost = SelectSingleNodeCheck(ce, "a:header/@host", , , True).Value
        '*** SET STATO FINAL XML RES param xml element
        m_vXmlElement = DirectCast(m_vXmlElement.SelectSingleNode("a:param", m_vXmlNamespaceManager), Xml.XmlElement)
    End Sub

    '*** raise an error CError based on xml param ** parametro XmlElement element errore OPZIONALE
    Public Sub XmlCheckError()
        Dim vXmlElementError As Xml.XmlElement
        ' Each child must contain objectName, src, ctxt, descr and detail in m_strNs, and each
        ' becomes one recorded CError.
        For Each vXmlElementError In m_vXmlElement.ChildNodes
            Dim ce As New CError()
            ce.m_strObjectName = SelectSingleNodeCheck(Nothing, "a:objectName", , vXmlElementError, True).InnerText
            ce.m_strSrc = SelectSingleNodeCheck(Nothing, "a:src", , vXmlElementError, True).InnerText
            ce.m_strCtxt = SelectSingleNodeCheck(Nothing, "a:ctxt", , vXmlElementError, True).InnerText
            ce.m_strDescr = SelectSingleNodeCheck(Nothing, "a:descr", , vXmlElementError, True).InnerText
            ce.m_strDetail = SelectSingleNodeCheck(Nothing, "a:detail", , vXmlElementError, True).InnerText
            '*** ACCUMULA gli error e receives the presente exchange error
            ThrowCError(ce)
        Next
    End Sub

    'basic exchange -> setta m_strParamOut
    Sub Exchange1()
        ' Every transport failure becomes an err.ws error whose context names the URL.
        Dim ce As New CError()
        Try
            ce.m_strObjectName &= "err.ws"
            ce.m_strCtxt = "WS Exchange to " + m_strUrl
            '*** client side WS invoke
            Try
                m_strParamOut = ExchangeComm(m_strParamIn, m_strUrl)
            Catch ex As SoapException
                ' A SOAP fault's detail XML is put into the message, so a message placed there by
                ' ThrowSoapException reaches the client.
                Throw New Exception("WS SoapException (" & ex.Detail.InnerXml & ")")
            Catch ex As Exception
                Throw New Exception("WS Exception (" & ex.Message & ")")
            End Try
        Catch ex As Exception
            ce.m_strDescr = ex.Message
            ThrowCError(ce, True, True)
        End Try
    End Sub

    'unique exchange id
    Public Function Id() As String
        Dim dw As Integer
        ' The lock makes read-and-increment one step, so concurrent exchanges never get the same
        ' id; values come out as "0", "1", "2"…
        SyncLock GetType(CWsClt)
            dw = m_gId : m_gId = m_gId + 1
        End SyncLock
        Id = CStr(dw)
    End Function

    'fake exchange to be overwritten to perform real exchange
    Public MustOverride Function ExchangeComm(ByVal strReq As String, ByVal strUrl As String) As String

    'user overridable
    Public Overridable Function ParamIn(ByVal strParamIn As String) As String
        ' Default passes parameters through unchanged; a subclass may rewrite them before they go
        ' into the param element.
        Return strParamIn
    End Function
End Class

'********************************** Client implementation WS DotNet
Public Class CWsCltAsmx
    Inherits CWsClt

    Private Shared ReadOnly m_gvCHttp As New CHttp()
    Protected m_vCWsCltAsmx As New wsExchange.CWsSrv()
    Public Overrides Function ExchangeComm(ByVal strReq As String, ByVal strUrl As String) As String
        'exchange client side WS
        m_vCWsCltAsmx.Timeout = m_dwToMsec
        m_vCWsCltAsmx.Url = strUrl
        ExchangeComm = m_vCWsCltAsmx.Exchange(strReq)
    End Function
End Class

'********************************** Client implementation WS http
Public Class CWsCltAspx
    Inherits CWsClt

    ''' <summary>
    ''' Each client owns its own CHttp, so its cookie container and client certificate belong to
    ''' this client.
    ''' </summary>
    Public m_vCHttp As CHttp = New CHttp()

    Sub New()
        ' Both objects share one builder; CWsClt.Exchange copies the request out of it before
        ' CHttp clears it for the reply.
        m_vCHttp.m_vStringBuilder = m_vStringBuilderRes
    End Sub

    Public Overrides Function ExchangeComm(ByVal strReq As String, ByVal strUrl As String) As String
        'exchange client side WS
        m_vCHttp.m_dwToMsec = m_dwToMsec
        ' The session text goes in and is copied back after the call, so it carries over between
        ' exchanges.
        m_vCHttp.m_strSession = m_strSession
        ExchangeComm = m_vCHttp.Exchange(strReq, strUrl)
        m_strSession = m_vCHttp.m_strSession
    End Function
End Class

'********************************** WS Client Advantech basato su exchange aspx
Public Class CWsCltSc2Ip
    Inherits CWsCltAspx

    '*** GESTIONE CREDENZIALI/TOKEN (map official departments/subofficial/user -- authenticated user )
    'map official departments/subofficial/user -- authenticated user
    Public m_aastrOSoUsr As String()()
    ''' <summary>
    ''' The callback fills the device id, authentication class, client certificate, user and
    ''' password by reference. Auth passes the CHttp certificate field, so a certificate set here is
    ''' used by later requests.
    ''' </summary>
    Public Delegate Sub dgAuth(ByRef strMid As String, ByRef strClsInst As String, ByRef vX509Certificate As Security.Cryptography.X509Certificates.X509Certificate, ByRef strUser As String, ByRef strPw As String)
    Public m_vdgAuth As dgAuth
    ''' <summary>
    ''' Chooses one "office/subOffice" from the list when more than one is available.
    ''' </summary>
    Public Delegate Function dgOso(ByVal astrOso As String()()) As String
    Public m_vdgOso As dgOso

    Sub New()
        '*** set info interface
        m_strName = "wsSc2Ip"
        ' Name, version and namespace go into every request and are checked against every reply.
        m_strErrSrcDefault = String.Format("Sc2Ip ({0})", Environment.MachineName)
        m_strVer = "0.1"
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/ip/wsSc2Ip"
    End Sub

    ''' <summary>
    ''' Callers see only the first error's description; fTicketGet compares it with "not
    ''' authenticated". When no error was recorded, the exception is dropped and an empty string is
    ''' returned.
    ''' </summary>
    Public Overloads Function Exchange(ByVal strFunc As String, ByVal strParamIn As String) As String
        Dim ce As CError
        Exchange = ""
        Try
            Exchange = MyBase.Exchange(strFunc, strParamIn)
        Catch ex As Exception
            If (m_vArrayListCError IsNot Nothing AndAlso m_vArrayListCError.Count > 0) Then
                ce = DirectCast(m_vArrayListCError.Item(0), CError)
                'don't replace with throw new exception(strerrfmt)
                Throw New Exception(ce.m_strDescr)
            End If
        End Try
    End Function

    '*** fAuth
    Public Sub fAuthExtern(ByVal strScope As String, ByVal strToken As String, ByVal strMid As String)
        ' HtmlEncode keeps the values from closing the attribute or element they are inserted
        ' into; the scope becomes authClsInst EXT[scope].
        Dim strParamIn As String = String.Format("<credential authClsInst=""EXT[{0}]"" id=""{1}""/><info step=""0"" devId=""{2}""></info>",
            System.Web.HttpUtility.HtmlEncode(strScope), System.Web.HttpUtility.HtmlEncode(strToken), System.Web.HttpUtility.HtmlEncode(strMid))
        ' The reply is not used; success is shown by no exception being raised.
        strParamIn = Exchange("fAuth", strParamIn)
    End Sub

    Public Sub fAuthForm(ByVal strUser As String, ByVal strPw As String, ByVal strMid As String)
        ' The user name goes in the id attribute and the password as the info element's text, at
        ' step 0.
        Dim strParamIn As String = String.Format("<credential authClsInst=""FORM"" id=""{0}""/><info step=""0"" devId=""{1}"">{2}</info>",
            System.Web.HttpUtility.HtmlEncode(strUser), System.Web.HttpUtility.HtmlEncode(strMid), System.Web.HttpUtility.HtmlEncode(strPw))
        strParamIn = Exchange("fAuth", strParamIn)
    End Sub

    ''' <summary>
    ''' The certificate's name becomes the credential id, at step 1.
    ''' </summary>
    Public Sub fAuthPki(ByVal strAuthCls As String, ByVal strDn As String, ByVal strMid As String)
        strDn = System.Web.HttpUtility.HtmlEncode(strDn)
        Dim strParamIn As String = String.Format("<credential authClsInst=""{0}"" id=""{1}""/><info step=""1"" devId=""{2}""></info>",
            System.Web.HttpUtility.HtmlEncode(strAuthCls), strDn, System.Web.HttpUtility.HtmlEncode(strMid))
        strParamIn = Exchange("fAuth", strParamIn)
    End Sub

    '*** fSamlAuthnRequest
    Public Function fSamlAuthnRequest(ByVal strSp As String, ByVal strOso As String) As String
        '*** costruisce stringa saml AuthnRequest 
        Dim strParamIn As String = String.Format(Globalization.CultureInfo.InvariantCulture, "<samlp:AuthnRequest" &
            " xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol""" &
            " xmlns:ds=""http://www.w3.org/2000/09/xmldsig#""" &
            " xmlns=""urn:oasis:names:tc:SAML:2.0:assertion""" &
            " ID=""_{0}""" &
            " Version=""2.0""" &
            " IssueInstant=""{1:yyyy-MM-ddTHH:mm:ssZ}""><Issuer>{2}</Issuer><Subject><NameID Format=""urn:mitetia:pki:pi2:nameid-format:oso"">{3}</NameID></Subject></samlp:AuthnRequest>",
             System.Guid.NewGuid().ToString(), System.DateTime.UtcNow, System.Web.HttpUtility.HtmlEncode(strSp), System.Web.HttpUtility.HtmlEncode(strOso))
        ' ID is an underscore plus a new GUID, and IssueInstant is the current UTC time formatted
        ' with the invariant culture.
        strParamIn = Exchange("fSaml", strParamIn)
        Return Me.hlpXmlElemGetWithnoDefaultNs(m_vXmlElement, "", True)
    End Function

    '*** fOfficesSubOfficeSpGet
    Public Sub fOfficesSubOfficeSpGet(ByVal strSp As String)
        Dim dw As Integer
        ' The request asks for the office, subOffice and usr columns for the given service.
        Dim strParamIn As String = String.Format("<info office=""%"" subOffice=""%"" sp=""{0}"" columns=""office,subOffice,usr""/>", System.Web.HttpUtility.HtmlEncode(strSp))
        Me.Exchange("fOfficeSubOfficeSpGet", strParamIn)
        ' Each usr element is read as sitting two levels below its subOffice and four below its
        ' office, each with a name attribute.
        Dim vXmlNodeList As Xml.XmlNodeList = m_vXmlElement.SelectNodes("//a:usr", m_vXmlNamespaceManager)
        ' With no results the list is left untouched, so on a first call it stays Nothing and
        ' fTicketGet reports that no OSo exists.
        If (vXmlNodeList.Count = 0) Then Exit Sub
        ' Jagged array with one row per usr element, each row holding office, subOffice and usr.
        ReDim m_aastrOSoUsr(vXmlNodeList.Count - 1)
        dw = 0
        For Each vXmlElement As Xml.XmlElement In vXmlNodeList
            ReDim m_aastrOSoUsr(dw)(2)
            m_aastrOSoUsr(dw)(0) = DirectCast(vXmlElement.ParentNode.ParentNode.ParentNode.ParentNode, Xml.XmlElement).GetAttribute("name")
            m_aastrOSoUsr(dw)(1) = DirectCast(vXmlElement.ParentNode.ParentNode, Xml.XmlElement).GetAttribute("name")
            m_aastrOSoUsr(dw)(2) = vXmlElement.GetAttribute("name")
            dw += 1
        Next
    End Sub

    '*** gestione ticket (authentication request -- retrieval ticket)
    '*** AUTHENTICATION if DEMAND
    Public Function fTicketGet(ByVal strSp As String, ByVal strOso As String) As String
        Dim bAuth As Boolean
        fTicketGet = ""
        While (True)
            Try
                ' An empty service name yields an empty ticket without contacting the server.
                If (strSp = "") Then Return ""
                If (strOso = "") Then
                    ' The list is fetched once per client and then reused on later calls.
                    If (m_aastrOSoUsr Is Nothing) Then Me.fOfficesSubOfficeSpGet(strSp)
                    If (m_aastrOSoUsr Is Nothing) Then Throw New Exception("no OSo for the credential")
                    ' Uses the first entry when it is the only one or when no chooser is set, e.g.
                    ' office "A" and subOffice "B" give "A/B".
                    If (m_aastrOSoUsr.Length = 1 OrElse m_vdgOso Is Nothing) Then
                        strOso = m_aastrOSoUsr(0)(0) & "/" & m_aastrOSoUsr(0)(1)
                    Else
                        strOso = m_vdgOso.Invoke(m_aastrOSoUsr)
                    End If
                End If
                Return Me.fSamlAuthnRequest(strSp, strOso)
            Catch ex As Exception
                ' One authentication a call: still not authenticated after it is an error.
                If (ex.Message <> "not authenticated" OrElse bAuth) Then
                    Throw New Exception(String.Format("fTicketGet SP={0} strOso={1} err={2}", strSp, strOso, ex.Message))
                Else
                    'perform authentication
                    bAuth = True
                    ' After authenticating, the loop repeats the whole request once.
                    Me.Auth()
                End If
            End Try
        End While
    End Function

    '*** AUTHENTICATION and RETRY on request
    Public Function fTicketsGet(ByVal strSps As String) As String
        fTicketsGet = "<artifacts>"
        Dim strSp As String
        ' Names are split on commas without trimming, so "a, b" asks for " b"; each ticket's text
        ' is inserted as is.
        For Each strSp In strSps.Split(","c)
            fTicketsGet &= String.Format("<artifact sp=""{0}"">{1}</artifact>", System.Web.HttpUtility.HtmlEncode(strSp), Me.fTicketGet(strSp, ""))
        Next
        fTicketsGet &= "</artifacts>"
    End Function

    '*** Authentication (external -- form -- pki )
    Sub Auth()
        ' Defaults are empty so the callback only needs to fill the fields its method uses.
        Dim strMid As String = ""
        Dim strClsInst As String = ""
        Dim strUser As String = ""
        Dim strPw As String = ""
        ' m_vdgAuth must be set before authentication can run.
        m_vdgAuth.Invoke(strMid, strClsInst, Me.m_vCHttp.m_vX509Certificate, strUser, strPw)
        ' FORM sends the user name and password. Any other class first fetches frmHello.aspx with
        ' an empty request to start a session, e.g. "exts-app/ws.aspx" becomes
        ' "app/frmHello.aspx", then authenticates with the certificate, which the callback must
        ' have supplied.
        If (strClsInst = "FORM") Then
            Me.fAuthForm(strUser, strPw, strMid)
        Else
            'session initialization
            Me.ExchangeComm("", Me.m_strUrl.Replace("ws.aspx", "frmHello.aspx").Replace("exts-", ""))
            Me.fAuthPki(strClsInst, Win32.Capi.CCert.NameGet(Me.m_vCHttp.m_vX509Certificate.GetRawCertData, True, Nothing, 2), strMid)
        End If
    End Sub

End Class
