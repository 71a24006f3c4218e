Imports Mitetia.Pki.Identity.Pi2.Common
Imports mitetia.middleware.client.layer1.l1

Partial Friend Class CWsIdp
    Inherits CWsSrv

    Friend m_bAuthClean As Boolean
    Friend m_strGuid As String

    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs, strBinding)

        m_strName = "wsIdp"
        m_strVer = "1.0"
        m_strErrSrcDefault = "WS_IDP (" & System.Environment.MachineName & ")"
    End Sub

    Protected Overrides Sub Process()
        m_strGuid = CType(m_vObject, String)

        Try
            Select Case m_strFunc
                Case "fApicomMapPid"
                    apicomMapPid()

                Case "fCredentialGet"
                    credentialGet()
                Case "fCredentialSet"
                    credentialSet()

                Case "fCredentialsGet"
                    credentialsGet()

                Case "fCurrentOfficeSubOfficeUserGet"
                    currentOfficeSubOfficeUserGet()

                Case "fLogout"
                    logout()

                Case "fOfficesSubOfficeGet"
                    officesSubOfficeGet()

                Case "fSpUrlGet"
                    spUrlGet()
                Case "fTicketGet"
                    ticketGet()

                Case Else
                    Throw New Exception("unknown function")
            End Select
        Catch ex As Exception
            If ex.Message = "not authenticated" And m_bAuthClean Then CGlobal.authCtx.clean()

            If Not ex.Message.StartsWith("not authenticated") Then
                CGlobal.log.Write("CWsIdp::Process", "{e}", String.Format("EXCEPTION guid={0} {1}", m_strGuid, CMisc.gEx2Str(ex, 0)))
            End If
            Throw
        End Try
    End Sub
End Class
