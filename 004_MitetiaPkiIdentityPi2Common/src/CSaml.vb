' Parses and checks incoming SAML 2.0 protocol messages, and builds and decodes SAML artifacts.
' Process loads the XML into the shared CWs helper, or reuses the element the helper already holds
' when given an empty string. It takes the first SAML-protocol child element as the message
' function and enforces ID, Version, IssueInstant and Issuer. ProcessReq sends requests to
' overridable handlers, which throw by default. ProcessRes relies on a request having been
' processed first, because it compares the stored request ID with InResponseTo. ArtifactCreate and
' ArtifactDecode share one 44-byte layout.
Imports Mitetia.Pki.Common.Xml
Imports System.Xml
Imports System.Security.Cryptography

Public Class CSaml

    Public m_dtIsssue As Date
    Public m_strFunc, m_strId, m_strIssuer As String
    Public m_vCWs As CWs
    Sub New(vCWs As CWs)
        m_vCWs = vCWs
    End Sub
    Sub Process(strXml As String)
        ' An empty string skips loading, so m_vCWs must already hold an element and a namespace
        ' manager. ProcessRes relies on this.
        If strXml <> "" Then
            Dim vXmlDocument As New XmlDocument()
            ' Without a resolver, external entities and DTD references are never fetched while
            ' parsing.
            vXmlDocument.XmlResolver = Nothing
            ' Whitespace is kept exactly as received, because reformatting would change the bytes
            ' of any signed content.
            vXmlDocument.PreserveWhitespace = True
            vXmlDocument.LoadXml(strXml)
            If m_vCWs Is Nothing Then m_vCWs = New CWs()
            m_vCWs.m_vXmlElement = vXmlDocument.DocumentElement
            m_vCWs.m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDocument.NameTable)
        End If
        m_vCWs.m_vXmlNamespaceManager.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")
        m_vCWs.m_vXmlNamespaceManager.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        m_vCWs.m_vXmlNamespaceManager.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
        ' The search runs relative to m_vCWs.m_vXmlElement. If no child in the samlp namespace
        ' exists, SelectSingleNode yields Nothing and reading LocalName throws.
        m_strFunc = m_vCWs.m_vXmlElement.SelectSingleNode("samlp:*", m_vCWs.m_vXmlNamespaceManager).LocalName
        ' With the prefix, the name works as an XPath step. For example, "AuthnRequest" becomes
        ' "samlp:AuthnRequest", which forms "samlp:AuthnRequest/@ID".
        m_strFunc = "samlp:" & m_strFunc
        m_strId = m_vCWs.hlpGetAttrVal(String.Format("{0}/@ID", m_strFunc))
        If m_strId = "" Then Throw New Exception("empty ID")
        Dim strVal As String = m_vCWs.hlpGetAttrVal(String.Format("{0}/@Version", m_strFunc))
        If strVal <> "2.0" Then Throw New Exception("Version 2.0 expected")
        strVal = m_vCWs.hlpGetAttrVal(String.Format("{0}/@IssueInstant", m_strFunc))
        m_dtIsssue = Date.Parse(strVal).ToLocalTime()
        Dim dMinutes As Double = DateTime.Now.Subtract(m_dtIsssue).TotalMinutes
        ' The window is symmetric. A message stamped 7 minutes in the future gives dMinutes = -7,
        ' and Abs(-7) > 5, so the exception reports -7.
        If Math.Abs(dMinutes) > 5 Then Throw New Exception(String.Format("[pi2.ip.auth.0001]local time exceeds {0} minutes wrt IssueInstant", Math.Round(dMinutes)))
        ' bInner True returns only the element's content, with the default namespace removed. A
        ' missing Issuer element throws inside the helper.
        m_strIssuer = m_vCWs.hlpXmlElemGetWithnoDefaultNs(Nothing, String.Format("{0}/saml:Issuer", m_strFunc), True)
        If m_strIssuer = "" Then Throw New Exception("empty Issuer")
    End Sub
    Sub ProcessReq(strXml As String)
        Process(strXml)
        Select Case m_strFunc
            Case "samlp:AuthnRequest"
                AuthnRequest(True)

            Case "samlp:ArtifactResolve"
                ArtifactResolve()
            Case Else
                Throw New Exception(String.Format("SAML request {0} is not supported", m_strFunc))
        End Select
    End Sub
    Overridable Sub ProcessRes(strFunc As String, strIssuer As String)
        ' The request ID is saved before Process overwrites m_strId with the response's own ID.
        Dim strReqId As String = m_strId
        Process("")
        ' InResponseTo is read through the expected function path, so a response of another type
        ' yields "" here and then fails the function check.
        Dim strInResponseTo As String = m_vCWs.hlpGetAttrVal(String.Format("{0}/@InResponseTo", strFunc))
        If m_strFunc <> strFunc Then Throw New Exception(String.Format("saml bad function: {0} expected but {1} received", strFunc, m_strFunc))
        If strInResponseTo <> strReqId Then Throw New Exception(String.Format("saml mismatch req/res ID: {0} / {1}", strReqId, strInResponseTo))
        If m_strIssuer <> strIssuer Then Throw New Exception(String.Format("saml issuer is not {0}", strIssuer))
    End Sub
    Overridable Sub AuthnRequest(bRequestPresent As Boolean)
        Throw New Exception("SAML AuthnRequest not supported")
    End Sub
    Overridable Sub ArtifactResolve()
        Throw New Exception("SAML ArtifactResolve not supported")
    End Sub
    ''' <summary>
    ''' Layout of the 44 bytes: bytes 0-1 hold type code 4 passed through CMisc.IntRev, bytes 2-3
    ''' are zero, bytes 4-23 hold the SHA-1 of strIpName, bytes 24-39 hold a new GUID, and bytes
    ''' 40-43 stay zero. Base64 of 44 bytes gives 60 characters.
    ''' </summary>
    Shared Function ArtifactCreate(ByRef rvGuid As Guid, strIpName As String) As String
        Dim bArtifact(43) As Byte
        Dim sha As New SHA1CryptoServiceProvider()
        Array.Copy(BitConverter.GetBytes(CMisc.IntRev(4S)), bArtifact, 2)
        Dim bHash() As Byte = sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strIpName))
        Array.Copy(bHash, 0, bArtifact, 4, 20)
        ' The GUID goes back through rvGuid so the caller can match the artifact to it when it is
        ' later decoded.
        rvGuid = System.Guid.NewGuid()
        Array.Copy(rvGuid.ToByteArray, 0, bArtifact, 24, 16)
        Return Convert.ToBase64String(bArtifact)

    End Function
    ''' <summary>
    ''' Checks the same layout ArtifactCreate writes: the type code, the zero bytes and the name
    ''' hash must match before the GUID is taken from bytes 24-39. Input shorter than 40 bytes fails
    ''' on array indexing.
    ''' </summary>
    Shared Sub ArtifactDecode(ByRef rvGuid As Guid, str As String, strIpName As String)
        Dim vSHA1CryptoServiceProvider As New SHA1CryptoServiceProvider()
        Dim bArtifact As Byte() = Convert.FromBase64String(str)
        If CMisc.IntRev(BitConverter.ToInt16(bArtifact, 0)) <> 4 Then Throw New Exception("invalid artifact format: 0-1")
        If CMisc.IntRev(BitConverter.ToInt16(bArtifact, 2)) <> 0 Then Throw New Exception("invalid artifact format: 2-3")
        Dim bHash As Byte() = vSHA1CryptoServiceProvider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strIpName))
        Dim i As Integer
        For i = 0 To bHash.Length - 1
            If bHash(i) <> bArtifact(4 + i) Then Throw New Exception("invalid artifact hash: 4-23")
        Next
        ' The hash array is reused as the 16-byte buffer the Guid constructor needs.
        ReDim bHash(15)
        Array.Copy(bArtifact, 24, bHash, 0, 16)
        rvGuid = New Guid(bHash)
    End Sub
End Class
