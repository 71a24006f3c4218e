Imports System.Web

''' <summary>
''' The Global class of the example application (web/Global.asax): at start it configures the
''' logging from the &lt;Logging&gt; of the mitetia.web section, a Serilog logger (the section's
''' serilog attribute names its file), hands in the factory of its services and reads the main
''' configuration.
''' </summary>
Public Class CGlobal
    Inherits CHttpApplication

    Public Shared m_gvXmlElementMain As XmlElement

    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Dim vXmlElement = CType(System.Configuration.ConfigurationManager.GetSection("mitetia.web"), XmlElement)
        Dim vCLoggingEnvironment As New CLoggingEnvironment
        vCLoggingEnvironment.m_vCInfoFactory = New CInfoFactoryMy
        vCLoggingEnvironment.Init(vXmlElement.SelectSingleNode("Logging"))
        If vXmlElement.GetAttribute("serilog") <> "" Then
            Serilog.Log.Logger = New Serilog.LoggerConfiguration().WriteTo.File(vXmlElement.GetAttribute("serilog"),
                outputTemplate:="{Timestamp:yyyy-MM-dd HH:mm:ss} sess={sess} req={req} delta={delta} {Message:lj}{NewLine}").CreateLogger()
        End If
        CWsSrvFactory.m_gCWsSrvFactory = New CWsSrvFactoryExample
        m_gvXmlElementMain = CConfig.gLoadMain()
        bfLogging.Write("CGlobal::Application_Start", "", "E")
    End Sub

    ''' <summary>
    ''' One application object serves many requests in turn: each request gets its own id, and
    ''' its session id is read again from its cookie. A client that accepts gzip gets the answer
    ''' compressed (as IIS's dynamic compression does).
    ''' </summary>
    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        m_strReqId = ""
        m_strSessionId = "NA"
        If If(Request.Headers("Accept-Encoding"), "").Contains("gzip") Then
            Response.Filter = New IO.Compression.GZipStream(Response.Filter, IO.Compression.CompressionMode.Compress)
            Response.AppendHeader("Content-Encoding", "gzip")
        End If
    End Sub

    ''' <summary>
    ''' Something kept in the session keeps it, so the session cookie names it on the next requests.
    ''' </summary>
    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        Session("t0") = DateTime.Now
    End Sub
End Class

''' <summary>
''' The section handler of mitetia.web: the section is its own XML element (CConfig.gLoadMain).
''' </summary>
Public Class CSectionHandlerXml
    Implements System.Configuration.IConfigurationSectionHandler

    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
        Return section
    End Function
End Class
