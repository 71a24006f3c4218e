' Supports XML web-service exchanges built around one element (m_vXmlElement) queried through
' m_vXmlNamespaceManager. Failures are recorded in m_vCError and collected in m_vArrayListCError.
' SelectSingleNodeCheck is the lookup behind the helper methods: on a missing required node or a
' wrong value it fills in the error and calls ThrowCError, which appends the error to the list and
' throws. Static helpers load XML text with external resolution and DTDs switched off, and strip a
' default namespace or the outer tags from an element's markup.
Imports System.Xml
Imports Mitetia.Pki.Identity.Pi2

Namespace l1
Public Class CWs
    Public Shared m_gstrHost As String = Environment.MachineName
    Public m_strErrSrcDefault As String = Environment.MachineName
    Public m_vCError As New Common.CError
    Public m_vArrayListCError As New ArrayList

    Public m_vXmlElement As Xml.XmlElement
    Public m_vXmlNamespaceManager As Xml.XmlNamespaceManager

    Public m_strName As String
    Public m_strVer As String
    Public m_strNs As String
    Public m_strId As String
    Public m_strFunc As String
    Public m_strHost As String

    Public m_strParamIn As String
    Public m_strParamOut As String

    Public m_vStringBuilderRes As System.Text.StringBuilder

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(ByVal strNs As String)
        Me.m_strNs = strNs
        Me.m_strName = "wsGeneric"
        Me.m_strVer = "UNK"
        Me.m_strId = "UNK"
        Me.m_strFunc = "UNK"
        Me.m_strHost = "UNK"
    End Sub

    Public Shared Sub g_init(ByVal vXmlElement As Xml.XmlElement)
        If vXmlElement Is Nothing Then Return

        ' The same attribute sets the maximum logged parameter length for both client and server
        ' classes.
        CWsClt.m_giLogLenMaxParam = vXmlElement.GetAttribute("logLenMaxParam")
        CWsSrv.m_giLogLenMaxParam = vXmlElement.GetAttribute("logLenMaxParam")
    End Sub

    Public Shared Sub gXmlLoadSecure(ByVal vXmlDocument As xml.XmlDocument, ByVal str As String)
        Try
            '-- prevent XXE
            vXmlDocument.XmlResolver = Nothing
            vXmlDocument.PreserveWhitespace = True
            Dim vStringReader = New System.IO.StringReader(str)
            Dim vXmlReaderSettings = New xml.XmlReaderSettings With {.XmlResolver = Nothing, .DtdProcessing = xml.DtdProcessing.Prohibit}
            Dim vXmlReader = xml.XmlReader.Create(vStringReader, vXmlReaderSettings)
            vXmlDocument.Load(vXmlReader)
        Catch ex As Exception
            If ex.Source = "System.Xml" Then
                ' The reader's DTD error is replaced by a short message; every other failure is
                ' rethrown unchanged.
                If ex.Message.StartsWith("For security reasons DTD is prohibited") Then
                    Throw New Exception("DTD prohibited")
                End If
            End If
            Throw
        End Try
    End Sub

    Public Shared Function XmlElemGetWithnoDefaultNs(ByVal vXmlElement As Xml.XmlElement, ByVal bInner As Boolean) As String
        Dim str = vXmlElement.OuterXml
        Dim i1 As Integer
        If bInner Then
            ' With bInner set, the text before the first '>' and from the last '<' onward is cut
            ' away. For example, <a xmlns="x"><b/></a> gives <b/>.
            i1 = str.IndexOf(">"c)
            str = str.Remove(0, i1 + 1)
            i1 = str.LastIndexOf("<"c)
            ' a self-closing element has no content
            If i1 < 0 Then Return ""
            str = str.Remove(i1, str.Length - i1)
        Else
            ' Only the first xmlns="..." is removed, and the +7 skips over the seven characters of
            ' xmlns=". For example, <a xmlns="x"><b/></a> gives <a ><b/></a>.
            i1 = str.IndexOf("xmlns=""")
            ' without a default namespace the markup is returned unchanged
            If i1 < 0 Then Return str
            Dim i2 = str.IndexOf("""", i1 + 7)
            str = str.Remove(i1, i2 - i1 + 1)
        End If
        Return str
    End Function

    Public Function SelectSingleNodeCheck(ByVal vCError As Common.CError, ByVal strPath As String, ByVal strVal As String, Optional ByVal vXmlElementCtxt As Xml.XmlElement = Nothing, Optional ByVal bRequired As Boolean = True) As Xml.XmlNode
        Dim strApp As String = ""
        Dim vCErrorPrev As Common.CError = Nothing
        If vCError IsNot Nothing Then
            ' A copy of the caller's error is kept, so the defaults and details written below can
            ' be undone if the lookup succeeds.
            vCErrorPrev = New Common.CError
            vCErrorPrev.CopyFrom(vCError)
        Else
            vCError = New Common.CError
        End If
        If vCError.m_strObjectName = "" Then vCError.m_strObjectName = "err.xml.valid"
        If vCError.m_strDescr = "" Then vCError.m_strDescr = "the XML is not valid"
        ' Without an explicit context, the path is evaluated relative to m_vXmlElement.
        If vXmlElementCtxt Is Nothing Then vXmlElementCtxt = m_vXmlElement
        Dim vXmlNode = vXmlElementCtxt.SelectSingleNode(strPath, m_vXmlNamespaceManager)
        If bRequired And vXmlNode Is Nothing Then
            vCError.m_strDetail = "the XML node [" & strPath & "] is absent"
            ThrowCError(vCError, False)
        End If
        If Not (vXmlNode Is Nothing Or strVal = "") Then
            ' Attributes are compared by Value and elements by InnerText. Any other node type is
            ' compared as an empty string.
            Select Case vXmlNode.NodeType
                Case XmlNodeType.Attribute
                    strApp = vXmlNode.Value
                Case XmlNodeType.Element
                    strApp = vXmlNode.InnerText
            End Select
            If strApp <> strVal Then
                vCError.m_strDetail = "the XML node [" & strPath & "] should be " & strVal
                ThrowCError(vCError, False)
            End If
        End If
        ' This is reached only when nothing was thrown, so a successful check leaves the caller's
        ' error object as it was.
        If vCErrorPrev IsNot Nothing Then vCError.CopyFrom(vCErrorPrev)
        Return vXmlNode
    End Function

    Public Sub ThrowCError(ByVal vCError As Common.CError, Optional ByVal bAddOnlyIfEmpty As Boolean = False, Optional ByVal bThrow As Boolean = True)
        If vCError.m_strSrc = "" Then vCError.m_strSrc = m_strErrSrcDefault
        ' The error is appended when the list is empty, or when the last entry is a different
        ' object and bAddOnlyIfEmpty is False. Raising the same object twice in a row therefore
        ' records it once.
        If m_vArrayListCError Is Nothing OrElse m_vArrayListCError.Count = 0 OrElse (m_vArrayListCError.Item(m_vArrayListCError.Count - 1) IsNot vCError AndAlso bAddOnlyIfEmpty = False) Then
            If m_vArrayListCError Is Nothing Then m_vArrayListCError = New ArrayList
            m_vArrayListCError.Add(vCError)
        End If
        If bThrow Then Throw New Exception(vCError.m_strDescr)
    End Sub

    Public Overridable Sub LogExch(ByVal bErr As Boolean)
    End Sub

    Public Function hlpXmlElemGetWithnoDefaultNs(ByVal vXmlElement As Xml.XmlElement, ByVal strPath As String, ByVal bInner As Boolean) As String
        ' With no element given, strPath is resolved from m_vXmlElement. With an element and a
        ' non-empty path, the path is resolved relative to that element.
        If vXmlElement Is Nothing Then
            vXmlElement = SelectSingleNodeCheck(m_vCError, strPath, "")
        ElseIf strPath <> "" Then
            vXmlElement = SelectSingleNodeCheck(m_vCError, strPath, "", vXmlElement)
        End If
        Dim str = CWs.XmlElemGetWithnoDefaultNs(vXmlElement, bInner)
        If str.StartsWith("<![CDATA[") Then
            ' "<![CDATA[" is 9 characters and "]]>" is 3, hence the 12. For example,
            ' <![CDATA[abc]]> has length 15, and Substring(9, 3) gives abc.
            str = str.Substring(9, str.Length - 12)
        End If
        Return str
    End Function

    Public Function hlpXmlElemGetWithnoDefaultNsCatch(ByVal vXmlElement As Xml.XmlElement, ByVal strPath As String, ByVal bInner As Boolean) As String
        Dim str As String = Nothing
        Try
            str = hlpXmlElemGetWithnoDefaultNs(vXmlElement, strPath, bInner)
        Catch ex As Exception
            ' A failed lookup leaves no trace: it returns Nothing and clears the recorded errors
            ' and the shared error's text.
            m_vArrayListCError.Clear()
            m_vCError.m_strDescr = ""
            m_vCError.m_strDetail = ""
        End Try
        Return str
    End Function

    Public Function hlpGetAttrVal(ByVal strPath As String) As String
        Dim b As Boolean
        Return hlpGetAttrVal(strPath, b)
    End Function

    Public Function hlpGetAttrVal(ByVal strPath As String, ByRef bPresent As Boolean) As String
        ' bRequired is False, so a missing node returns an empty string with bPresent False
        ' instead of throwing.
        Dim vXmlNode = SelectSingleNodeCheck(m_vCError, strPath, "", , False)
        bPresent = False
        hlpGetAttrVal = ""
        If vXmlNode Is Nothing Then Exit Function
        bPresent = True
        Return vXmlNode.Value
    End Function
End Class
End Namespace
