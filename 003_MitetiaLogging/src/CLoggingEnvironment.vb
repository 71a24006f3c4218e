Imports System.Globalization
Imports System.Xml

''' <summary>
''' The writers of one &lt;Logging&gt; configuration and the entry point of their callers:
'''   &lt;Logging&gt;
'''     &lt;LogEntry type="class of a bfLogging" format="class of an ILoggingFormat" level="e" cat="xml"&gt;
'''       &lt;FileNameTemplate name="path of the log"/&gt;
'''       &lt;info .../&gt;   (the writer's own settings)
'''     &lt;/LogEntry&gt;
'''   &lt;/Logging&gt;
''' Classes are named as Type.GetType reads them ("Namespace.Class, Assembly"); format may be left
''' out for a writer that is its own format. The first environment initialised becomes the
''' default, which bfLogging.Write and bfLogging.WriteFmt use.
''' </summary>
Public Class CLoggingEnvironment

    ''' <summary>states of an environment: NOAI, initialised from its own &lt;Logging&gt;, so the
    ''' entries' info may be completed from the host (004's CInfoMy)</summary>
    <Flags>
    Public Enum E_S
        NOAI = 1
    End Enum

    Public Shared m_gCLoggingEnvironmentDefault As CLoggingEnvironment

    Public m_vCultureInfo As CultureInfo = CultureInfo.InvariantCulture
    Public m_vCInfoFactory As CInfoFactory = New CInfoFactory
    Public m_vListbfLogging As New List(Of bfLogging)
    Public m_eS As E_S

    Public Sub Init(vXmlNode As XmlNode)
        Dim vList As New List(Of bfLogging)
        For Each vXmlElement As XmlElement In vXmlNode.SelectNodes("LogEntry")
            Dim strFormat = vXmlElement.GetAttribute("format")
            Dim vILoggingFormat As ILoggingFormat = Nothing
            If strFormat <> "" Then vILoggingFormat = Activator.CreateInstance(Type.GetType(strFormat, True))
            Dim vbfLogging As bfLogging = Activator.CreateInstance(Type.GetType(vXmlElement.GetAttribute("type"), True), vILoggingFormat, vXmlElement)
            If vbfLogging.m_vILoggingFormat Is Nothing Then
                Throw New Exception(String.Format("LogEntry {0} has no format", vXmlElement.GetAttribute("type")))
            End If
            vList.Add(vbfLogging)
        Next
        SyncLock Me
            m_vListbfLogging = vList
            m_eS = m_eS Or E_S.NOAI
        End SyncLock
        SyncLock GetType(CLoggingEnvironment)
            If m_gCLoggingEnvironmentDefault Is Nothing Then m_gCLoggingEnvironmentDefault = Me
        End SyncLock
    End Sub

    Public Shared Function b(v As CLoggingEnvironment, s As E_S) As Boolean
        Return v IsNot Nothing AndAlso (v.m_eS And s) = s
    End Function

    Public Sub Write(strLoc As String, strCat As String, strMsg As String)
        WriteFmt(strLoc, strCat, "{0}", strMsg)
    End Sub

    ''' <summary>
    ''' One entry to every writer; a category holding "{e}" marks an error. A writer that fails
    ''' leaves the others writing: logging does not stop its caller.
    ''' </summary>
    Public Sub WriteFmt(strLoc As String, strCat As String, strFrmt As String, ParamArray args() As Object)
        Dim vCInfo = m_vCInfoFactory.Create()
        strCat = If(strCat, "")
        vCInfo.m_strLevel = If(strCat.Contains("{e}"), "e", "i")
        vCInfo.m_strCat = strCat.Replace("{e}", "")
        vCInfo.m_strLoc = strLoc
        vCInfo.m_strFrmt = strFrmt
        vCInfo.m_args = args
        SyncLock Me
            vCInfo.BeginLog()
            For Each vbfLogging In m_vListbfLogging
                Try
                    vbfLogging.Log(vCInfo)
                Catch ex As Exception
                    Trace.WriteLine(String.Format("{0} {1}: {2}", vbfLogging.GetType().Name, strLoc, ex.Message))
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends the default environment; the next one initialised becomes the default.
    ''' </summary>
    Public Shared Sub TermDefault()
        SyncLock GetType(CLoggingEnvironment)
            m_gCLoggingEnvironmentDefault = Nothing
        End SyncLock
    End Sub
End Class

''' <summary>
''' Enriches a Serilog logger with what the host knows of the current entry; this base adds
''' nothing (004's CLoggingExtSerilogMy adds session, request and delta).
''' </summary>
Public Class CLoggingExtSerilog
    Public Overridable Function fILoggerEnrich(vILogger As Serilog.ILogger) As Serilog.ILogger
        Return vILogger
    End Function
End Class

''' <summary>
''' The event log sources of this program: srcName("Glob") names the program's service and its
''' event source after the program's own name.
''' </summary>
Public Class CEventLog
    Public Shared m_gvCEventLog As New CEventLog

    Public Function srcName(str As String) As String
        Dim vAssembly = Reflection.Assembly.GetEntryAssembly()
        Return String.Format("{0}.{1}", If(vAssembly Is Nothing, "Mitetia", vAssembly.GetName().Name), str)
    End Function
End Class
