Imports mitetia.middleware.client.layer1.l1
Imports Mitetia.Pki.Identity.Pi2.Common

Friend Class CWsInt
    Inherits l1.CWsSrv

    ''' <summary>
    ''' Shared cache. The file is read on the first fTest call and reused by later calls on every
    ''' instance while the cache is non-empty.
    ''' </summary>
    Private Shared m_gSTR As String

    Private m_strGuid As String

    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs, strBinding)

        m_strName = "wsInt"
        m_strVer = "1.0"
        m_strErrSrcDefault = "WS_INT (" & System.Environment.MachineName & ")"
    End Sub

    Protected Overrides Sub Process()
        m_strGuid = CType(m_vObject, String)

        Try
            Select Case m_strFunc
                Case "fTest"
                    ' The file content is inserted inside <a> without escaping, so it must be
                    ' valid XML content.
                    If m_gSTR = "" Then m_gSTR = System.IO.File.ReadAllText("c:/download/a/a.xml")
                    m_vStringBuilderResParam.Append(String.Format("<a>{0}</a>", m_gSTR))

                Case "fVer"
                    m_vStringBuilderResParam.Append(String.Format("<info ver=""{0}""/>", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()))

                Case Else
                    Throw New Exception("unknown function")

            End Select
        Catch ex As Exception
            ' Logs with the request guid, then rethrows so the base class records the error.
            CGlobal.m_gCGlobal.m_vCLoggingEnvironment.Write("CWsInt::Process", "{e}", String.Format("EXCEPTION guid={0} {1}", m_strGuid, CMisc.gEx2Str(ex, 0)))
            Throw
        End Try
    End Sub
End Class
