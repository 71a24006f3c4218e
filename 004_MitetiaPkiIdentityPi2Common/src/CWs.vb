' Provides an ASP.NET page that reads a raw POSTed SOAP body, hands it to CWsSrv.Exchange and
' writes the result back as UTF-8 XML. CWs is the shared XML helper: it holds a loaded element and
' a namespace manager. Its lookups fill in the shared CError, add it to m_vArrayListCError and
' throw when a required node is missing or has the wrong value. gXmlLoadSecure loads documents
' with DTDs prohibited. CError is the error record the lookups fill, copy, restore and serialize.
Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports Mitetia.Pki.Common
Imports Mitetia.Pki.Common.Xml
Imports System.Collections
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Web
Imports Mitetia.Logging
Imports System.Web.Services.Protocols

Public Class CWsSrvAspx
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form. 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Il metodo richiesto da Progettazione Web Form prevede 
        'che il contenuto venga modificato con l'Editor codice.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strResult As String, strAcceptEncoding As String, bResult() As Byte
        Dim vUTF8Encoding As New System.Text.UTF8Encoding()
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        ' Only POST is processed. Any other method gets an empty, non-cached response.
        If Request.HttpMethod <> "POST" Then Exit Sub
        Dim bXmlSoap As Byte() = Request.BinaryRead(Request.TotalBytes)
        Dim strXmlSoap As String = Encoding.UTF8.GetString(bXmlSoap)
        Dim vCWsSrv As New CWsSrv
        strResult = vCWsSrv.Exchange(strXmlSoap, "aspx", Nothing, Nothing)
        Response.ContentType = "text/xml;charset=utf-8"
        strAcceptEncoding = Request.Headers.Get("Accept-Encoding")
        bResult = vUTF8Encoding.GetBytes(strResult)
        ' Content-Length is the uncompressed UTF-8 byte count, so it is sent only when the client
        ' does not list gzip. The IndexOf match is case-sensitive.
        If strAcceptEncoding Is Nothing OrElse strAcceptEncoding.IndexOf("gzip") = -1 Then Response.AddHeader("Content-Length", bResult.Length)
        Response.OutputStream.Write(bResult, 0, bResult.Length)
        ' Response.End stops further page processing after the body is written.
        Response.End()
    End Sub

