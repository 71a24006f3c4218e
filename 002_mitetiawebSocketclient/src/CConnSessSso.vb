Friend Class CConnSessSso
    Inherits CConnSess

    Public Sub New()
        MyBase.New("sessSso")
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/sso"

    End Sub

    ''' <summary>
    ''' Returns the whole inner text of the reply element rather than a selected response node.
    ''' </summary>
    Public Function fEcho(strReq As String) As String

        Dim strRes1 As String = xmlQuery(m_strNs,
                                         "fEcho",
                                         strReq)
        strRes1 = Task.Run(Function() fReq(strRes1)).Result
        Return m_vXmlElementRes.InnerText

    End Function

End Class
