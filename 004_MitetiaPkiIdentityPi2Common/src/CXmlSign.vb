' Creates and checks enveloped XML signatures with exclusive canonicalization and RSA-SHA1 on
' SAML-style documents. To sign, SignStringXml loads the document, registers the samlp, ds and
' saml prefixes, and passes a CMessageSignatureMy to Sign. Sign takes the store copy of the
' certificate to get its private key, puts the chain from ComputeChain into KeyInfo, and the
' signature is then inserted after a chosen node. signNew does the same with the framework
' SignedXml. VerifyXml takes the first KeyInfo certificate and checks the signature, expiry,
' signer name or accepted hash, and CA trust. It returns an element only if a reference covers it,
' and all methods share m_vXmlDocument and m_vXmlNamespaceManager.
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Mitetia.Logging
Imports Mitetia.Pki.Identity.Pi2.Common.Win32.Capi

Public Class CXmlSign
  ''' <summary>
  ''' When True, Sign writes only the first chain entry, the signer certificate, into KeyInfo;
  ''' signNew ignores it.
  ''' </summary>
  Public m_bJustCertSigner As Boolean

  Public m_vXmlDocument As XmlDocument
  ''' <summary>
  ''' Created on the first Sign or Verify call and reused by later calls.
  ''' </summary>
  Public m_vXmlNamespaceManager As XmlNamespaceManager

  ''' <summary>
  ''' Set by CertLoad for signing; VerifyXml overwrites it with the certificate taken from the
  ''' signature.
  ''' </summary>
  Public m_vX509Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2

  Public Sub New()
  End Sub

  Public Sub CertLoad(ByVal strFn As String)
    ' A certificate read from a file has no private key, which is why Sign looks it up again in
    ' the LocalMachine My store.
    m_vX509Certificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromCertFile(strFn))
  End Sub

  Public Sub CertLoad(ByVal vX509Certificate2 As System.Security.Cryptography.X509Certificates.X509Certificate2)
    m_vX509Certificate = vX509Certificate2
  End Sub


  ''' <summary>
  ''' An empty strXml re-signs the document already held in m_vXmlDocument. strRef is an ID value
  ''' without "#": "abc" becomes the reference "#abc", which CMessageSignatureMy resolves to the
  ''' element with ID="abc".
  ''' </summary>
  Public Function SignStringXml(ByVal strXml As String,
        ByVal strRef As String,
        ByVal strXpathInsertAfter As String,
        ByVal bCanWithComments As Boolean) As String

    If strXml <> "" Then
      m_vXmlDocument = New XmlDocument()
      m_vXmlDocument.LoadXml(strXml)

    End If
    If m_vXmlNamespaceManager Is Nothing Then
      m_vXmlNamespaceManager = New XmlNamespaceManager(m_vXmlDocument.NameTable)

    End If
    ' AddNamespace runs on every call with the same mappings.
    m_vXmlNamespaceManager.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")
    m_vXmlNamespaceManager.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
    m_vXmlNamespaceManager.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")

#Region "locals"
    Dim vMessageSignature As CMessageSignatureMy
    Dim vXmlElement As XmlElement

#End Region

    vMessageSignature = New CMessageSignatureMy(m_vXmlDocument,
      m_vXmlNamespaceManager)
    Sign(vMessageSignature, strRef, m_vX509Certificate, bCanWithComments)

    vXmlElement = m_vXmlDocument.SelectSingleNode(strXpathInsertAfter,
      m_vXmlNamespaceManager)

    ' The signature is inserted only after ComputeSignature has run, and the enveloped transform
    ' excludes it from the digest when it is verified.
    vXmlElement.ParentNode.InsertAfter(
      vMessageSignature.GetXml(m_vXmlDocument), vXmlElement)

    Return m_vXmlDocument.DocumentElement.OuterXml

  End Function


  Public Sub Sign(
        ByVal vMessageSignature As Microsoft.Web.Services3.Security.MessageSignature,
        ByVal strRef As String,
        ByVal vX509Certificate2 As System.Security.Cryptography.X509Certificates.X509Certificate2,
        ByVal bCanWithComments As Boolean)

