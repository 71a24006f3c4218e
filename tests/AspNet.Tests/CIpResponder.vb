''' <summary>
''' A small identity provider for CWsCltSc2Ip (wsSc2Ip, version 0.1) on a free loopback port:
''' fOfficeSubOfficeSpGet gives the office O1/S1 of user u1, fSaml answers "not authenticated"
''' until fAuth signed in by FORM, then a ticket for the office asked for. It keeps the functions
''' called, in order.
''' </summary>
Public Class CIpResponder
    Implements IDisposable

    Private Const NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/wsSc2Ip"
    Public m_strUrl As String
    Public m_vListFunc As New List(Of String)
    Public m_strOso As String
    Private m_bAuth As Boolean
    Private m_vHttpListener As New HttpListener()

    Public Sub New()
        m_strUrl = String.Format("http://127.0.0.1:{0}/ip/", gPortFree())
        m_vHttpListener.Prefixes.Add(m_strUrl)
        m_vHttpListener.Start()
        Dim vThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        vThread.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim vContext = m_vHttpListener.GetContext()
                Dim vXmlDocument As New XmlDocument()
                vXmlDocument.Load(vContext.Request.InputStream)
                Dim aByte = Encoding.UTF8.GetBytes(Answer(vXmlDocument.DocumentElement))
                vContext.Response.ContentType = "text/xml;charset=utf-8"
                vContext.Response.OutputStream.Write(aByte, 0, aByte.Length)
                vContext.Response.Close()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Function Answer(ByVal vXmlElementReq As XmlElement) As String
        Dim strFunc = vXmlElementReq.GetAttribute("func"), strParam = ""
        Dim vXmlElementParam = vXmlElementReq("param", NS)
        Select Case strFunc
            Case "fAuth"
                strFunc &= ":" & vXmlElementParam("credential", NS).GetAttribute("id") & ":" & vXmlElementParam("info", NS).InnerText
                m_bAuth = vXmlElementParam("credential", NS).GetAttribute("authClsInst") = "FORM"
            Case "fOfficeSubOfficeSpGet"
                strParam = "<office name=""O1""><subOffices><subOffice name=""S1""><usrs><usr name=""u1""/></usrs></subOffice></subOffices></office>"
            Case "fSaml"
                If Not m_bAuth Then
                    strParam = Nothing
                Else
                    m_strOso = vXmlElementParam.GetElementsByTagName("NameID", "urn:oasis:names:tc:SAML:2.0:assertion")(0).InnerText
                    strParam = String.Format("<ticket oso=""{0}""/>", m_strOso)
                End If
        End Select
        SyncLock m_vListFunc
            m_vListFunc.Add(strFunc)
        End SyncLock
        Return String.Format("<res xmlns=""{0}"" version=""0.1"" id=""{1}"" func=""{2}""><header host=""ip""/>{3}</res>", NS,
            vXmlElementReq.GetAttribute("id"), vXmlElementReq.GetAttribute("func"),
            If(strParam Is Nothing, "<errors><error><objectName>err.auth</objectName><src>ip</src><ctxt>fSaml</ctxt><descr>not authenticated</descr><detail/></error></errors>", "<param>" & strParam & "</param>"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_vHttpListener.Close()
    End Sub
End Class
