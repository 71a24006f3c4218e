Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports MX = Mono.Security.X509

''' <summary>
''' Certificates the tests make: a trusted CA with its signer "CN=signer", and a forged signer of
''' the same name that names the same CA as issuer but is signed by another key. The trusted pair is put where the code looks on Mono: the signer with
''' its key in the CurrentUser and LocalMachine My stores, the CA among the trusted roots (the
''' native verifier's and the managed chain's, with an empty CRL); all of it is removed again.
''' </summary>
Public Class CTestPki
    Implements IDisposable

    Public m_vCa, m_vSigner, m_vSignerForged As X509Certificate2
    Private m_mxSigner, m_mxCa As MX.X509Certificate
    Private m_mxCrl As MX.X509Crl

    Public Sub New()
        Dim kpCa As AsymmetricCipherKeyPair = Nothing, kpOther As AsymmetricCipherKeyPair = Nothing
        m_vCa = certMake("CN=Test CA", Nothing, kpCa)
        ' Mono's X509Store loses the private key of about one random RSA key in twenty (HasPrivateKey
        ' False): the signer's key comes from a seeded generator, the same key every run.
        Dim vSecureRandom = SecureRandom.GetInstance("SHA256PRNG", False)
        vSecureRandom.SetSeed(System.Text.Encoding.ASCII.GetBytes("signer"))
        m_vSigner = certMake("CN=signer, O=Test", kpCa, Nothing, "CN=Test CA", vSecureRandom)
        certMake("CN=Test CA", Nothing, kpOther)
        m_vSignerForged = certMake("CN=signer, O=Test", kpOther, Nothing, "CN=Test CA")

        m_mxCa = New MX.X509Certificate(m_vCa.RawData)
        m_mxSigner = New MX.X509Certificate(m_vSigner.RawData)
        m_mxSigner.RSA = CType(m_vSigner.PrivateKey, RSA)
        Dim vCrlGen As New Org.BouncyCastle.X509.X509V2CrlGenerator()
        vCrlGen.SetIssuerDN(New X509Name("CN=Test CA"))
        vCrlGen.SetThisUpdate(DateTime.UtcNow.AddDays(-1))
        vCrlGen.SetNextUpdate(DateTime.UtcNow.AddDays(1))
        m_mxCrl = New MX.X509Crl(vCrlGen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", kpCa.Private)).GetEncoded())

        MX.X509StoreManager.CurrentUser.Personal.Import(m_mxSigner)
        MX.X509StoreManager.LocalMachine.Personal.Import(m_mxSigner)
        MX.X509StoreManager.NewCurrentUser.TrustedRoot.Import(m_mxCa)
        MX.X509StoreManager.CurrentUser.TrustedRoot.Import(m_mxCa)
        MX.X509StoreManager.CurrentUser.IntermediateCA.Import(m_mxCrl)
    End Sub

    ''' <summary>A certificate with its private key, signed by kpIssuer (self-signed when Nothing).</summary>
    Public Shared Function certMake(strSubj As String, kpIssuer As AsymmetricCipherKeyPair, ByRef kp As AsymmetricCipherKeyPair, Optional strIssuer As String = Nothing, Optional vSecureRandom As SecureRandom = Nothing) As X509Certificate2
        Dim vGen As New RsaKeyPairGenerator()
        vGen.Init(New KeyGenerationParameters(If(vSecureRandom, New SecureRandom()), 1024))
        kp = vGen.GenerateKeyPair()
        Dim vCertGen As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        vCertGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.Now.Ticks))
        vCertGen.SetSubjectDN(New X509Name(strSubj))
        vCertGen.SetIssuerDN(New X509Name(If(strIssuer, strSubj)))
        vCertGen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        vCertGen.SetNotAfter(DateTime.UtcNow.AddDays(30))
        vCertGen.SetPublicKey(kp.Public)
        vCertGen.AddExtension(X509Extensions.BasicConstraints, True, New BasicConstraints(kpIssuer Is Nothing))
        Dim vCert = vCertGen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", If(kpIssuer, kp).Private))
        Dim vPkcs12Store = New Pkcs12StoreBuilder().Build()
        vPkcs12Store.SetKeyEntry("k", New AsymmetricKeyEntry(kp.Private), {New X509CertificateEntry(vCert)})
        Using ms As New MemoryStream()
            vPkcs12Store.Save(ms, "pw".ToCharArray(), New SecureRandom())
            Return New X509Certificate2(ms.ToArray(), "pw", X509KeyStorageFlags.Exportable)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        MX.X509StoreManager.CurrentUser.Personal.Remove(m_mxSigner)
        MX.X509StoreManager.LocalMachine.Personal.Remove(m_mxSigner)
        MX.X509StoreManager.NewCurrentUser.TrustedRoot.Remove(m_mxCa)
        MX.X509StoreManager.CurrentUser.TrustedRoot.Remove(m_mxCa)
        MX.X509StoreManager.CurrentUser.IntermediateCA.Remove(m_mxCrl)
        For Each vFlags In {CspProviderFlags.NoFlags, CspProviderFlags.UseMachineKeyStore}
            Dim vCsp As New RSACryptoServiceProvider(New CspParameters() With {
                .KeyContainerName = Mono.Security.Cryptography.CryptoConvert.ToHex(m_mxSigner.Hash), .Flags = vFlags})
            vCsp.PersistKeyInCsp = False
            vCsp.Clear()
        Next
    End Sub
End Class
