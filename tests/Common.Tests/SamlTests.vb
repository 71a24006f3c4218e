Imports Mitetia.Pki.Identity.Pi2.Common

''' <summary>J27 CSaml: the request checks of Process, and artifacts.</summary>
Public Class SamlTests

    ''' <summary>
    ''' req wraps a SAML 2.0 AuthnRequest with the fixed ID _q1 in a param element, so each test
    ''' varies only the version, the issue instant and the issuer. The instant is written to the
    ''' second with a trailing Z, so callers pass UtcNow-based values.
    ''' </summary>
    Private Shared Function req(strVersion As String, dtIssue As DateTime, strIssuer As String) As String
        Return String.Format("<param><samlp:AuthnRequest xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns:saml=""urn:oasis:names:tc:SAML:2.0:assertion"" ID=""_q1"" Version=""{0}"" IssueInstant=""{1:yyyy-MM-ddTHH:mm:ssZ}""><saml:Issuer>{2}</saml:Issuer></samlp:AuthnRequest></param>",
            strVersion, dtIssue, strIssuer)
    End Function

    <Fact>
    Public Sub ProcessAcceptsAFreshRequest()
        Dim vCSaml As New CSaml(Nothing)
        ' An instant one minute old lies inside the accepted window, so Process fills the
        ' function, ID and issuer fields from the request.
        vCSaml.Process(req("2.0", DateTime.UtcNow.AddMinutes(-1), "sp.example"))
        Assert.Equal("samlp:AuthnRequest", vCSaml.m_strFunc)
        Assert.Equal("_q1", vCSaml.m_strId)
        Assert.Equal("sp.example", vCSaml.m_strIssuer)
        ' Even after Process has accepted the request, ProcessReq refuses an AuthnRequest with
        ' this message.
        Assert.Equal("SAML AuthnRequest not supported", Assert.Throws(Of Exception)(Sub() vCSaml.ProcessReq("")).Message)
    End Sub

    <Fact>
    Public Sub ProcessRefusesWrongVersionEmptyIssuerAndStaleOrFutureInstant()
        ' strMsg builds a new CSaml for each XML, so no state carries over between the refused
        ' cases. It returns the message of the Exception thrown.
        Dim strMsg = Function(strXml As String) Assert.Throws(Of Exception)(Sub() Call New CSaml(Nothing).Process(strXml)).Message
        Assert.Equal("Version 2.0 expected", strMsg(req("1.1", DateTime.UtcNow, "sp")))
        Assert.Equal("empty Issuer", strMsg(req("2.0", DateTime.UtcNow, "")))
        ' An instant ten minutes old is refused, and the gap is reported as 10.
        Assert.Equal("[pi2.ip.auth.0001]local time exceeds 10 minutes wrt IssueInstant", strMsg(req("2.0", DateTime.UtcNow.AddMinutes(-10), "sp")))
        ' An instant seven minutes ahead is reported as -7, so the gap is local time minus
        ' IssueInstant and is bounded on both sides.
        Assert.Equal("[pi2.ip.auth.0001]local time exceeds -7 minutes wrt IssueInstant", strMsg(req("2.0", DateTime.UtcNow.AddMinutes(7), "sp")))
    End Sub

    <Fact>
    Public Sub ArtifactRoundTripsAndRefusesAnotherIdpName()
        Dim vGuid, vGuidDecoded As Guid
        Dim strArtifact = CSaml.ArtifactCreate(vGuid, "idp.example")
        Assert.Equal(60, strArtifact.Length)
        ' Decoding with the same IdP name gives back the GUID held in vGuid.
        CSaml.ArtifactDecode(vGuidDecoded, strArtifact, "idp.example")
        Assert.Equal(vGuid, vGuidDecoded)
        ' The only change is the IdP name, and the artifact is refused by its hash check.
        Assert.Equal("invalid artifact hash: 4-23", Assert.Throws(Of Exception)(Sub() CSaml.ArtifactDecode(vGuidDecoded, strArtifact, "other.example")).Message)
        Dim aByte = Convert.FromBase64String(strArtifact)
        ' Overwriting the second decoded byte makes the artifact fail its format check instead of
        ' its hash check.
        aByte(1) = 5
        Assert.Equal("invalid artifact format: 0-1", Assert.Throws(Of Exception)(Sub() CSaml.ArtifactDecode(vGuidDecoded, Convert.ToBase64String(aByte), "idp.example")).Message)
    End Sub
End Class
