Imports System.Text.RegularExpressions
Imports Mitetia.Logging

''' <summary>
''' Origin control of the WebSocket servers, from the server option xmlFull:
'''   &lt;originCtl&gt;
'''     &lt;allow&gt;regex&lt;/allow&gt; ...  when any is given, an Origin must match one
'''     &lt;deny&gt;regex&lt;/deny&gt; ...    an Origin that matches one is refused
'''     &lt;pub url="http://host/path" nTop="5" periodMin="2" validMin="5"/&gt;  seen origins published
'''   &lt;/originCtl&gt;
''' Without the option every Origin passes. Every Origin seen is counted by the pub operation.
''' </summary>
Public Class COriginCtl

    Private m_vListRegexAllow As New List(Of Regex)
    Private m_vListRegexDeny As New List(Of Regex)
    Private m_vCOriginCtlOpPub As COriginCtlOpPub

    Public Sub New(xmlFull As String)
        Dim vXmlElementPub As XmlElement = Nothing

        If xmlFull <> "" Then
            Dim vXmlDocument As New XmlDocument
            vXmlDocument.LoadXml(xmlFull)
            For Each vXmlNode As XmlNode In vXmlDocument.DocumentElement.SelectNodes("allow")
                m_vListRegexAllow.Add(New Regex(vXmlNode.InnerText))
            Next
            For Each vXmlNode As XmlNode In vXmlDocument.DocumentElement.SelectNodes("deny")
                m_vListRegexDeny.Add(New Regex(vXmlNode.InnerText))
            Next
            vXmlElementPub = vXmlDocument.DocumentElement.SelectSingleNode("pub")
        End If
        m_vCOriginCtlOpPub = New COriginCtlOpPub(vXmlElementPub)
    End Sub

    ''' <summary>
    ''' Counts the Origin, lets the pub operation run when its time has come (on a pool thread, one
    ''' run at a time), and tells whether the Origin passes.
    ''' </summary>
    Public Function fCheck(strOrigin As String) As Boolean
        If strOrigin Is Nothing Then strOrigin = ""

        m_vCOriginCtlOpPub.add(strOrigin)
        Task.Run(Sub()
                     SyncLock m_vCOriginCtlOpPub
                         m_vCOriginCtlOpPub.process()
                     End SyncLock
                 End Sub)

        fCheck = Not m_vListRegexDeny.Any(Function(x) x.IsMatch(strOrigin)) AndAlso
            (m_vListRegexAllow.Count = 0 OrElse m_vListRegexAllow.Any(Function(x) x.IsMatch(strOrigin)))
        If Not fCheck Then bfLogging.Write("COriginCtl::fCheck", "{e}", String.Format("origin refused [{0}]", strOrigin))
    End Function

End Class


''' <summary>
''' A periodic operation of the origin control. process() does its work when m_dtNext has come,
''' every m_dwPeriodMin minutes; the data it gathers is valid m_dwValidMin minutes (m_dtExp). The
''' element's attributes periodMin and validMin, when present, replace the defaults given.
''' </summary>
Friend Class COriginCtlOp

    Protected m_dtNext As Date
    Protected m_dtExp As Date
    Protected m_strUrl As String = ""
    Protected m_dwPeriodMin As Integer
    Protected m_dwValidMin As Integer
    Protected m_dwOp As Integer

    Public Sub New(vXmlElement As XmlElement, dwPeriodMin As Integer, dwValidMin As Integer)
        m_dwPeriodMin = dwPeriodMin
        m_dwValidMin = dwValidMin
        If vXmlElement Is Nothing Then Return
        If vXmlElement.GetAttribute("periodMin") <> "" Then m_dwPeriodMin = CInt(vXmlElement.GetAttribute("periodMin"))
        If vXmlElement.GetAttribute("validMin") <> "" Then m_dwValidMin = CInt(vXmlElement.GetAttribute("validMin"))
    End Sub

    Public Overridable Sub process()
    End Sub

End Class
