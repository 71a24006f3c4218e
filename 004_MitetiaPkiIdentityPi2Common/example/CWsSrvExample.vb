''' <summary>
''' The concrete factory the example application hands to CWsSrv: its one service for its
''' namespace, an error for any other.
''' </summary>
Public Class CWsSrvFactoryExample
    Inherits CWsSrvFactory

    Public Overrides Function CreateCWsSrv(ByVal strNs As String, ByVal strBinding As String) As CWsSrv
        If strNs = CWsSrvExample.STR_NS Then Return New CWsSrvExample(strBinding)
        Throw New Exception(String.Format("unknown namespace [{0}]", strNs))
    End Function
End Class

''' <summary>
''' The example service (version 1.0). fEcho answers its param with the binding it came by;
''' fArtifacts wants the artifact of the SP spExample in its param, else answers the error
''' "missing artifacts" naming that SP (CWsClt.ExchangeCheck then gets the ticket and retries);
''' fConfig answers the main configuration (CConfig.gLoadMain) and the configuration "example"
''' (CConfig.gInitConfigHandler: from the repo when there is one, else the local file).
''' </summary>
Public Class CWsSrvExample
    Inherits CWsSrv

    Public Const STR_NS As String = "urn:mitetia:example:web"

    ''' <summary>
    ''' A configuration as CConfig.gInitConfigHandler reads it.
    ''' </summary>
    Public Class CConfigHandler
        Public name As String
        Public bRemote As Boolean
    End Class

    Public Sub New(ByVal strBinding As String)
        MyBase.New(STR_NS, strBinding)
        m_strName = "wsExample"
        m_strVer = "1.0"
    End Sub

    Protected Overrides Sub Process()
        bfLogging.WriteFmt("CWsSrvExample::Process", "xml", "{0} {1}", m_strFunc, m_strParamIn)
        Dim vILogger = New CLoggingExtSerilogMy().fILoggerEnrich(Serilog.Log.Logger)
        vILogger.Information("{func} by {binding}", m_strFunc, m_strBinding)
        Select Case m_strFunc
            Case "fEcho"
                m_vStringBuilderResParam.AppendFormat("<echo binding=""{0}"">{1}</echo>", m_strBinding, XmlElemGetWithnoDefaultNs(m_vXmlElement, True))
            Case "fArtifacts"
                If m_vXmlElement.SelectSingleNode("a:artifacts/a:artifact[@sp='spExample']", m_vXmlNamespaceManager) Is Nothing Then
                    m_vCError.m_strObjectName = "err.auth.artifacts"
                    m_vCError.m_strDetail = "spExample"
                    Throw New Exception("missing artifacts")
                End If
                m_vStringBuilderResParam.Append("<ok/>")
            Case "fConfig"
                Dim vXmlElementMain = CConfig.gLoadMain()
                Dim vXmlElement = CConfig.gInitConfigHandler(New CConfigHandler With {.name = "example", .bRemote = CConfig.m_gstrUrl <> ""}, "configExample.xml")
                m_vStringBuilderResParam.Append(If(vXmlElementMain Is Nothing, "", vXmlElementMain.OuterXml))
                m_vStringBuilderResParam.Append(If(vXmlElement Is Nothing, "", vXmlElement.OuterXml))
            Case Else
                m_vCError.m_strObjectName = "err.func"
                Throw New Exception("unknown function")
        End Select
    End Sub
End Class
