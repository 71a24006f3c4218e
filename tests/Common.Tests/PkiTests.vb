Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Mitetia.Pki.Identity.Pi2.Common

''' <summary>
''' J27 CXmlSign and J28 CCrypto / CMisc rsaSign, on the certificates of CTestPki.
''' </summary>
Public Class PkiTests
    Implements IClassFixture(Of CTestPki)

    ''' <summary>
    ''' One CTestPki is shared by all tests of the class, so the store entries it makes exist for
    ''' the whole class.
    ''' </summary>
    Private ReadOnly m_vPki As CTestPki

    ''' <summary>
    ''' The Response (_r1) wraps the Assertion (_a1), so a signature can reference either one; tests
    ''' tamper with the Subject "alice" or the IDs.
    ''' </summary>
    Private Const SAML_RES As String = "<samlp:Response xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns:saml=""urn:oasis:names:tc:SAML:2.0:assertion"" ID=""_r1"" Version=""2.0""><saml:Issuer>signer</saml:Issuer><saml:Assertion ID=""_a1""><saml:Subject>alice</saml:Subject></saml:Assertion></samlp:Response>"
    Private Const XP_SIGN As String = "/samlp:Response/ds:Signature"

    Public Sub New(vPki As CTestPki)
        m_vPki = vPki
    End Sub

    ''' <summary>
    ''' Checks the signature at XP_SIGN with the test CA as the only trust anchor and "signer" as
    ''' the expected name, returning the element at the Assertion XPath; aCertSps adds {hash, name}
    ''' pairs as used for the forged signer below.
    ''' </summary>
    Private Function verify(strXml As String, Optional aCertSps() As Object = Nothing) As XmlElement
        Return New CXmlSign().VerifyStringXml(strXml, XP_SIGN, "signer", "/samlp:Response/saml:Assertion", {m_vPki.m_vCa}, aCertSps)
    End Function

    Private Function signNew(vX509Certificate2 As X509Certificate2, bWithComments As Boolean, Optional strUri As String = "#_r1", Optional bChain As Boolean = True) As String
        Dim vCXmlSign As New CXmlSign()
        vCXmlSign.m_vXmlDocument = New XmlDocument() With {.PreserveWhitespace = True}
        vCXmlSign.m_vXmlDocument.LoadXml(SAML_RES)
        vCXmlSign.m_vXmlNamespaceManager = New XmlNamespaceManager(vCXmlSign.m_vXmlDocument.NameTable)
        vCXmlSign.m_vXmlNamespaceManager.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
        vCXmlSign.signNew(strUri, "/*/saml:Issuer", vX509Certificate2, If(bChain, New ArrayList From {vX509Certificate2}, Nothing), False, bWithComments)
        Return vCXmlSign.m_vXmlDocument.OuterXml
    End Function

    <Fact>
    Public Sub SignWithTheStoreKeyIsAcceptedByVerifyXmlAndRefusedOnceChanged()
        Dim vCXmlSign As New CXmlSign()
        ' A copy made from RawData carries no private key, so signing has to use the key CTestPki
        ' imported into the My stores.
        vCXmlSign.CertLoad(New X509Certificate2(m_vPki.m_vSigner.RawData))
        For Each bWithComments In {False, True}
            Dim strXml = vCXmlSign.SignStringXml(SAML_RES, "_r1", "/samlp:Response/saml:Issuer", bWithComments)
            Assert.Equal("_a1", verify(strXml).GetAttribute("ID"))
            Dim ex = Assert.Throws(Of Exception)(Sub() verify(strXml.Replace(">alice<", ">mallory<")))
            Assert.Equal("invalid signature", ex.Message)
            ' the same check through the WSE signature
            Dim vCXmlSignV As New CXmlSign()
            ' Here the XPath of the returned element is the signature itself;
            ' VerifyXmlSignCheckOld then checks it again against the loaded document, so editing
            ' that document afterwards must make the second check fail.
            Dim vXmlElementSign = vCXmlSignV.VerifyStringXml(strXml, XP_SIGN, "signer", XP_SIGN, {m_vPki.m_vCa}, Nothing)
            vCXmlSignV.VerifyXmlSignCheckOld(vXmlElementSign)
            vCXmlSignV.m_vXmlDocument.SelectSingleNode("//saml:Subject", vCXmlSignV.m_vXmlNamespaceManager).InnerText = "mallory"
            Assert.Equal("invalid signature", Assert.Throws(Of Exception)(Sub() vCXmlSignV.VerifyXmlSignCheckOld(vXmlElementSign)).Message)
        Next
    End Sub

    <Fact>
    Public Sub SignNewIsAcceptedAndAForgedSignerIsRefusedUnlessPairedByHash()
        Dim strXml = signNew(m_vPki.m_vSigner, True)
        Assert.Equal("_a1", verify(strXml).GetAttribute("ID"))
        Assert.Equal("invalid signature", Assert.Throws(Of Exception)(Sub() verify(strXml.Replace("_a1", "_a2"))).Message)

        ' The forged signer has the same subject and issuer names but is signed by another key, so
        ' its chain to the test CA fails.
        Dim strXmlForged = signNew(m_vPki.m_vSignerForged, False)
        Dim ex = Assert.Throws(Of Exception)(Sub() verify(strXmlForged))
        Assert.StartsWith("the signer certificate signer hash=[", ex.Message)
        Assert.EndsWith("] is not trusted", ex.Message)
        ' a service provider's own certificate, trusted by its hash
        Dim strHash = CMisc.HashComputeBs(m_vPki.m_vSignerForged.RawData)
        Assert.NotNull(verify(strXmlForged, {New Object() {strHash, "signer"}}))
        Assert.Throws(Of Exception)(Sub() verify(strXmlForged, {New Object() {strHash, "other"}}))

        ' without a chain, the key is the store's copy of a certificate read without it
        Assert.Equal("_a1", verify(signNew(New X509Certificate2(m_vPki.m_vSigner.RawData), False, bChain:=False)).GetAttribute("ID"))
    End Sub

    ' J27: only an element the signature covers is returned: an unsigned one put where the XPath
    ' looks is refused
    <Fact>
    Public Sub VerifyXmlReturnsOnlyASignedElement()
        ' Only _a1 is referenced; the wrapped copy puts an unsigned _a2 first, which the Assertion
        ' XPath now finds, so it is refused.
        Dim strXml = signNew(m_vPki.m_vSigner, False, "#_a1")
        Assert.Equal("_a1", verify(strXml).GetAttribute("ID"))
        Dim strWrapped = strXml.Replace("<saml:Assertion ID=""_a1"">", "<saml:Assertion ID=""_a2""><saml:Subject>mallory</saml:Subject></saml:Assertion><saml:Assertion ID=""_a1"">")
        Assert.Equal("the element at /samlp:Response/saml:Assertion is not signed", Assert.Throws(Of Exception)(Sub() verify(strWrapped)).Message)
    End Sub

    <Fact>
    Public Sub Pkcs7SignWithTheStoreKeyAndVerify()
        Dim aByte = Text.Encoding.UTF8.GetBytes("payload to sign")
        ' The signer copy has no key of its own, so the key comes from the CurrentUser store.
        Dim aByteSigned = Mitetia.Pki.BsFacade.Common.CCrypto.gPkcs7Sign(aByte, New X509Certificate2(m_vPki.m_vSigner.RawData), StoreLocation.CurrentUser)
        Assert.Equal(aByte, Mitetia.Pki.BsFacade.Common.CCrypto.gPkcs7Verify(aByteSigned))
        ' The signed blob holds the payload bytes as they are, so changing its first letter must
        ' break verification.
        Dim i = Text.Encoding.UTF8.GetString(aByteSigned).IndexOf("payload")
        aByteSigned(i) = AscW("P"c)
        Assert.ThrowsAny(Of CryptographicException)(Sub() Mitetia.Pki.BsFacade.Common.CCrypto.gPkcs7Verify(aByteSigned))
        ' The forged certificate has no key in any store, so signing with it fails.
        Assert.Throws(Of Exception)(Sub() Mitetia.Pki.BsFacade.Common.CCrypto.gPkcs7Sign(aByte, m_vPki.m_vSignerForged, StoreLocation.CurrentUser))
    End Sub

    ''' <summary>The rsaSign layout with a chosen time: key size, signature, certificate, "time$data".</summary>
    Private Shared Function rsaSignAt(dt As DateTime, strData As String, vX509Certificate2 As X509Certificate2) As String
        ' The time uses the invariant culture, the same layout rsaSign writes, followed by "$" and
        ' the data.
        Dim aByteData = Text.Encoding.UTF8.GetBytes(dt.ToString("yyyy/MM/dd-HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "$" & strData)
        Dim aByteSign = CType(vX509Certificate2.PrivateKey, RSACryptoServiceProvider).SignData(aByteData, "sha1")
        Dim vMemoryStream As New MemoryStream()
        ' Each length is 4 bytes from BitConverter: signature length, signature, certificate
        ' length, certificate, then the signed "time$data" bytes.
        For Each aByte In {BitConverter.GetBytes(aByteSign.Length), aByteSign, BitConverter.GetBytes(vX509Certificate2.RawData.Length), vX509Certificate2.RawData, aByteData}
            vMemoryStream.Write(aByte, 0, aByte.Length)
        Next
        Return Convert.ToBase64String(vMemoryStream.ToArray())
    End Function

    <Fact>
    Public Sub RsaSignIsVerifiedAndRefusedWhenChangedTooOldOrNotTrusted()
        Dim strSigned = CMisc.rsaSign("user=alice$x", m_vPki.m_vSigner, "")
        Assert.Equal("user=alice$x", CMisc.rsaVerify(strSigned, m_vPki.m_vCa))
        ' the store copy of the signer carries the key as well
        Assert.Equal("b", CMisc.rsaVerify(CMisc.rsaSign("b", New X509Certificate2(m_vPki.m_vSigner.RawData), "CU"), m_vPki.m_vCa))
        Assert.Equal("no certificate or no private key", Assert.Throws(Of Exception)(Sub() CMisc.rsaSign("b", m_vPki.m_vSignerForged, "LM")).Message)

        Dim aByte = Convert.FromBase64String(strSigned)
        ' The last byte belongs to the data part, so the signature no longer matches and the
        ' result is "modified".
        aByte(aByte.Length - 1) = AscW("y"c)
        Assert.Equal("invalid signature:modified", Assert.Throws(Of Exception)(Sub() CMisc.rsaVerify(Convert.ToBase64String(aByte), m_vPki.m_vCa)).Message)
        Assert.Equal("invalid signature: too old", Assert.Throws(Of Exception)(Sub() CMisc.rsaVerify(rsaSignAt(DateTime.Now.AddMinutes(-2), "d", m_vPki.m_vSigner), m_vPki.m_vCa)).Message)
        Assert.Equal("d", CMisc.rsaVerify(rsaSignAt(DateTime.Now.AddSeconds(-30), "d", m_vPki.m_vSigner), m_vPki.m_vCa))
        ' The forged signature matches its own certificate, but that certificate does not chain to
        ' the CA.
        Assert.Equal("invalid signature: not trusted", Assert.Throws(Of Exception)(Sub() CMisc.rsaVerify(CMisc.rsaSign("d", m_vPki.m_vSignerForged, ""), m_vPki.m_vCa)).Message)

        ' signed under a culture of other date and time separators
        Dim vCultureInfo = CType(Globalization.CultureInfo.InvariantCulture.Clone(), Globalization.CultureInfo)
        ' With separators "-" and "." in the current culture, signing and verifying must still
        ' agree on the time format.
        vCultureInfo.DateTimeFormat.DateSeparator = "-"
        vCultureInfo.DateTimeFormat.TimeSeparator = "."
        Dim vCultureInfoWas = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = vCultureInfo
        Try
            Assert.Equal("e", CMisc.rsaVerify(CMisc.rsaSign("e", m_vPki.m_vSigner, ""), m_vPki.m_vCa))
        Finally
            ' The culture is restored even when the assertion fails, so later tests on this thread
            ' see the old culture.
            Threading.Thread.CurrentThread.CurrentCulture = vCultureInfoWas
        End Try
    End Sub
End Class
