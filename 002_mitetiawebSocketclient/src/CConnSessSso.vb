''' <summary>
''' Sends strReq as an echo request in the sso namespace through the inherited blocking request path
''' and returns the response element's inner text.
''' </summary>
Friend Class CConnSessSso
    Inherits CConnSess

    Public Sub New()
        MyBase.New("sessSso")
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/sso"

    End Sub

    Public Function fEcho(strReq As String) As String

        Dim strRes As String = xmlQuery(m_strNs,
                                        "fEcho",
                                        strReq)
        strRes = Task.Run(Function() fReq(strRes)).Result
        Return m_vXmlElementRes.InnerText

    End Function

End Class