End Class
Public Class CWs
    Public Shared m_gstrHost As String = Environment.MachineName
    ''' <summary>
    ''' A Nothing element leaves both log limits unchanged. Otherwise the client and server limits
    ''' get the same attribute value.
    ''' </summary>
    Public Shared Sub g_init(vXmlElement As System.Xml.XmlElement)
        If vXmlElement Is Nothing Then Exit Sub
        CWsClt.m_giLogLenMaxParam = vXmlElement.GetAttribute("logLenMaxParam")
        CWsSrv.m_giLogLenMaxParam = vXmlElement.GetAttribute("logLenMaxParam")
    End Sub
    ''' <summary>
    ''' ThrowCError uses this as the error source when a CError has none.
    ''' </summary>
    Public m_strErrSrcDefault As String = System.Environment.MachineName
    ''' <summary>
    ''' A single error record that the hlp helpers reuse for every lookup. It is cleared by
    ''' hlpXmlElemGetWithnoDefaultNsCatch.
    ''' </summary>
    Public m_vCError As New CError()
    Public m_vArrayListCError As New ArrayList
    Public m_vXmlElement As System.Xml.XmlElement
    Public m_vXmlNamespaceManager As System.Xml.XmlNamespaceManager
    Public m_strName As String
    Public m_strVer As String
    Public m_strNs As String
    Public m_strId As String
    Public m_strFunc As String
    Public m_strHost As String
    Public m_strParamIn As String
    Public m_strParamOut As String
    Public m_vStringBuilderRes As StringBuilder
    Sub New()
        Me.New("")
    End Sub
    ''' <summary>
    ''' Every identifying field starts as "UNK" until a caller fills it in.
    ''' </summary>
    Sub New(strNs As String)
        m_strNs = strNs
        m_strName = "wsGeneric"
        m_strVer = "UNK"
        m_strId = "UNK"
        m_strFunc = "UNK"
        m_strHost = "UNK"
    End Sub

    Shared Sub gXmlLoadSecure(vXmlDocument As System.Xml.XmlDocument, str As String)
        Try
            vXmlDocument.XmlResolver = Nothing
            vXmlDocument.PreserveWhitespace = True
            Dim stringReader As New System.IO.StringReader(str)
            ' Parsing goes through an XmlReader with DTD processing prohibited and no resolver, so
            ' a document carrying a DTD fails instead of expanding entities.
            Dim xmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(stringReader, New XmlReaderSettings() With {.XmlResolver = Nothing, .DtdProcessing = DtdProcessing.Prohibit})
            vXmlDocument.Load(xmlReader)
        Catch vException As Exception
            ' The DTD failure is recognised by its English message prefix and rewritten as "DTD
            ' prohibited". Any other failure, including a localized message, is rethrown
            ' unchanged.
            If vException.Source = "System.Xml" AndAlso vException.Message.StartsWith("For security reasons DTD is prohibited") Then Throw New Exception("DTD prohibited")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' With bInner, the markup up to the first "&gt;" and from the last "&lt;" is cut. For example,
    ''' &lt;a x="1"&gt;hi&lt;/a&gt; gives "hi". Otherwise only the first xmlns="..." text is
    ''' removed. For example, &lt;a xmlns="u"&gt;&lt;b/&gt;&lt;/a&gt; becomes &lt;a
    ''' &gt;&lt;b/&gt;&lt;/a&gt;. Nested default declarations stay.
    ''' </summary>
    Shared Function XmlElemGetWithnoDefaultNs(vXmlElement As XmlElement, bInner As Boolean) As String
        ' riscrive gli elementi del xmlns=default 
        Dim strXml As String, iNs As Integer, iNsEnd As Integer
        strXml = vXmlElement.OuterXml
        If bInner = True Then
            iNs = InStr(strXml, ">")
            strXml = strXml.Remove(0, iNs)
            iNs = InStrRev(strXml, "<")
            ' a self-closing element has no content
            If iNs = 0 Then Return ""
            strXml = strXml.Remove(iNs - 1, strXml.Length - iNs + 1)
        Else
            iNs = InStr(strXml, "xmlns=""")
            ' without a default namespace the markup is returned unchanged
            If iNs = 0 Then Return strXml
            iNsEnd = InStr(iNs + 7, strXml, """")
            strXml = strXml.Remove(iNs - 1, iNsEnd - iNs + 1)
        End If
        Return strXml
    End Function

    ''' <summary>
    ''' Snapshots the caller's CError so that defaults and details set here can be undone. The
    ''' lookup runs from vXmlElementCtxt, or from m_vXmlElement when none is given. A missing
    ''' required node, or a value that differs from a non-empty strVal, is recorded and thrown. On
    ''' success the caller's record is restored.
    ''' </summary>
    Function SelectSingleNodeCheck(vCError As CError, strPath As String, Optional strVal As String = "",
                                   Optional vXmlElementCtxt As XmlElement = Nothing, Optional bRequired As Boolean = True) As XmlNode
        Dim vXmlNode As XmlNode
        Dim strParam As String = ""
        Dim vCError0 As CError = Nothing
        If vCError IsNot Nothing Then
            vCError0 = New CError()
            vCError0.CopyFrom(vCError)
        Else
            vCError = New CError()
        End If
        If vCError.m_strObjectName = "" Then vCError.m_strObjectName = "err.xml.valid"
        If vCError.m_strDescr = "" Then vCError.m_strDescr = "the XML is not valid"
        If vXmlElementCtxt Is Nothing Then vXmlElementCtxt = m_vXmlElement
        vXmlNode = vXmlElementCtxt.SelectSingleNode(strPath, m_vXmlNamespaceManager)
        If bRequired And vXmlNode Is Nothing Then
            vCError.m_strDetail = "the XML node [" & strPath & "] is absent"
            ThrowCError(vCError, False, True)
        End If
        ' The value check runs only when the node exists and strVal is non-empty. Node types other
        ' than attribute or element leave strParam "", so they never match a non-empty strVal.
        If Not (vXmlNode Is Nothing Or strVal = "") Then
            Select Case vXmlNode.NodeType
                Case System.Xml.XmlNodeType.Attribute
                    strParam = vXmlNode.Value
                Case XmlNodeType.Element
                    strParam = vXmlNode.InnerText
            End Select
            If strParam <> strVal Then
                vCError.m_strDetail = "the XML node [" & strPath & "] should be " & strVal
                ThrowCError(vCError, False, True)
            End If
        End If
        ' Restoring happens only on success. A thrown error leaves its detail in the record and in
        ' the list.
        If Not vCError0 Is Nothing Then vCError.CopyFrom(vCError0)
        Return vXmlNode
    End Function
    Sub ThrowCError(vCError As CError, Optional bAddOnlyIfEmpty As Boolean = False, Optional bThrow As Boolean = True)
        If vCError.m_strSrc = "" Then vCError.m_strSrc = m_strErrSrcDefault
        ' With bAddOnlyIfEmpty the record is added only to an empty list. Otherwise it is added
        ' unless the same object is already last, which prevents a duplicate entry when the shared
        ' record fails twice in a row.
        If m_vArrayListCError Is Nothing OrElse m_vArrayListCError.Count = 0 OrElse (m_vArrayListCError(m_vArrayListCError.Count - 1) IsNot vCError AndAlso bAddOnlyIfEmpty = False) Then
            If m_vArrayListCError Is Nothing Then m_vArrayListCError = New ArrayList()
            m_vArrayListCError.Add(vCError)
        End If
        If bThrow = True Then Throw New Exception(vCError.m_strDescr)
    End Sub
    ''' <summary>
    ''' An empty hook, so subclasses can log an exchange, with bErr marking failure.
    ''' </summary>
    Overridable Sub LogExch(bErr As Boolean)

    End Sub
    ''' <summary>
    ''' With no element, strPath is resolved from m_vXmlElement. With an element and a path, the
    ''' path is resolved relative to that element. With an element and an empty path, the element
    ''' itself is used. The lookup is required, so a missing node throws.
    ''' </summary>
    Function hlpXmlElemGetWithnoDefaultNs(vXmlElement As XmlElement, strPath As String, bInner As Boolean) As String
        ' riscrive gli elementi del xmlns=default 
        If vXmlElement Is Nothing Then
            vXmlElement = SelectSingleNodeCheck(m_vCError, strPath, "")
        ElseIf strPath <> "" Then
            vXmlElement = SelectSingleNodeCheck(m_vCError, strPath, "", vXmlElement)
        End If
        Dim strXml As String = XmlElemGetWithnoDefaultNs(vXmlElement, bInner)
        ' Removes the 9-character "<![CDATA[" prefix and the 3-character "]]>" suffix. For
        ' example, "<![CDATA[x]]>" (13 characters) becomes Substring(9, 1) = "x".
        If strXml.StartsWith("<![CDATA[") Then strXml = strXml.Substring(9, strXml.Length - 12)
        Return strXml
    End Function
    Function hlpXmlElemGetWithnoDefaultNsCatch(vXmlElement As XmlElement, strPath As String, bInner As Boolean) As String
        Dim strXml As String = Nothing
        Try
            strXml = hlpXmlElemGetWithnoDefaultNs(vXmlElement, strPath, bInner)
        Catch vException As Exception
            ' On failure the whole error list is emptied, not just the entry this lookup added,
            ' and the method returns Nothing.
            m_vArrayListCError.Clear()
            m_vCError.m_strDescr = ""
            m_vCError.m_strDetail = ""
        End Try

        Return strXml
    End Function

    Function hlpGetAttrVal(strPath As String) As String
        Dim bPresent As Boolean
        Return hlpGetAttrVal(strPath, bPresent)
    End Function
    Function hlpGetAttrVal(strPath As String, ByRef bPresent As Boolean) As String
        ' bRequired False means an absent attribute does not throw. It returns "" with bPresent
        ' False, which tells an absent attribute apart from an empty one.
        Dim vXmlNode As XmlNode = SelectSingleNodeCheck(m_vCError, strPath, "", Nothing, bRequired:=False)
        bPresent = False
        hlpGetAttrVal = ""
        If vXmlNode Is Nothing Then Exit Function
        bPresent = True
        Return vXmlNode.Value
    End Function

End Class


Public Class CError
    Public m_strObjectName As String
    Public m_strSrc As String
    Public m_strCtxt As String
    Public m_strDescr As String
    Public m_strDetail As String
    Sub New()
    End Sub
    Sub New(strObjectName As String, strSrc As String, strCtxt As String, strDescr As String, strDetail As String)
        Me.New()
        m_strObjectName = strObjectName
        m_strSrc = strSrc
        m_strCtxt = strCtxt
        m_strDescr = strDescr
        m_strDetail = strDetail
        ' Only this constructor defaults the object name to "err.gen". The parameterless one
        ' leaves every field Nothing.
        If m_strObjectName = "" Then m_strObjectName = "err.gen"
    End Sub
    Sub Clear()
        m_strObjectName = ""
        m_strSrc = ""
        m_strCtxt = ""
        m_strDescr = ""
        m_strDetail = ""
    End Sub
    ''' <summary>
    ''' Only the detail is wrapped in CDATA, so markup in it survives as text. The other fields are
    ''' concatenated into the XML exactly as stored.
    ''' </summary>
    Sub Dump(vStringBuilder As StringBuilder)
        vStringBuilder.Append("<error>")
        vStringBuilder.Append("<objectName>" & m_strObjectName & "</objectName>")
        vStringBuilder.Append("<src>" & m_strSrc & "</src>")
        vStringBuilder.Append("<ctxt>" & m_strCtxt & "</ctxt>")
        vStringBuilder.Append("<descr>" & m_strDescr & "</descr>")
        vStringBuilder.Append("<detail><![CDATA[" & m_strDetail & "]]></detail>")
        vStringBuilder.Append("</error>")
    End Sub
    ''' <summary>
    ''' SelectSingleNodeCheck uses this to snapshot and restore a record field by field.
    ''' </summary>
    Sub CopyFrom(vCError As CError)
        m_strObjectName = vCError.m_strObjectName
        m_strSrc = vCError.m_strSrc
        m_strCtxt = vCError.m_strCtxt
        m_strDescr = vCError.m_strDescr
        m_strDetail = vCError.m_strDetail
    End Sub
    Overrides Function ToString() As String
        Return String.Format("Error:[oid:{0};src:{1};ctxt:{2};descr:{3};detail:{4};]", m_strObjectName, m_strSrc, m_strCtxt, m_strDescr, m_strDetail)
    End Function
End Class
