Imports mitetia.middleware.client.layer1.l1

''' <summary>
''' Forwards the request to the CLIENTXLib COM credential component and returns that component's
''' reply as the whole response, instead of a standard res envelope.
''' </summary>
Friend Class CWsCredentialSc2Local
    Inherits CWsSrv

    Private Shared m_gSTR As String

    Private m_bResBuildSkip As Boolean
    Private m_strGuid As String

    Private Shared m_gvCookieContainer As System.Net.CookieContainer = New System.Net.CookieContainer

    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs, strBinding)

        m_strName = "wsCredentialSc2Local"
        m_strVer = "0.1"
        m_strErrSrcDefault = "WS_CredentialLocal (" & System.Environment.MachineName & ")"
    End Sub

    Protected Overrides Sub Process()
        Dim x As CLIENTXLib.Application = New CLIENTXLib.Application()
        Dim x2 As CLIENTXLib.IWsCredentialSc2Local = x.IWsCredentialSc2LocalCreate()
        ' The owner document is sent, not just the param element, so the COM side receives the
        ' full req envelope.
        Dim strIn As String = m_vXmlElement.OwnerDocument.OuterXml

        m_vStringBuilderRes.Length = 0
        m_vStringBuilderRes.Append(x2.Exchange(strIn))

        ' The flag stops ResBuild from clearing the builder and overwriting the COM reply. If
        ' Process throws before this line, the base ResBuild builds the usual envelope with its
        ' errors.
        m_bResBuildSkip = True
    End Sub

    Public Overrides Sub ResBuild()
        If Not (m_bResBuildSkip) Then MyBase.ResBuild()
    End Sub

End Class
