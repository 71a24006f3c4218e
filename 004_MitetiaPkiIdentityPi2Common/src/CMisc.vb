Imports System.Web
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Data

Imports Mitetia.Logging

Public Class CMisc

  Shared Public Function gBitMaskSet(ByVal dw As Int32, ByVal i As Byte, ByVal b As Byte) As Int32
    ' Clears bit i and then ORs in b shifted to that position, working through Long/Double
    ' arithmetic. For example, dw=5, i=1, b=1 gives (5 And Not 2) Or 2 = 7. A b above 1 also sets
    ' higher bits.
    Return (dw And Not CLng((2 ^ i))) Or (b * (2 ^ i))
  End Function

  Shared Public Function gBitMaskGet(ByVal dw As Int32, ByVal i As Byte) As Byte
    ' Masks bit i and shifts it down to 0 or 1. For example, dw=6, i=2 gives (6 And 4) >> 2 = 1.
    Return CByte((dw And CLng((2 ^ i))) >> i)
  End Function

  Shared Public Function fQW2LDW(ByVal qw As Int64) As Int64
    ' Keeps only the low 32 bits as a non-negative Int64. For example, -1 gives 4294967295.
    Return (qw And &HFFFFFFFFL)
  End Function

  ''' <summary>
  ''' Converts a digit string from base iBase0 to base iBase through a BigInteger and left-pads the
  ''' result with zeros to nMin. For example, "ff" from base 16 to base 10 with nMin=5 gives
  ''' "00255". An input worth zero yields an empty string unless nMin is positive.
  ''' </summary>
  Shared Public Function gBaseConvert( _
    ByVal str As String, _
    ByVal iBase0 As Int32, _
    ByVal iBase As Int32, _
    ByVal nMin As Int32) As String

    Dim str0 As String = ""
    Const STR_DIGITS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    Dim bi0, bi1, biX As BigInteger
    Dim [cChar] As Char
    Dim iDigit As Int32
    Dim strBuf As String
    Dim i As Int32

    str = str.ToUpper()

    bi0 = 0
    For i = 0 To str.Length - 1
      [cChar] = str.Chars(i)
      iDigit = STR_DIGITS.IndexOf([cChar])
      ' Characters outside 0-9 and A-Z, such as spaces or dashes, are skipped rather than
      ' rejected, so "F-F" reads like "FF".
      If iDigit < 0 Then Continue For
      bi0 = bi0 * iBase0
      bi0 = bi0 + iDigit
    Next

    ' Repeated division by iBase produces the least significant digit first, and each new digit is
    ' prepended. BigInteger division truncates.
    While bi0 > CType(0, BigInteger)
      i = 0
      bi1 = bi0
      biX = bi1 Mod iBase
      i = CType(biX, Int32)
      bi0 = bi1 / iBase
      str0 = STR_DIGITS.Chars(i) + str0
    End While

    ' Pads only when the result is shorter than nMin. A longer result is never cut.
    nMin = nMin - str0.Length
    If nMin > 0 Then
      strBuf = New String("0"c, nMin)
      str0 = strBuf & str0
    End If

    Return str0
  End Function

  Public Shared Function gConvertBin2Obj(ByVal abyte() As Byte) As Object
    Dim vBinaryFormatter As New BinaryFormatter()
    Dim vMemoryStream As New MemoryStream()

    vMemoryStream.Write(abyte, 0, abyte.Length)
    ' Rewinds to the start, because writing left the position at the end and Deserialize reads
    ' from the current position.
    vMemoryStream.Position = 0

    Return vBinaryFormatter.Deserialize(vMemoryStream)
  End Function

  Public Shared Function gConvertObj2Bin(ByVal vo As Object) As Byte()
    Dim vBinaryFormatter As New BinaryFormatter()
    Dim vMemoryStream As New MemoryStream()
    Dim abyte() As Byte

    vBinaryFormatter.Serialize(vMemoryStream, vo)
    ' Rewinds before copying, so the array receives the whole serialized stream.
    vMemoryStream.Position = 0
    ReDim abyte(CInt(vMemoryStream.Length - 1))
    vMemoryStream.Read(abyte, 0, CInt(vMemoryStream.Length))

    gConvertObj2Bin = abyte

  End Function

  Public Shared Function gDtDump(ByVal dt As DateTime) As String
    ' Z is a literal character here, not a zone specifier. The appended Kind (Local, Utc or
    ' Unspecified) shows how the printed time should be read.
    Return String.Format("[{0:yyyy-MM-ddTHH:mm:ssZ}-{1}]",dt, dt.Kind)
  End Function

  ''' <summary>
  ''' Recursive dump. Level 0 starts with "EX-FULLDUMP:", and each exception follows on a new line
  ''' tagged EX-DUMP_level. An exception with one inner exception gives levels 0 and 1.
  ''' </summary>
  Public Shared Function gEx2Str(ByVal ex As Exception, l As Int32) As String

    Dim strBuf As String = ""
    If l = 0 Then strBuf = "EX-FULLDUMP:"
    strBuf &= String.Format("{0}[EX-DUMP_{1}::{2}]", vbNewLine, l, ex.ToString())
    If ex.InnerException IsNot Nothing Then strBuf &= String.Format("{0}", gEx2Str(ex.InnerException, l + 1))
    Return strBuf

  End Function

  ''' <summary>
  ''' Reads the whole text of the file whose path gFileName builds from the element. The Finally
  ''' block closes the reader even when opening or reading throws.
  ''' </summary>
  Public Shared Function gFile2String(ByVal vXmlElement As XmlElement) As String
    Dim vStreamReader As StreamReader = Nothing
    Dim strFileName As String

    Try
      strFileName = gFileName(vXmlElement)
      vStreamReader = File.OpenText(strFileName)
      Return (vStreamReader.ReadToEnd())
    Finally
      If vStreamReader IsNot Nothing Then vStreamReader.Close()
    End Try

  End Function

  ''' <summary>
  ''' Starts from the element's fn attribute and prefixes the dir attribute of the element and then
  ''' of each ancestor, stopping once the path begins with a drive letter, a colon and a slash. For
  ''' example, &lt;a dir="C:\x"&gt;&lt;b dir="y" fn="f.txt"/&gt;&lt;/a&gt; read at b gives "y\f.txt"
  ''' and then "C:\x\y\f.txt".
  ''' </summary>
  Public Shared Function gFileName(ByVal vXmlElement As XmlElement) As String
    Dim vXmlNode As XmlNode = Nothing
    Dim strDir0, strFileName As String

    strFileName = vXmlElement.GetAttribute("fn")

    vXmlNode = vXmlElement

    While vXmlNode IsNot Nothing
      strDir0 = CType(vXmlNode, XmlElement).GetAttribute("dir")
      ' A backslash is added only to a non-empty dir, so elements without dir contribute nothing.
      If strDir0 <> "" AndAlso (strDir0.EndsWith("\") = False) Then strDir0 = strDir0 & "\"
      strFileName = strDir0 & strFileName
      If strFileName.Length >= 3 AndAlso strFileName.Chars(1) = ":"c AndAlso (strFileName.Chars(2) = "/"c Or strFileName.Chars(2) = "\"c) Then
        Exit While
      End If
      ' At the top element, the parent is the XmlDocument, which TryCast turns into Nothing. That
      ' ends the loop, and a path with no absolute ancestor is returned relative.
      vXmlNode = TryCast(vXmlNode.ParentNode, XmlElement)
    End While
    Return strFileName
  End Function

  ''' <summary>
  ''' Prefers the proxy headers X-ORIGINAL-HOST, then X-Forwarded-Host, and returns "1|host" for
  ''' them. Otherwise it returns "0:host" from the request URL, so the separator also shows which
  ''' source was used.
  ''' </summary>
  Shared Public Function gFqdn() As String
    Dim str As String
    str = HttpContext.Current.Request.Headers("X-ORIGINAL-HOST")
    If str <> "" Then Return String.Format("{0}|{1}",1,str)
    str = HttpContext.Current.Request.Headers("X-Forwarded-Host")
    If str <> "" Then Return String.Format("{0}|{1}",1,str)
    Return String.Format("{0}:{1}",0,HttpContext.Current.Request.Url.Host)
  End Function

  ''' <summary>
  ''' Swaps the byte order of an Int16 or Int32 and returns Nothing for any other type. For example,
  ''' Int16 &amp;H0102 gives &amp;H0201, and Int32 1 gives 16777216.
  ''' </summary>
  Shared Public Function IntRev(ByVal vObject As Object) As Object

    Dim abyte(3) As Byte
    Dim oRetVal As Object = Nothing

    Select Case vObject.GetType.FullName

      Case "System.Int16"
        Array.Copy(BitConverter.GetBytes(CType(vObject, Int16)), abyte, 2)
        Array.Reverse(abyte, 0, 2)
        oRetVal = BitConverter.ToInt16(abyte, 0)

      Case "System.Int32"
        Array.Copy(BitConverter.GetBytes(CType(vObject, Int32)), abyte, 4)
        Array.Reverse(abyte, 0, 4)
        oRetVal = BitConverter.ToInt32(abyte, 0)

    End Select

    Return oRetVal

  End Function

  ''' <summary>
  ''' Selects what XmlNodeRemove matches: element text content, an attribute value, or a JSON string
  ''' value.
  ''' </summary>
  Public Enum E_NODERMTYPE
    TXT
    ATTR
    JSON
  End Enum

  ' exp: s=XmlNodeRemove(s,"a","XXX",1,1)
  ' rem some <a></a> within s
  Public Shared Function XmlNodeRemove(ByVal strXml As String, ByVal strNode As String, ByVal strReplace As String, ByVal nB As Int32, ByVal nE As Int32, Optional ByVal vE_NODERMTYPE As E_NODERMTYPE = E_NODERMTYPE.TXT, Optional ByRef n As Int32 = 0) As String
    Dim strStart As String = ""
    Dim strAtom0 As Char
    Dim strAtom1 As Char
    Dim strStop As String = ""
    Dim idx0 As Int32
    Dim strData As String = strXml
    Dim strBuf As String

    ' strStart is the token that opens a match, and strAtom0 is the character that must follow it,
    ' with a space also accepted. The value begins after strAtom1 and runs up to strStop.
    Select Case vE_NODERMTYPE
      Case E_NODERMTYPE.TXT
        strStart = "<" & strNode
        strAtom0 = ">"c
        strAtom1 = strAtom0
        strStop = "</" & strNode & ">"

      Case E_NODERMTYPE.ATTR
        strStart = " " & strNode
        strAtom0 = "="c
        strAtom1 = Chr(34)
        strStop = Chr(34)

      Case E_NODERMTYPE.JSON
        strStart = Chr(34) & strNode & Chr(34)
        strAtom0 = ":"c
        strAtom1 = Chr(34)
        strStop = Chr(34)
    End Select

    idx0 = 0
    ' n counts matches found and is returned ByRef. A match is replaced only when it is number
    ' nB..nE, counted from 1, and nE = -1 removes the upper bound. With nB=1 and nE=1, the first
    ' node's content becomes strReplace, the next match is located, and the method returns.
    While nE = -1 OrElse n <= nE
      ' Replaces everything from the start of the value up to, but not including, the next
      ' strStop, so the closing tag or quote stays.
      If n >= nB Then strData = strData.Substring(0, idx0) & strReplace & strData.Substring(strData.IndexOf(strStop, idx0))
      While 1 = 1
        idx0 = strData.IndexOf(strStart, idx0)
        If idx0 = -1 Then Return strData '=====================================>>
        strBuf = strData(idx0 + strStart.Length)
        ' Rejects longer names that share the prefix, such as "<ab" when searching for "<a", by
        ' requiring strAtom0 or a space right after the token.
        If strBuf = strAtom0 Or strBuf = " "c Then Exit While '======================>>
        idx0 = idx0 + strStart.Length
      End While
      ' Moves idx0 just past the next strAtom1, which is the '>' or the opening quote. The value
      ' starts there, and the next pass may replace it.
      idx0 = strData.IndexOf(strAtom1, idx0 + strStart.Length) + 1
      n = n + 1
    End While

    XmlNodeRemove = strData

  End Function

