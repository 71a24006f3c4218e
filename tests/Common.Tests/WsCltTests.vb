Imports Mitetia.Pki.Identity.Pi2.Common

''' <summary>J24 client side: CWsClt's check of a res, and the exchange over HTTP with ticket retry.</summary>
Public Class WsCltTests

    Private Const NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/wsSc2Ip"

    Private Class CWsCltTest
        Inherits CWsClt
        Public Overrides Function ExchangeComm(strReq As String, strUrl As String) As String
            Throw New NotSupportedException()
        End Function
    End Class

    Private Shared Function cltWith(strRes As String) As CWsCltTest
        Dim v As New CWsCltTest() With {.m_strNs = NS, .m_strVer = "0.1", .m_strId = "7", .m_strFunc = "fAuth"}
        v.m_strParamOut = strRes
        Return v
    End Function

    Private Const ERR As String = "<error><objectName>{0}</objectName><src>ip1</src><ctxt>auth</ctxt><descr>{1}</descr><detail>d</detail></error>"

    <Fact>
    Public Sub XmlCheckRaisesTheFirstErrorOfTheRes()
        Dim v = cltWith("<res xmlns=""" & NS & """ version=""0.1"" id=""7"" func=""fAuth""><header host=""h""/><errors>" &
            String.Format(ERR, "err.auth.ticket", "missing artifacts") & String.Format(ERR, "err.gen", "second") & "</errors></res>")
        Assert.Equal("missing artifacts", Assert.Throws(Of Exception)(Sub() v.XmlCheck()).Message)
        Dim ce = DirectCast(v.m_vArrayListCError(0), CError)
        Assert.Equal({"err.auth.ticket", "ip1", "auth", "d"}, {ce.m_strObjectName, ce.m_strSrc, ce.m_strCtxt, ce.m_strDetail})
    End Sub

    <Fact>
    Public Sub XmlCheckAcceptsAMatchingResAndRefusesAnotherId()
        Dim strRes = "<res xmlns=""" & NS & """ version=""0.1"" id=""7"" func=""fAuth""><header host=""ip-host""/><param><ok/></param></res>"
        Dim v = cltWith(strRes)
        v.XmlCheck()
        Assert.Equal("param", v.m_vXmlElement.LocalName)
        Assert.Equal("ip-host", v.m_strHost)
        Assert.Equal("<param ><ok /></param>", CWs.XmlElemGetWithnoDefaultNs(v.m_vXmlElement, False))
        v = cltWith(strRes.Replace("id=""7""", "id=""8"""))
        Assert.Equal("bad id", Assert.Throws(Of Exception)(Sub() v.XmlCheck()).Message)
        Assert.Equal("bad syntax", Assert.Throws(Of Exception)(Sub() cltWith("<res").XmlCheck()).Message)
    End Sub

    ''' <summary>
    ''' A loopback HTTP service answering req documents as the XML services do: the service at
    ''' urn:test:sp wants an artifact for sp1; the identity provider (wsSc2Ip) lists the user's
    ''' offices, takes a credential with fAuth and, once it has one, answers fSaml with an
    ''' artifact naming the office it was asked for.
    ''' </summary>
    Private Class CSrvTest
        Implements IDisposable
        Public ReadOnly m_vHttpListener As New Net.HttpListener()
        Public ReadOnly m_strUrl As String
        Public ReadOnly m_vListFunc As New List(Of String)
        Public m_strCredential As String

        Sub New()
            Dim vTcpListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            vTcpListener.Start()
            m_strUrl = String.Format("http://127.0.0.1:{0}/", CType(vTcpListener.LocalEndpoint, Net.IPEndPoint).Port)
            vTcpListener.Stop()
            m_vHttpListener.Prefixes.Add(m_strUrl)
            m_vHttpListener.Start()
            Dim vThread As New Threading.Thread(AddressOf serve) With {.IsBackground = True}
            vThread.Start()
        End Sub

        Private Sub serve()
            Try
                While True
                    Dim vCtx = m_vHttpListener.GetContext()
                    If vCtx.Request.HttpMethod = "GET" Then
                        m_vListFunc.Add("GET " & vCtx.Request.Url.AbsolutePath)
                        vCtx.Response.Close()
                        Continue While
                    End If
                    Dim vXmlDocument As New XmlDocument()
                    vXmlDocument.Load(vCtx.Request.InputStream)
                    Dim bSoap = vCtx.Request.Headers("SOAPAction") = """http://tempuri.org/Exchange"""
                    If bSoap Then vXmlDocument.LoadXml(vXmlDocument.SelectSingleNode("//*[local-name()='strXml']").InnerText)
                    Dim vReq = vXmlDocument.DocumentElement
                    Dim strFunc = vReq.GetAttribute("func")
                    SyncLock m_vListFunc
                        m_vListFunc.Add(strFunc)
                    End SyncLock
                    Dim strBody As String
                    Select Case strFunc
                        Case "fOfficeSubOfficeSpGet"
                            strBody = "<param><office name=""O1""><subOffices><subOffice name=""S1""><usrs><usr name=""u1""/></usrs></subOffice></subOffices></office></param>"
                        Case "fAuth"
                            Dim vCredential = CType(vReq.SelectSingleNode("//*[local-name()='credential']"), XmlElement)
                            m_strCredential = vCredential.GetAttribute("authClsInst") & ":" & vCredential.GetAttribute("id")
                            strBody = "<param/>"
                        Case "fSaml"
                            If m_strCredential Is Nothing Then
                                strBody = "<errors>" & String.Format(ERR, "err.auth", "not authenticated") & "</errors>"
                                Exit Select
                            End If
                            strBody = "<param>ART:" & vReq.SelectSingleNode("//*[local-name()='NameID']").InnerText & "</param>"
                        Case "fDeny"
                            strBody = "<errors>" & String.Format(ERR, "err.gen", "denied") & "</errors>"
                        Case Else
                            Dim vArtifact = vReq.SelectSingleNode("//*[local-name()='artifact'][@sp='sp1']")
                            strBody = If(vArtifact Is Nothing, "<errors>" & String.Format(ERR, "err.auth.sp", "missing artifacts").Replace("<detail>d", "<detail>sp1") & "</errors>",
                                "<param><got>" & vArtifact.InnerText & "</got></param>")
                    End Select
                    Dim strRes = String.Format("<res xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}""><header host=""srv""/>{4}</res>",
                        vReq.NamespaceURI, vReq.GetAttribute("version"), vReq.GetAttribute("id"), strFunc, strBody)
                    If bSoap Then strRes = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><ExchangeResponse xmlns=""http://tempuri.org/""><ExchangeResult>" &
                        Security.SecurityElement.Escape(strRes) & "</ExchangeResult></ExchangeResponse></soap:Body></soap:Envelope>"
                    Dim aByte = Text.Encoding.UTF8.GetBytes(strRes)
                    vCtx.Response.ContentType = "text/xml;charset=utf-8"
                    vCtx.Response.OutputStream.Write(aByte, 0, aByte.Length)
                    vCtx.Response.Close()
                End While
            Catch ex As Exception
                ' the listener was stopped
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_vHttpListener.Stop()
        End Sub
    End Class

    <Fact>
    Public Sub ExchangeCheckAuthenticatesAtTheIdpForTheTicketAndRetries()
        Dim vX509Certificate2 = CTestPki.certMake("CN=alice, O=Test", Nothing, Nothing)
        Using vCSrvTest As New CSrvTest()
            Dim vIdp As New CWsCltSc2Ip() With {.m_strUrl = vCSrvTest.m_strUrl & "ws.aspx", .m_dwToMsec = 10000}
            vIdp.m_vdgAuth = Sub(ByRef strMid As String, ByRef strClsInst As String, ByRef vX509Certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByRef strUser As String, ByRef strPw As String)
                                 strClsInst = "PKI"
                                 vX509Certificate = vX509Certificate2
                             End Sub
            Dim vClt As New CWsCltAspx() With {.m_strUrl = vCSrvTest.m_strUrl, .m_strNs = "urn:test:sp", .m_strVer = "1.0", .m_dwToMsec = 10000, .m_vCWsCltSc2Ip = vIdp}
            Dim vXmlElement = vClt.ExchangeCheck("fGet", "<q/>")
            Assert.Equal("ART:O1/S1", vXmlElement.InnerText)
            Assert.Equal({"fGet", "fOfficeSubOfficeSpGet", "fSaml", "GET /frmHello.aspx", "fAuth", "fSaml", "fGet"}, vCSrvTest.m_vListFunc)
            Assert.Equal("PKI:O=Test, CN=alice", vCSrvTest.m_strCredential)
            Assert.Equal("<param ><got>ART:O1/S1</got></param>", vClt.Exchange("fGet", "<artifacts><artifact sp=""sp1"">ART:O1/S1</artifact></artifacts>"))

            ' an error other than missing artifacts is not retried
            Assert.Equal("ExchangeCheck::fDeny:denied", Assert.Throws(Of Exception)(Sub() vClt.ExchangeCheck("fDeny", "<q/>")).Message)
            Assert.Equal(9, vCSrvTest.m_vListFunc.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AsmxClientExchangesThroughTheSoapProxy()
        Using vCSrvTest As New CSrvTest()
            Dim vClt As New CWsCltAsmx() With {.m_strUrl = vCSrvTest.m_strUrl & "ws.asmx", .m_strNs = "urn:test:sp", .m_strVer = "1.0", .m_dwToMsec = 10000}
            Assert.Equal("<param ><got>A1</got></param>", vClt.Exchange("fGet", "<artifacts><artifact sp=""sp1"">A1</artifact></artifacts>"))
            Assert.StartsWith("Exception in calling WS wsGeneric:fDeny ", Assert.Throws(Of Exception)(Sub() vClt.Exchange("fDeny", "<q/>")).Message)
            Assert.Equal("denied", DirectCast(vClt.m_vArrayListCError(0), CError).m_strDescr)
        End Using
    End Sub
End Class
