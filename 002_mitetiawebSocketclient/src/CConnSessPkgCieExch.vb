''' <summary>
''' Wraps session-context calls in XML queries for one namespace and sends each through the
''' inherited fReq, blocking until it completes. contextStateInit sends the optional session guid
''' and stores the returned guid as the connection id. Quit, reset and query then attach that id
''' when it is set. Results are read from the inherited m_vXmlElementRes after each call.
''' </summary>
Friend Class CConnSessPkgCieExch
    Inherits CConnSess

    ''' <summary>
    ''' An unset id (Nothing) and "" both count as absent, since VB's = "" treats them alike.
    ''' </summary>
    Friend m_strConnId As String
    Friend m_strSessId As String

    Public Sub New()
        MyBase.New("sessPkgCieExch")
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/pkgCieExch"

    End Sub

    Public Sub contextStateInit()

        ' With m_strSessId "abc" the body is <query guidSess="abc"/>; otherwise it is <query/>.
        Dim strRes As String = xmlQuery(m_strNs,
                                        "fContextStateInit",
                                        String.Format("<query{0}/>",
                                                      If(m_strSessId = "", "", String.Format(" guidSess=""{0}""",
                                                                                            m_strSessId))))
        ' Result blocks the caller, and a failure inside fReq is rethrown as an
        ' AggregateException.
        strRes = Task.Run(Function() fReq(strRes)).Result
        ' Reads m_vXmlElementRes, not strRes, so it must follow the blocking call.
        m_strConnId = m_vXmlElementRes.SelectSingleNode("a:response/@guid", m_vXmlNamespaceManager).Value
    End Sub

    Public Sub contextStateQuit()

        ' With no connection id there is nothing to quit, so no request is sent.
        If (m_strConnId = "") Then Return
        Dim strRes As String = xmlQuery(m_strNs,
                                        "fContextStateQuit",
                                        String.Format("<query guid=""{0}""/>",
                                                      m_strConnId))
        strRes = Task.Run(Function() fReq(strRes)).Result
    End Sub

    Public Sub contextStateReset()

        Dim strRes As String = xmlQuery(m_strNs,
                                        "fContextReset",
                                        String.Format("<query{0}/>",
                                                      If(m_strConnId = "", "", String.Format(" guid=""{0}""",
                                                                                            m_strConnId))))
        strRes = Task.Run(Function() fReq(strRes)).Result
    End Sub

    Public Function fContextStateQuery(strReq As String) As String

        ' With no connection id yet, fContextInitQueryQuit is used instead.
        Dim strMethod As String = If(m_strConnId = "", "fContextInitQueryQuit", "fContextStateQuery")
        ' CDATA keeps markup in strReq from being parsed as part of the query element.
        Dim strRes As String = xmlQuery(m_strNs,
                                        strMethod,
                                        String.Format("<query{0}><![CDATA[{1}]]></query>",
                                                      If(m_strConnId = "", "", String.Format(" guid=""{0}""",
                                                                                            m_strConnId)),
                                                      strReq)
                                        )
        strRes = Task.Run(Function() fReq(strRes)).Result
        ' If the response has no text node, .Value on Nothing throws.
        Return m_vXmlElementRes.SelectSingleNode("a:response/text()", m_vXmlNamespaceManager).Value
    End Function

End Class