#Region "crypto"

#Region "Base64"

  ''' <summary>
  ''' Base64 text to UTF-8 string. Base64SsTo is the inverse.
  ''' </summary>
  Shared Function Base64SsFrom(ByVal str As String) As String
    Base64SsFrom = System.Text.Encoding.UTF8.GetString( _
      Convert.FromBase64String(str))
  End Function

  Shared Function Base64SsTo(ByVal str As String) As String
    Base64SsTo = Convert.ToBase64String( _
      System.Text.Encoding.UTF8.GetBytes(str))
  End Function

#End Region

#Region "hash"

  ''' <summary>
  ''' SHA-1 digest, always 20 bytes. The Bs, Sb and Ss variants add UTF-8 input encoding and/or a
  ''' Base64 output, which is 28 characters.
  ''' </summary>
  Public Shared Function HashComputeBb(ByVal aByte() As Byte) As Byte()
    Dim vSHA1CryptoServiceProvider As New System.Security.Cryptography.SHA1CryptoServiceProvider
    HashComputeBb = vSHA1CryptoServiceProvider.ComputeHash(aByte)
  End Function

  Public Shared Function HashComputeBs(ByVal aByte() As Byte) As String
    HashComputeBs = System.Convert.ToBase64String(HashComputeBb(aByte))
  End Function

  Public Shared Function HashComputeSb(ByVal str As String) As Byte()
    HashComputeSb = HashComputeBb(System.Text.Encoding.UTF8.GetBytes(str))
  End Function

  Public Shared Function HashComputeSs(ByVal str As String) As String
    HashComputeSs = HashComputeBs(System.Text.Encoding.UTF8.GetBytes(str))
  End Function

#End Region

#Region "compression"

  Shared Function Deflate(ByVal aByte() As Byte) As Byte()
    Dim memoryStream As New MemoryStream()
    Dim vDeflateStream As New System.IO.Compression.DeflateStream(memoryStream, System.IO.Compression.CompressionMode.Compress, False)

    vDeflateStream.Write(aByte, 0, aByte.Length)
    vDeflateStream.Flush()
    ' Close writes the final compressed block, so ToArray must come after it. ToArray still works
    ' on the MemoryStream that Close also closed.
    vDeflateStream.Close()

    Deflate = memoryStream.ToArray()
  End Function

  Shared Function Inflate(ByVal aByte() As Byte) As Byte()
    Dim memoryStream As New MemoryStream(aByte)
    ' ReDim makes a new 1024-byte work buffer, while the input stream keeps the original array.
    ' Each Read below uses only its first 32 bytes.
    ReDim aByte(1023)
    Dim memoryStream0 As New MemoryStream()
    Dim vDeflateStream As New System.IO.Compression.DeflateStream(memoryStream, System.IO.Compression.CompressionMode.Decompress)
    Dim n As Int32

    While True
      n = vDeflateStream.Read(aByte, 0, 32)
      If n <= 0 Then Exit While
      memoryStream0.Write(aByte, 0, n)
    End While

    Inflate = memoryStream0.ToArray()
    vDeflateStream.Close()
  End Function

#End Region

#Region "signeq/pki"

  ' cert store
  Shared Function certFromStore( _
    ByVal vX509Certificate2 As X509Certificate2, _
    ByVal bLm As Boolean) As X509Certificate2

    Dim vX509Store As X509Store = Nothing

    ' Returns the certificate from the My store (LocalMachine when bLm is true, otherwise
    ' CurrentUser) whose thumbprint equals the given one, or Nothing. The store is closed in
    ' Finally, including on the early Exit Function.
    certFromStore = Nothing
    Try
      vX509Store = New X509Store(StoreName.My, If(bLm = True, StoreLocation.LocalMachine, StoreLocation.CurrentUser))
      vX509Store.Open(OpenFlags.ReadOnly)
      For Each vX509Certificate2Store As X509Certificate2 In vX509Store.Certificates
        If vX509Certificate2Store.Thumbprint = vX509Certificate2.Thumbprint Then
          certFromStore = vX509Certificate2Store
          Exit Function
        End If
      Next
    Finally
      If vX509Store IsNot Nothing Then vX509Store.Close()
    End Try

  End Function

  Shared Public Function rsaSign( _
    ByVal strData As String, _
    ByVal vX509Certificate2 As X509Certificate2, _
    ByVal strStore As String) As String

    Dim vRSACryptoServiceProvider As RSACryptoServiceProvider
    Dim vSHA1Managed As New SHA1Managed
    Dim vUTF8Encoding As New UTF8Encoding
    Dim abyte() As Byte
    Dim abyte0() As Byte
    Dim aByteHash() As Byte
    Dim nIdx As Int32

    ' A non-empty strStore replaces the certificate with its store copy: "LM" selects
    ' LocalMachine, and any other value selects CurrentUser.
    If strStore <> "" Then vX509Certificate2 = certFromStore(vX509Certificate2, strStore = "LM")
    If vX509Certificate2 Is Nothing OrElse vX509Certificate2.HasPrivateKey = False Then Throw New Exception("no certificate or no private key")

    vRSACryptoServiceProvider = CType(vX509Certificate2.PrivateKey, RSACryptoServiceProvider)
    ' The payload is "timestamp$data", with the time to the second in invariant culture. rsaVerify
    ' splits at the first $ and checks the age.
    aByteHash = vUTF8Encoding.GetBytes($"{DateTime.Now.ToString("yyyy/MM/dd-HH:mm:ss", Globalization.CultureInfo.InvariantCulture)}${strData}")
    ' Layout: 4-byte signature length, signature, 4-byte certificate length, DER certificate,
    ' payload. The lengths use BitConverter's machine byte order. For a 2048-bit key, the first
    ' two parts take 4+256 = 260 bytes.
    ReDim abyte(CInt(4 + vRSACryptoServiceProvider.KeySize / 8 - 1))
    abyte0 = BitConverter.GetBytes(CInt(vRSACryptoServiceProvider.KeySize / 8))
    nIdx = 0
    Array.Copy(abyte0, 0, abyte, nIdx, abyte0.Length)
    nIdx = nIdx + abyte0.Length
    abyte0 = vRSACryptoServiceProvider.SignHash(vSHA1Managed.ComputeHash(aByteHash), CryptoConfig.MapNameToOID("SHA1"))
    Array.Copy(abyte0, 0, abyte, nIdx, abyte0.Length)
    nIdx = nIdx + abyte0.Length
    abyte0 = BitConverter.GetBytes(vX509Certificate2.RawData.Length)
    ' Grows the buffer for the certificate length field and the certificate bytes, and the next
    ' ReDim grows it for the payload.
    ReDim Preserve abyte(abyte.Length + abyte0.Length + vX509Certificate2.RawData.Length - 1)
    Array.Copy(abyte0, 0, abyte, nIdx, abyte0.Length)
    nIdx = nIdx + abyte0.Length
    Array.Copy(vX509Certificate2.RawData, 0, abyte, nIdx, vX509Certificate2.RawData.Length)
    nIdx = nIdx + vX509Certificate2.RawData.Length
    ReDim Preserve abyte(abyte.Length + aByteHash.Length - 1)
    Array.Copy(aByteHash, 0, abyte, nIdx, aByteHash.Length)
    Return Convert.ToBase64String(abyte)
  End Function

  Public Shared Function rsaVerify( _
    ByVal str As String, _
    ByVal vX509Certificate2Ca As X509Certificate2) As String

    Dim vUTF8Encoding As New UTF8Encoding
    Dim vRSACryptoServiceProvider As RSACryptoServiceProvider
    Dim vSHA1Managed As New SHA1Managed
    Dim abyte, abyte0, aByteSignature, aByteCert As Byte()
    Dim nLenSigned, nIdx As Int32
    Dim strData As String
    Dim vDateTime As DateTime
    Dim astr() As String
    Dim vX509Certificate2 As X509Certificate2

    ' Reads the layout written by rsaSign: a length-prefixed signature, then a length-prefixed
    ' certificate, then the remaining bytes as UTF-8 payload.
    abyte = Convert.FromBase64String(str)
    nIdx = 0
    nLenSigned = BitConverter.ToInt32(abyte, nIdx)
    nIdx = nIdx + 4
    ReDim aByteSignature(nLenSigned - 1)
    Array.Copy(abyte, nIdx, aByteSignature, 0, nLenSigned)
    nIdx = nIdx + nLenSigned
    nLenSigned = BitConverter.ToInt32(abyte, nIdx)
    nIdx = nIdx + 4
    ReDim aByteCert(nLenSigned - 1)
    Array.Copy(abyte, nIdx, aByteCert, 0, nLenSigned)
    nIdx = nIdx + nLenSigned
    vX509Certificate2 = New X509Certificate2(aByteCert)
    strData = vUTF8Encoding.GetString(abyte, nIdx, abyte.Length - nIdx)
    abyte0 = vSHA1Managed.ComputeHash(vUTF8Encoding.GetBytes(strData))
    vRSACryptoServiceProvider = CType(vX509Certificate2.PublicKey.Key, RSACryptoServiceProvider)
    ' Checks the signature with the embedded certificate's public key over the SHA-1 of the whole
    ' payload, timestamp included.
    If vRSACryptoServiceProvider.VerifyHash(abyte0, CryptoConfig.MapNameToOID("SHA1"), aByteSignature) = False Then Throw New Exception("invalid signature:modified")
    astr = strData.Split("$"c)
    vDateTime = DateTime.ParseExact(astr(0), "yyyy/MM/dd-HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    ' Rejects payloads more than 60 seconds older than this machine's clock, so the signer's and
    ' verifier's clocks must roughly agree.
    If DateTime.Now.Subtract(vDateTime).TotalSeconds > 60 Then Throw New Exception("invalid signature: too old")
    ' Removes "timestamp$" so that a $ inside the data survives.
    strData = strData.Substring(astr(0).Length + 1)
    ' The embedded certificate must also be signed by the given CA certificate, and data is
    ' returned only after all three checks pass.
    If Win32.Capi.CCert.IsCertSubjSignedbyCertIssurer( _
      vX509Certificate2.GetRawCertData(), _
      vX509Certificate2Ca.GetRawCertData()) = False Then Throw New Exception("invalid signature: not trusted")
    Return strData
  End Function

#End Region
#End Region

End Class