#Region "locals"
    Dim i As Integer

    Dim vArrayList As ArrayList

    Dim signatureReference As Microsoft.Web.Services3.Security.SignatureReference
    Dim keyinfo As System.Security.Cryptography.Xml.KeyInfo
    Dim vAlgorithm As Microsoft.Web.Services3.Security.Cryptography.RSA

    Dim transform As System.Security.Cryptography.Xml.Transform

#End Region


    'get certificate chain
    vArrayList = ComputeChain(vX509Certificate2)

    ' With comments, the prefix list "#default saml ds xs xsi" makes exclusive canonicalization
    ' keep those namespace declarations even where they are not visibly used.
    If bCanWithComments Then
      vMessageSignature.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#WithComments"

      transform = New Microsoft.Web.Services3.Security.Xml.XmlDsigExcC14NWithCommentsTransform
      CType(transform, Microsoft.Web.Services3.Security.Xml.XmlDsigExcC14NWithCommentsTransform).InclusiveNamespacesPrefixList = "#default saml ds xs xsi"

    Else
      vMessageSignature.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"

      transform = New Microsoft.Web.Services3.Security.Xml.XmlDsigExcC14NTransform
    End If

    vMessageSignature.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"

    ' RSAOAEP is only the wrapper that carries the private key as SigningKey.
    vAlgorithm = New Microsoft.Web.Services3.Security.Cryptography.RSAOAEP()

    'certificate thumbprint
    Dim certStore As New System.Security.Cryptography.X509Certificates.X509Store(
      System.Security.Cryptography.X509Certificates.StoreName.My,
      System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
    certStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

    Dim certCollection As System.Security.Cryptography.X509Certificates.X509CertificateCollection

    ' With validOnly set to True, Find returns only certificates that pass validation; the first
    ' match is used.
    certCollection = certStore.Certificates.Find(
      System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint,
      vX509Certificate2.Thumbprint,
      True)
    ' The store copy replaces the argument so that PrivateKey is available.
    vX509Certificate2 = certCollection.Item(0)

    vAlgorithm.Key = vX509Certificate2.PrivateKey
    vMessageSignature.SigningKey = vAlgorithm

    'reference
    signatureReference = New Microsoft.Web.Services3.Security.SignatureReference()
    signatureReference.Uri = "#" + strRef
    ' Enveloped first, then canonicalization: the Signature element is removed before the
    ' referenced content is canonicalized and digested.
    signatureReference.AddTransform(New Microsoft.Web.Services3.Security.Xml.XmlDsigEnvelopedSignatureTransform())
    signatureReference.AddTransform(transform)
    vMessageSignature.AddReference(signatureReference)

    keyinfo = New System.Security.Cryptography.Xml.KeyInfo()
    ' The chain runs from the signer through its issuers to the root, as ComputeChain orders it.
    For i = 0 To vArrayList.Count - 1
      keyinfo.AddClause(New KeyInfoX509Data(CType(vArrayList(
        i), System.Security.Cryptography.X509Certificates.X509Certificate)))
      If m_bJustCertSigner Then
        Exit For
      End If
    Next i
    vMessageSignature.KeyInfo = keyinfo

    vMessageSignature.ComputeSignature()

  End Sub



  ''' <summary>
  ''' Signs m_vXmlDocument in place with the framework SignedXml. strUri is the full reference, for
  ''' example "#abc". vArrayList is a chain with the signer first, and its first entry must carry
  ''' the private key. If the list is Nothing, the chain is built from the store copy. bBefore puts
  ''' the signature before the node at strXpath instead of after it.
  ''' </summary>
  Public Sub signNew(
        ByVal strUri As String,
        ByVal strXpath As String,
        ByVal vX509Certificate2 As System.Security.Cryptography.X509Certificates.X509Certificate2,
        ByVal vArrayList As ArrayList,
        ByVal bBefore As Boolean,
        ByVal bWithComments As Boolean)

#Region "locals"
    Dim strRes As String
    Dim vXmlElementParent As XmlElement

    Dim certStore As System.Security.Cryptography.X509Certificates.X509Store
    Dim certCollection As System.Security.Cryptography.X509Certificates.X509CertificateCollection

#End Region

    Dim signedXml As New System.Security.Cryptography.Xml.SignedXml(m_vXmlDocument)
    Dim reference As New System.Security.Cryptography.Xml.Reference()
    reference.Uri = strUri
    reference.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"

#Region "transforms"
    Dim envelopedSignTransform As New System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform()
    reference.AddTransform(envelopedSignTransform)

    Dim transform As System.Security.Cryptography.Xml.Transform

    If bWithComments Then
      transform = New XmlDsigExcC14NWithCommentsTransform

    Else
      transform = New XmlDsigExcC14NTransform

    End If

    ' The reference keeps this same transform object, so the prefix list set just below still
    ' applies when the signature is computed.
    reference.AddTransform(transform)
    If bWithComments Then
      CType(transform, XmlDsigExcC14NWithCommentsTransform).InclusiveNamespacesPrefixList = "#default saml ds xs xsi"
    End If
#End Region

    signedXml.AddReference(reference)

    If bWithComments Then
      signedXml.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#WithComments"
    Else
      signedXml.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
    End If
    signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"

    'in this place we should have had some cert collection for the signature.
    If vArrayList Is Nothing Then
      certStore = New System.Security.Cryptography.X509Certificates.X509Store(
        System.Security.Cryptography.X509Certificates.StoreName.My,
          System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
      certStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

      certCollection = certStore.Certificates.Find(
        System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint,
        vX509Certificate2.Thumbprint,
        True)
      ' the store's copy carries the private key that a certificate read from a file lacks
      If certCollection.Count > 0 Then vX509Certificate2 = certCollection.Item(0)

      vArrayList = ComputeChain(vX509Certificate2)

    End If

    vX509Certificate2 = vArrayList(0)
    signedXml.SigningKey = vX509Certificate2.PrivateKey

    Dim keyinfo As New System.Security.Cryptography.Xml.KeyInfo()
    ' Every chain entry goes into KeyInfo here; there is no signer-only option.
    For i As Integer = 0 To vArrayList.Count - 1
      keyinfo.AddClause(New KeyInfoX509Data(CType(
        vArrayList(i), System.Security.Cryptography.X509Certificates.X509Certificate)))
    Next i
    signedXml.KeyInfo = keyinfo
    signedXml.ComputeSignature()

    'append the new signature in after a node
    vXmlElementParent = m_vXmlDocument.SelectSingleNode(strXpath,
      m_vXmlNamespaceManager)

    If bBefore Then
      vXmlElementParent.ParentNode.InsertBefore(signedXml.GetXml, vXmlElementParent)

    Else
      vXmlElementParent.ParentNode.InsertAfter(signedXml.GetXml, vXmlElementParent)

    End If
    strRes = m_vXmlDocument.DocumentElement.OuterXml

  End Sub

  ' Verifying the Xml - we don't know a thing about the structure of the XML yet.
  ' we only suppose it holds SAML signatures and references.m_vX509Certificate

  Public Function VerifyStringXml(ByVal strXml As String,
    ByVal strXpathSign As String,
    ByVal strSigner As String,
    ByVal strXpathReturn As String,
    ByVal aX509CertificateCa() As System.Security.Cryptography.X509Certificates.X509Certificate2,
    ByVal aCertSps() As Object) As XmlElement

    If strXml <> "" Then
      m_vXmlDocument = New XmlDocument()
      ' Whitespace is preserved so the text being verified keeps the exact layout that was signed,
      ' and the digests can match.
      m_vXmlDocument.PreserveWhitespace = True
      m_vXmlDocument.LoadXml(strXml)

    End If
    If m_vXmlNamespaceManager Is Nothing Then
      m_vXmlNamespaceManager = New XmlNamespaceManager(m_vXmlDocument.NameTable)
    End If
    m_vXmlNamespaceManager.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")
    m_vXmlNamespaceManager.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
    m_vXmlNamespaceManager.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")

    Return VerifyXml(strXpathSign, strSigner, strXpathReturn,
      aX509CertificateCa, aCertSps)

  End Function


  ''' <summary>
  ''' Checks run in this order, and each failure throws: signature element present, cryptographic
  ''' check, expiry, signer identity, trust. Each aCertSps entry is a pair indexed as (hash, signer
  ''' name). If the certificate's simple name differs from strSigner but a pair matches both
  ''' strSigner and the certificate hash, the jump to lblReturn skips the CA check.
  ''' </summary>
  Public Function VerifyXml(ByVal strXpathSign As String,
    ByVal strSigner As String,
    ByVal strXpathReturn As String,
    ByVal aX509CertificateCa() As System.Security.Cryptography.X509Certificates.X509Certificate2,
    ByVal aCertSps() As Object) As XmlElement

#Region "locals"
    Dim vXmlElementSignature, vXmlElementKeyValue, vXmlElem As XmlElement

    Dim bCertCaOk As Boolean

    Dim iIdx As Integer

    Dim strHash As String
#End Region

    ' B and E mark the start and end of a verification in the log.
    bfLogging.WriteFmt("CXmlSign::VerifyXml", "", "B")


#Region "extract the first X509Certificate2"

    vXmlElementSignature = m_vXmlDocument.SelectSingleNode(
      strXpathSign,
      m_vXmlNamespaceManager)
    If vXmlElementSignature Is Nothing Then
      Throw New Exception(
        String.Format("signature expected at {0}",
        strXpathSign))
    End If
    vXmlElementKeyValue = vXmlElementSignature.SelectSingleNode(
      "ds:KeyInfo/ds:X509Data[1]/ds:X509Certificate",
      m_vXmlNamespaceManager)

    ' The first X509Data is the signer, since Sign and signNew put the signer first in KeyInfo.
    m_vX509Certificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(System.Convert.FromBase64String(vXmlElementKeyValue.InnerText))

#End Region

    'we ask first if the signature is invalid by the signature algorithm
    'then we will proceed by various checks
    VerifyXmlSignCheckNew(vXmlElementSignature)

    'the signer certificate is not expired
    Dim expirationDate As DateTime = DateTime.Parse(m_vX509Certificate.GetExpirationDateString())
    ' A positive Compare means the current local time is past the expiry.
    If DateTime.Compare(Now, expirationDate) > 0 Then
      Throw New Exception("the signer certificate is expired")
    End If

    'cert sp signer
    strHash = CMisc.HashComputeBs(m_vX509Certificate.GetRawCertData())

    If m_vX509Certificate.GetNameInfo(
      System.Security.Cryptography.X509Certificates.X509NameType.SimpleName, False) <> strSigner Then
      For iIdx = 0 To aCertSps.Length - 1
        If (strSigner = aCertSps(iIdx)(1)) AndAlso
            (strHash = aCertSps(iIdx)(0)) Then
          GoTo lblReturn
        End If
      Next

      Throw New Exception(
        String.Format("the certificate signer name {0} hash=[{1}] is not accepted for issuer {2}",
          m_vX509Certificate.GetNameInfo(
          System.Security.Cryptography.X509Certificates.X509NameType.SimpleName, False),
          strHash, strSigner))

    End If

    'the signer certificate is trusted
    'either directly or is signed by a trusted ca
    bCertCaOk = False
    ' The certificate is trusted if any listed CA signed it, as tested by
    ' CCert.IsCertSubjSignedbyCertIssurer.
    For Each vX509Certificate2 As System.Security.Cryptography.X509Certificates.X509Certificate2 In
        aX509CertificateCa
      If Not CCert.IsCertSubjSignedbyCertIssurer(m_vX509Certificate.GetRawCertData(),
          vX509Certificate2.GetRawCertData()) Then
        Continue For
      End If
      bCertCaOk = True
      Exit For
    Next
    If Not bCertCaOk Then
      'try directly
      If Not aCertSps Is Nothing Then
        ' Otherwise the first pair whose hash matches is looked for. If the loop finds none, iIdx
        ' ends equal to Length; with 3 pairs and no match, iIdx is 3 and the check below throws.
        For iIdx = 0 To aCertSps.Length - 1
          If (strHash = aCertSps(iIdx)(0)) Then
            Exit For
          End If
        Next
      End If
      If aCertSps Is Nothing OrElse
          iIdx = aCertSps.Length OrElse
          strSigner <> aCertSps(iIdx)(1) Then
        Throw New Exception(
          String.Format("the signer certificate {0} hash=[{1}] is not trusted",
            strSigner, strHash))

      End If
    End If

lblReturn:
    'we do the return
    If strXpathReturn = "" Then
      ' An empty return path makes a successful verification return Nothing.
      vXmlElem = Nothing

    Else
      vXmlElem = m_vXmlDocument.SelectSingleNode(
        strXpathReturn,
        m_vXmlNamespaceManager)
      ' Only an element that a reference of the signature covers (the referenced element, as
      ' SignedXml resolved it, or one inside it) is returned.
      If vXmlElem IsNot Nothing AndAlso Not XmlSigned(vXmlElementSignature, vXmlElem) Then
        Throw New Exception(String.Format("the element at {0} is not signed", strXpathReturn))
      End If
      bfLogging.WriteFmt("CXmlSign::VerifyXml", "", "E")

    End If
    Return vXmlElem

  End Function

  ''' <summary>
  ''' An empty URI signs the whole document, so any element counts as covered. Otherwise the URI id
  ''' is resolved with SignedXml's own id lookup, and the walk goes up from vXmlElem through its
  ''' ancestors. For example, with URI "#a1", a child of the element whose id is a1 counts as
  ''' signed.
  ''' </summary>
  Private Function XmlSigned(ByVal vXmlElementSignature As XmlElement, ByVal vXmlElem As XmlElement) As Boolean
    Dim vSignedXml As New System.Security.Cryptography.Xml.SignedXml(m_vXmlDocument)
    For Each vXmlAttribute As XmlAttribute In vXmlElementSignature.SelectNodes("ds:SignedInfo/ds:Reference/@URI", m_vXmlNamespaceManager)
      If vXmlAttribute.Value = "" Then Return True
      Dim vXmlElementSigned As XmlElement = vSignedXml.GetIdElement(m_vXmlDocument, vXmlAttribute.Value.TrimStart("#"c))
      Dim vXmlNode As XmlNode = vXmlElem
      While vXmlNode IsNot Nothing
        If vXmlNode Is vXmlElementSigned Then Return True
        vXmlNode = vXmlNode.ParentNode
      End While
    Next
    Return False
  End Function

  ''' <summary>
  ''' Passing True checks only the signature value and the reference digests against the
  ''' certificate's public key; it does not validate the certificate chain, which VerifyXml checks
  ''' afterwards. VerifyXml calls this variant.
  ''' </summary>
  Public Sub VerifyXmlSignCheckNew(ByVal vXmlElementSignature As XmlElement)

#Region "check signature"
    Dim vSignedXml As New System.Security.Cryptography.Xml.SignedXml(m_vXmlDocument)
    vSignedXml.LoadXml(vXmlElementSignature)

    bfLogging.WriteFmt("CXmlSign::VerifyXmlSignCheckNew", "", "CheckSignature B")

    'the signature must be made with the key of the signer certificate
    'that is checked afterwards
    If vSignedXml.CheckSignature(m_vX509Certificate, True) = False Then
      'the signature is invalid
      Throw New Exception("invalid signature")
    End If

    bfLogging.WriteFmt("CXmlSign::VerifyXmlSignCheckNew", "", "CheckSignature E")

#End Region


  End Sub

  ''' <summary>
  ''' Same check through a MessageSignature built over the shared document, with the certificate's
  ''' public key.
  ''' </summary>
  Public Sub VerifyXmlSignCheckOld(ByVal vXmlElementSignature As XmlElement)

#Region "check signature"
    Dim vMessageSignature As CMessageSignatureMy =
      New CMessageSignatureMy(m_vXmlDocument,
      m_vXmlNamespaceManager)
    vMessageSignature.LoadXml(vXmlElementSignature)

    Dim vAlgorithm As Microsoft.Web.Services3.Security.Cryptography.RSA =
      New Microsoft.Web.Services3.Security.Cryptography.RSAOAEP()
    vAlgorithm.Key = m_vX509Certificate.PublicKey.Key

    bfLogging.WriteFmt("CXmlSign::VerifyXmlSignCheckOld", "", "CheckSignature B")

    If vMessageSignature.CheckSignature(vAlgorithm) = False Then
      'the signature is invalid
      Throw New Exception("invalid signature")
    End If

    bfLogging.WriteFmt("CXmlSign::VerifyXmlSignCheckOld", "", "CheckSignature E")

#End Region

  End Sub

  ''' <summary>
  ''' Builds a chain starting from the given certificate. It looks for each issuer by name, first in
  ''' the LocalMachine CertificateAuthority store and then in Root, and stops at a self-signed
  ''' certificate or when no issuer is found. For example, a leaf issued by an intermediate in the
  ''' CertificateAuthority store, which is issued by a self-signed root in Root, gives [leaf,
  ''' intermediate, root].
  ''' </summary>
  Public Function ComputeChain(
    ByVal vX509Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2
    ) As ArrayList

    'trusted and intermediates ca's are in
    'the CertificateAuthority store
    'the root ca's are in the Root store
    Dim vX509StoreCa As New System.Security.Cryptography.X509Certificates.X509Store(
      System.Security.Cryptography.X509Certificates.StoreName.CertificateAuthority,
      System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
    Dim vX509StoreR As New System.Security.Cryptography.X509Certificates.X509Store(
      System.Security.Cryptography.X509Certificates.StoreName.Root,
      System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
    vX509StoreCa.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
    vX509StoreR.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

#Region "locals"
    Dim vCert2Acum As System.Security.Cryptography.X509Certificates.X509Certificate2

#End Region

    ComputeChain = New ArrayList()

    'repeat the loop while there is a certificate
    While Not vX509Certificate Is Nothing

      ComputeChain.Add(vX509Certificate)

      'is root?
      If (vX509Certificate.Subject = vX509Certificate.Issuer) Then
        'self signed
        Exit While
      End If
      'get the issuer
      vCert2Acum = CertIssuer(vX509Certificate,
        vX509StoreCa)
      If (vCert2Acum Is Nothing) Then
        vCert2Acum = CertIssuer(vX509Certificate,
          vX509StoreR)
      End If

      vX509Certificate = vCert2Acum

    End While

  End Function

  ''' <summary>
  ''' Returns the first certificate in the store whose Subject string equals the given Issuer
  ''' string, or Nothing. The match is on names only.
  ''' </summary>
  Public Function CertIssuer(
    ByVal vX509Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2,
    ByVal vX509Store As System.Security.Cryptography.X509Certificates.X509Store
    ) As System.Security.Cryptography.X509Certificates.X509Certificate2
#Region "locals"
    Dim vX509Certificate2Enumerator As System.Security.Cryptography.X509Certificates.X509Certificate2Enumerator
    'the certificate
    Dim vX509Certificate2 As System.Security.Cryptography.X509Certificates.X509Certificate2

#End Region


    vX509Certificate2Enumerator = vX509Store.Certificates.GetEnumerator()

    'finds in the root store or ca store
    While vX509Certificate2Enumerator.MoveNext

      vX509Certificate2 = vX509Certificate2Enumerator.Current

      If vX509Certificate.Issuer = vX509Certificate2.Subject Then
        'found it
        Return vX509Certificate2
      End If
    End While

    'not found
    Return Nothing

  End Function

End Class

#Region "classes"
''' <summary>
''' MessageSignature whose id lookup uses the SAML-style ID attribute, searched anywhere in the
''' document.
''' </summary>
Friend Class CMessageSignatureMy
  Inherits Microsoft.Web.Services3.Security.MessageSignature

#Region "members"
  Private m_vXmlNamespaceManager As XmlNamespaceManager

#End Region

#Region "constructors"
  Public Sub New(ByVal vXmlDocument As XmlDocument,
    ByVal vXmlNamespaceManager As XmlNamespaceManager)
    MyBase.New(vXmlDocument)
    m_vXmlNamespaceManager = vXmlNamespaceManager

  End Sub

#End Region

#Region "methods"
  Public Overrides Function GetIdElement(ByVal vXmlDocument As XmlDocument,
    ByVal idValue As String) As XmlElement

    'an id holding a quote cannot be a valid id and would alter the query
    If idValue IsNot Nothing AndAlso idValue.Contains("""") Then
      Return Nothing
    End If

    Return CType(vXmlDocument.SelectSingleNode(
      "//*[@ID=""" + idValue + """]",
      m_vXmlNamespaceManager), XmlElement)

  End Function

#End Region

End Class
#End Region
