Imports System.Security.Cryptography.X509Certificates

Namespace Win32.Capi

  ''' <summary>
  ''' Certificate helpers on raw (DER) certificates: the issuer-signature check and the name as text.
  ''' </summary>
  Public Class CCert

    ''' <summary>
    ''' True when the issuer certificate's subject is the subject certificate's issuer and its
    ''' public key verifies the subject certificate's signature (RSA, DSA or ECDSA).
    ''' </summary>
    Public Shared Function IsCertSubjSignedbyCertIssurer(ByVal aByteSubj() As Byte, ByVal aByteIssuer() As Byte) As Boolean
      Dim vX509CertificateParser As New Org.BouncyCastle.X509.X509CertificateParser()
      Dim vX509CertificateSubj As Org.BouncyCastle.X509.X509Certificate = vX509CertificateParser.ReadCertificate(aByteSubj)
      Dim vX509CertificateIssuer As Org.BouncyCastle.X509.X509Certificate = vX509CertificateParser.ReadCertificate(aByteIssuer)

      If Not vX509CertificateSubj.IssuerDN.Equivalent(vX509CertificateIssuer.SubjectDN) Then Return False
      Try
        vX509CertificateSubj.Verify(vX509CertificateIssuer.GetPublicKey())
      Catch vException As Exception
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' The subject (bSubject True) or issuer name of the certificate as text: with dwType 2 (as
    ''' CERT_NAME_RDN_TYPE of CertGetNameString) the distinguished name ("CN=..., O=..."), with
    ''' 1 the e-mail address, otherwise the simple display name. vTypePara is not used.
    ''' </summary>
    Public Shared Function NameGet(ByVal aByteCert() As Byte, ByVal bSubject As Boolean, ByVal vTypePara As Object, ByVal dwType As Integer) As String
      Dim vX509Certificate2 As New X509Certificate2(aByteCert)

      Select Case dwType
        Case 1
          Return vX509Certificate2.GetNameInfo(X509NameType.EmailName, Not bSubject)
        Case 2
          Return If(bSubject, vX509Certificate2.SubjectName, vX509Certificate2.IssuerName).Name
        Case Else
          Return vX509Certificate2.GetNameInfo(X509NameType.SimpleName, Not bSubject)
      End Select
    End Function

  End Class

End Namespace
