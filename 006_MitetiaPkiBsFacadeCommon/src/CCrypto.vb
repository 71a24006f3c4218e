' Signs a byte array as a PKCS#7/CMS signed message that embeds the content, and verifies such a
' message to return that content. Signing does not use the passed certificate object directly: it
' looks up the certificate with the same thumbprint in the personal store at the given location
' and signs with that store entry. The store is closed in every case, including when the lookup
' throws.
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Public Class CCrypto
	Public Overloads Shared Function gPkcs7Sign(ByVal aByte() As Byte, ByVal vX509Certificate2 As X509Certificate2, ByVal vStoreLocation As StoreLocation) As Byte()
		Dim vX509Store As X509Store = Nothing

		Try
			vX509Store = New X509Store(StoreName.My, vStoreLocation)
			vX509Store.Open(OpenFlags.ReadOnly)
			Dim oCertificates As X509Certificate2Collection = vX509Store.Certificates
			' The third argument True limits matches to certificates that pass validation, so an
			' expired or untrusted certificate ends in the "cannot find" exception even when it is
			' in the store.
			oCertificates = oCertificates.Find(X509FindType.FindByThumbprint, vX509Certificate2.Thumbprint, True)

			If oCertificates.Count = 0 Then
				Throw New Exception("canot find the certificate in the store")
			End If

			vX509Certificate2 = oCertificates.Item(0)

			Dim vContentInfo As New ContentInfo(aByte)
			Dim vSignedCms As New SignedCms(vContentInfo)
			Dim vCmsSigner As New CmsSigner(vX509Certificate2)

			vSignedCms.ComputeSignature(vCmsSigner)

			Return vSignedCms.Encode
		Finally
			If vX509Store IsNot Nothing Then vX509Store.Close()
		End Try
	End Function

	Public Overloads Shared Function gPkcs7Verify(ByVal aByte() As Byte) As Byte()
		Dim vSignedCms As New SignedCms()
		vSignedCms.Decode(aByte)

		' False means the signer certificate chain is validated as well as the signature; any
		' failure throws, so the content is returned only for a message that passed both checks.
		vSignedCms.CheckSignature(False)

		Return vSignedCms.ContentInfo.Content
	End Function
End Class
