' Stand-in for WSE 3.0 (Microsoft.Web.Services3), which no registry serves. It holds only the
' members that Mitetia.Pki.Identity.Pi2.Common.CXmlSign calls: MessageSignature, SignatureReference,
' Security.Cryptography.RSA / RSAOAEP and three Security.Xml transforms. The real XML-DSig work
' (references, transforms, canonicalization, RSA signing and checking) is done by
' System.Security.Cryptography.Xml.SignedXml, on which these classes are built.
Imports System.Xml

Namespace Security

  ''' <summary>
  ''' An XML signature over parts of one document. References are resolved through the
  ''' overridable GetIdElement; the key is given as a WSE RSA algorithm.
  ''' </summary>
  Public Class MessageSignature
    Inherits Global.System.Security.Cryptography.Xml.SignedXml

    Private m_vRSA As Cryptography.RSA

    Public Sub New(ByVal vXmlDocument As XmlDocument)
      MyBase.New(vXmlDocument)
    End Sub

    Public Shadows Property SigningKey As Cryptography.RSA
      Get
        Return m_vRSA
      End Get
      Set(ByVal value As Cryptography.RSA)
        m_vRSA = value
        MyBase.SigningKey = If(value Is Nothing, Nothing, value.Key)
      End Set
    End Property

    ''' <summary>
    ''' The Signature element, owned by vXmlDocument so that it can be inserted there.
    ''' </summary>
    Public Overloads Function GetXml(ByVal vXmlDocument As XmlDocument) As XmlElement
      Dim vXmlElement As XmlElement = MyBase.GetXml()
      If vXmlElement.OwnerDocument Is vXmlDocument Then Return vXmlElement
      Return CType(vXmlDocument.ImportNode(vXmlElement, True), XmlElement)
    End Function

    Public Overloads Function CheckSignature(ByVal vRSA As Cryptography.RSA) As Boolean
      Return MyBase.CheckSignature(vRSA.Key)
    End Function

  End Class

  ''' <summary>
  ''' A reference ("#id") to the signed element with its transforms.
  ''' </summary>
  Public Class SignatureReference
    Inherits Global.System.Security.Cryptography.Xml.Reference

    Public Sub New()
      MyBase.New()
    End Sub

  End Class

End Namespace

Namespace Security.Cryptography

  ''' <summary>
  ''' An RSA key as WSE hands it to a signature: the .NET key in Key.
  ''' </summary>
  Public MustInherit Class RSA
    Public Property Key As Global.System.Security.Cryptography.AsymmetricAlgorithm
  End Class

  Public Class RSAOAEP
    Inherits RSA
  End Class

End Namespace

Namespace Security.Xml

  Public Class XmlDsigExcC14NTransform
    Inherits Global.System.Security.Cryptography.Xml.XmlDsigExcC14NTransform
  End Class

  Public Class XmlDsigExcC14NWithCommentsTransform
    Inherits Global.System.Security.Cryptography.Xml.XmlDsigExcC14NWithCommentsTransform
  End Class

  Public Class XmlDsigEnvelopedSignatureTransform
    Inherits Global.System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform
  End Class

End Namespace
