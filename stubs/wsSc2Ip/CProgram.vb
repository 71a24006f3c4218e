' Stand-in for the identity provider's wsSc2Ip web service, a sign-in service not to be had here.
' It serves on 127.0.0.1 (plain HTTP/1.1) what layer 1 calls: POST <path>/ws.aspx with the wsSc2Ip req
' documents fAuth (FORM: user and password; PKI: the certificate's subject after a GET of
' frmHello.aspx in the same session), fOfficeSubOfficeSpGet, fSaml (a SAML 2.0 Response to the
' AuthnRequest, unsigned), fSpUrlGet, fLogout; sessions by the ASP.NET_SessionId cookie. Users,
' their offices and the service providers come from wsSc2Ip.xml.
'   usage: wsSc2Ip.exe [port (8090)] [config file (wsSc2Ip.xml beside the program)]
Imports System.Net
Imports System.Text

Namespace wsSc2Ip

    Public Class CProgram
        Public Shared Sub Main(ByVal args As String())
            Dim iPort = If(args.Length > 0, CInt(args(0)), 8090)
            Dim strCfg = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wsSc2Ip.xml"))
            Dim vCIp As New CIp(strCfg)
            vCIp.Run(String.Format("http://127.0.0.1:{0}/", iPort))
        End Sub
    End Class

    Public Class CIp
        Friend Const STR_NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/wsSc2Ip"
        Friend Const STR_COOKIE As String = "ASP.NET_SessionId"

        Private Class CSess
            Public m_bHello As Boolean
            Public m_vXmlElementUser As XmlElement
            Public m_strDevId As String
        End Class

        Private m_vXmlDocumentCfg As New XmlDocument()
        Private m_vDictionarySess As New Dictionary(Of String, CSess)
        Private m_vXmlNamespaceManager As XmlNamespaceManager

        Public Sub New(ByVal strCfg As String)
            m_vXmlDocumentCfg.Load(strCfg)
        End Sub

        ' A plain HTTP/1.1 server on a TcpListener, one connection at a time, each closed after its
        ' answer: HttpListener under Mono refuses a Cookie header holding "$Port" with no value, as
        ' .NET's CookieContainer sends for a cookie whose Port was set to "".
        Public Sub Run(ByVal strPrefix As String)
            Dim vUri As New Uri(strPrefix)
            Dim vTcpListener As New Sockets.TcpListener(IPAddress.Loopback, vUri.Port)
            vTcpListener.Start()
            Console.WriteLine("listening " & strPrefix)
            Do
                Using vTcpClient = vTcpListener.AcceptTcpClient()
                    Try
                        Handle(vTcpClient.GetStream())
                    Catch ex As Exception
                        Console.WriteLine("error " & ex.Message)
                    End Try
                End Using
            Loop
        End Sub

        Private Sub Handle(ByVal vStream As IO.Stream)
            vStream.ReadTimeout = 30000
            Dim strHead = "", iByte As Integer
            Dim vMemoryStream As New IO.MemoryStream()
            Do
                iByte = vStream.ReadByte()
                If iByte < 0 Then Return
                vMemoryStream.WriteByte(CByte(iByte))
                strHead = Encoding.ASCII.GetString(vMemoryStream.ToArray())
            Loop Until strHead.EndsWith(vbCrLf & vbCrLf)
            Dim astrLine = strHead.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim astrReq = astrLine(0).Split(" "c)
            Dim strMethod = astrReq(0), strPath = astrReq(1).Split("?"c)(0).ToLowerInvariant()
            Dim iLen = 0, strSess = ""
            For Each strLine In astrLine.Skip(1)
                Dim iColon = strLine.IndexOf(":"c)
                Dim strName = strLine.Substring(0, iColon).Trim().ToLowerInvariant(), strVal = strLine.Substring(iColon + 1).Trim()
                If strName = "content-length" Then iLen = CInt(strVal)
                If strName = "expect" AndAlso strVal.ToLowerInvariant() = "100-continue" Then vStream.Write(Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf), 0, 25)
                If strName = "cookie" Then
                    For Each strPart In strVal.Split(";"c, ","c)
                        If strPart.Trim().StartsWith(STR_COOKIE & "=") Then strSess = strPart.Trim().Substring(STR_COOKIE.Length + 1)
                    Next
                End If
            Next
            Dim aByteBody(iLen - 1) As Byte, iRead = 0
            While iRead < iLen
                Dim i = vStream.Read(aByteBody, iRead, iLen - iRead)
                If i <= 0 Then Return
                iRead += i
            End While

            Dim vCSess As CSess = Nothing, strSetCookie = ""
            If Not m_vDictionarySess.TryGetValue(strSess, vCSess) Then
                ' A missing or unknown cookie starts a new session. Its id is 32 hex digits and
                ' the cookie carries only path=/, whereas ASP.NET session state issues
                ' 24-character ids and marks the cookie HttpOnly. Sessions here stay in the
                ' dictionary until the process ends, whereas ASP.NET drops them after its session
                ' timeout (20 minutes by default).
                strSess = Guid.NewGuid().ToString("N")
                vCSess = New CSess()
                m_vDictionarySess(strSess) = vCSess
                strSetCookie = String.Format("Set-Cookie: {0}={1}; path=/" & vbCrLf, STR_COOKIE, strSess)
            End If

            Dim strOut As String, strStatus = "200 OK", strType = "text/xml; charset=utf-8"
            If strPath.EndsWith("/frmhello.aspx") Then
                vCSess.m_bHello = True
                strType = "text/html; charset=utf-8"
                strOut = "<html><body>hello</body></html>"
            ElseIf strPath.EndsWith("/ws.aspx") AndAlso strMethod = "POST" Then
                strOut = Exchange(Encoding.UTF8.GetString(aByteBody), vCSess)
            Else
                strStatus = "404 Not Found"
                strOut = "not found"
            End If
            Console.WriteLine("{0} {1} -> {2}", strMethod, astrReq(1), strStatus)
            Dim aByte = Encoding.UTF8.GetBytes(strOut)
            Dim aByteHead = Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 {0}" & vbCrLf & "Content-Type: {1}" & vbCrLf & "Content-Length: {2}" & vbCrLf & "{3}Connection: close" & vbCrLf & vbCrLf, strStatus, strType, aByte.Length, strSetCookie))
            vStream.Write(aByteHead, 0, aByteHead.Length)
            vStream.Write(aByte, 0, aByte.Length)
            vStream.Flush()
        End Sub

        Private Function Exchange(ByVal strReq As String, ByVal vCSess As CSess) As String
            Dim strVer = "0.1", strId = "", strFunc = ""
            Dim vStringBuilder As New StringBuilder()
            Dim strObjectName = "err.gen", strErr As String = Nothing
            Try
                Dim vXmlDocument As New XmlDocument()
                vXmlDocument.LoadXml(strReq)
                m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDocument.NameTable)
                m_vXmlNamespaceManager.AddNamespace("a", STR_NS)
                m_vXmlNamespaceManager.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")
                m_vXmlNamespaceManager.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
                Dim vXmlElement = CType(vXmlDocument.SelectSingleNode("/a:req", m_vXmlNamespaceManager), XmlElement)
                If vXmlElement Is Nothing Then Throw New Exception("no req element in " & STR_NS)
                strVer = vXmlElement.GetAttribute("version")
                strId = vXmlElement.GetAttribute("id")
                strFunc = vXmlElement.GetAttribute("func")
                Dim vXmlElementParam = CType(vXmlElement.SelectSingleNode("a:param", m_vXmlNamespaceManager), XmlElement)
                If vXmlElementParam Is Nothing Then Throw New Exception("no param")
                If strFunc <> "fAuth" AndAlso vCSess.m_vXmlElementUser Is Nothing Then
                    strObjectName = "err.auth"
                    Throw New Exception("not authenticated")
                End If
                Select Case strFunc
                    Case "fAuth"
                        strObjectName = "err.auth"
                        auth(vXmlElementParam, vCSess, vStringBuilder)
                    Case "fOfficeSubOfficeSpGet" : officeSubOfficeSpGet(vXmlElementParam, vCSess, vStringBuilder)
                    Case "fSaml" : saml(vXmlElementParam, vCSess, vStringBuilder)
                    Case "fSpUrlGet"
                        Dim strSp = attrGet(vXmlElementParam, "a:info", "sp")
                        vStringBuilder.AppendFormat("<info sp=""{0}"" url=""{1}""/>", esc(strSp), esc(spGet(strSp).GetAttribute("url")))
                    Case "fLogout"
                        vCSess.m_vXmlElementUser = Nothing
                        vCSess.m_bHello = False
                        vStringBuilder.Append("<info/>")
                    Case Else
                        Throw New Exception("unknown function " & strFunc)
                End Select
            Catch ex As Exception
                strErr = ex.Message
            End Try

            Dim vStringBuilderRes As New StringBuilder()
            vStringBuilderRes.AppendFormat("<?xml version=""1.0"" encoding=""utf-8"" ?><res xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}""><header host=""{4}""/>",
                                           STR_NS, esc(strVer), esc(strId), esc(strFunc), esc(Environment.MachineName))
            If strErr Is Nothing Then
                vStringBuilderRes.Append("<param>").Append(vStringBuilder.ToString()).Append("</param>")
            Else
                vStringBuilderRes.AppendFormat("<errors><error><objectName>{0}</objectName><src>wsSc2Ip ({1})</src><ctxt>processing {2}</ctxt><descr>{3}</descr><detail/></error></errors>",
                                               strObjectName, esc(Environment.MachineName), esc(strFunc), esc(strErr))
            End If
            Return vStringBuilderRes.Append("</res>").ToString()
        End Function

        ' FORM: id is the user, the info text the password; PKI[...]: id is the subject, matched by CN
        Private Sub auth(ByVal vXmlElementParam As XmlElement, ByVal vCSess As CSess, ByVal vStringBuilder As StringBuilder)
            Dim strCls = attrGet(vXmlElementParam, "a:credential", "authClsInst")
            Dim strId = attrGet(vXmlElementParam, "a:credential", "id")
            Dim vXmlElementInfo = CType(vXmlElementParam.SelectSingleNode("a:info", m_vXmlNamespaceManager), XmlElement)
            Dim vXmlElementUser As XmlElement
            vCSess.m_vXmlElementUser = Nothing
            If strCls = "FORM" Then
                vXmlElementUser = userGet("name", strId)
                If vXmlElementUser Is Nothing OrElse vXmlElementUser.GetAttribute("pw") <> vXmlElementInfo.InnerText Then Throw New Exception("authentication failed")
            ElseIf strCls.StartsWith("PKI[") Then
                If Not vCSess.m_bHello Then Throw New Exception("no client certificate session")
                Dim strCn = ""
                For Each strPart In strId.Split(","c)
                    If strPart.Trim().StartsWith("CN=", StringComparison.OrdinalIgnoreCase) Then strCn = strPart.Trim().Substring(3)
                Next
                vXmlElementUser = userGet("cn", strCn)
                If vXmlElementUser Is Nothing Then Throw New Exception("authentication failed")
            Else
                Throw New Exception("unknown authClsInst " & strCls)
            End If
            vCSess.m_vXmlElementUser = vXmlElementUser
            vCSess.m_strDevId = vXmlElementInfo.GetAttribute("devId")
            vStringBuilder.AppendFormat("<info status=""authenticated"" user=""{0}""/>", esc(vXmlElementUser.GetAttribute("name")))
        End Sub

        ' the signed-in user's office/suboffice/usr rows, "%" matching all
        Private Sub officeSubOfficeSpGet(ByVal vXmlElementParam As XmlElement, ByVal vCSess As CSess, ByVal vStringBuilder As StringBuilder)
            Dim strOffice = attrGet(vXmlElementParam, "a:info", "office")
            Dim strSubOffice = attrGet(vXmlElementParam, "a:info", "subOffice")
            spGet(attrGet(vXmlElementParam, "a:info", "sp"))
            vStringBuilder.Append("<offices>")
            For Each vXmlElementOffice As XmlElement In vCSess.m_vXmlElementUser.SelectNodes("office")
                If strOffice <> "%" AndAlso strOffice <> vXmlElementOffice.GetAttribute("name") Then Continue For
                vStringBuilder.AppendFormat("<office name=""{0}""><suboffices>", esc(vXmlElementOffice.GetAttribute("name")))
                For Each vXmlElementSub As XmlElement In vXmlElementOffice.SelectNodes("suboffice")
                    If strSubOffice <> "%" AndAlso strSubOffice <> vXmlElementSub.GetAttribute("name") Then Continue For
                    vStringBuilder.AppendFormat("<suboffice name=""{0}""><usrs><usr name=""{1}""/></usrs></suboffice>", esc(vXmlElementSub.GetAttribute("name")), esc(vXmlElementSub.GetAttribute("usr")))
                Next
                vStringBuilder.Append("</suboffices></office>")
            Next
            vStringBuilder.Append("</offices>")
        End Sub

        ' answers an AuthnRequest (Issuer: the sp, NameID: office/suboffice) with a Response
        ' whose assertion names the user's usr in that suboffice, for the sp, valid 5 minutes
        Private Sub saml(ByVal vXmlElementParam As XmlElement, ByVal vCSess As CSess, ByVal vStringBuilder As StringBuilder)
            Dim vXmlElementReq = CType(vXmlElementParam.SelectSingleNode("samlp:AuthnRequest", m_vXmlNamespaceManager), XmlElement)
            If vXmlElementReq Is Nothing Then Throw New Exception("no AuthnRequest")
            Dim strSp = vXmlElementReq.SelectSingleNode("saml:Issuer", m_vXmlNamespaceManager).InnerText
            Dim astrOso = vXmlElementReq.SelectSingleNode("saml:Subject/saml:NameID", m_vXmlNamespaceManager).InnerText.Split("/"c)
            spGet(strSp)
            If astrOso.Length <> 2 Then Throw New Exception("bad office/suboffice")
            Dim vXmlElementSub = CType(vCSess.m_vXmlElementUser.SelectSingleNode(String.Format("office[@name='{0}']/suboffice[@name='{1}']", astrOso(0).Replace("'", ""), astrOso(1).Replace("'", ""))), XmlElement)
            If vXmlElementSub Is Nothing Then Throw New Exception("office/suboffice not granted")
            Dim dt = DateTime.UtcNow
            vStringBuilder.AppendFormat("<samlp:Response xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns=""urn:oasis:names:tc:SAML:2.0:assertion"" ID=""_{0}"" InResponseTo=""{1}"" Version=""2.0"" IssueInstant=""{2:yyyy-MM-ddTHH:mm:ssZ}"">" &
                "<Issuer>wsSc2Ip</Issuer><samlp:Status><samlp:StatusCode Value=""urn:oasis:names:tc:SAML:2.0:status:Success""/></samlp:Status>" &
                "<Assertion ID=""_{3}"" Version=""2.0"" IssueInstant=""{2:yyyy-MM-ddTHH:mm:ssZ}""><Issuer>wsSc2Ip</Issuer><Subject><NameID>{4}</NameID></Subject>" &
                "<Conditions NotBefore=""{2:yyyy-MM-ddTHH:mm:ssZ}"" NotOnOrAfter=""{5:yyyy-MM-ddTHH:mm:ssZ}""><AudienceRestriction><Audience>{6}</Audience></AudienceRestriction></Conditions>" &
                "<AttributeStatement><Attribute Name=""oso""><AttributeValue>{7}</AttributeValue></Attribute><Attribute Name=""devId""><AttributeValue>{8}</AttributeValue></Attribute></AttributeStatement></Assertion></samlp:Response>",
                Guid.NewGuid().ToString("N"), esc(vXmlElementReq.GetAttribute("ID")), dt, Guid.NewGuid().ToString("N"), esc(vXmlElementSub.GetAttribute("usr")),
                dt.AddMinutes(5), esc(strSp), esc(astrOso(0) & "/" & astrOso(1)), esc(vCSess.m_strDevId))
        End Sub

        Private Function userGet(ByVal strAttr As String, ByVal strVal As String) As XmlElement
            For Each vXmlElement As XmlElement In m_vXmlDocumentCfg.DocumentElement.SelectNodes("user")
                If strVal <> "" AndAlso vXmlElement.GetAttribute(strAttr) = strVal Then Return vXmlElement
            Next
            Return Nothing
        End Function

        Private Function spGet(ByVal strSp As String) As XmlElement
            For Each vXmlElement As XmlElement In m_vXmlDocumentCfg.DocumentElement.SelectNodes("sp")
                If vXmlElement.GetAttribute("name") = strSp Then Return vXmlElement
            Next
            Throw New Exception("unknown sp " & strSp)
        End Function

        Private Function attrGet(ByVal vXmlElementParam As XmlElement, ByVal strPath As String, ByVal strAttr As String) As String
            Dim vXmlElement = CType(vXmlElementParam.SelectSingleNode(strPath, m_vXmlNamespaceManager), XmlElement)
            If vXmlElement Is Nothing Then Throw New Exception("no " & strPath.Substring(2))
            Return vXmlElement.GetAttribute(strAttr)
        End Function

        Private Shared Function esc(ByVal str As String) As String
            Return System.Security.SecurityElement.Escape(If(str, ""))
        End Function
    End Class

End Namespace
