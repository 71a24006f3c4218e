Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A log writer, one for each &lt;LogEntry&gt; of the &lt;Logging&gt; configuration. For each entry its
''' ILoggingFormat fills m_vStringBuilder from m_vCInfo, then Dump writes the text out. This base
''' class appends it as a line to the file that FileNameTemplate/@name names, one file a day:
''' "name_yyyyMMdd.log" (002's CConn.gInit deletes the old ones by that pattern).
''' LogEntry/@level="e" keeps error entries only; LogEntry/@cat keeps the listed categories only.
''' </summary>
Public Class bfLogging
    Public m_vILoggingFormat As ILoggingFormat
    Public m_vCInfo As CInfo
    Public m_vStringBuilder As New StringBuilder
    Public m_strFileName As String = ""
    Public m_strLevel As String = ""
    Public m_strCat As String = ""

    Public Sub New(vILoggingFormat As ILoggingFormat, vXmlNode As XmlNode)
        ' A writer that is its own format (004's bfLoggingXml, bfLoggingAiTrace) needs none.
        m_vILoggingFormat = If(vILoggingFormat, TryCast(Me, ILoggingFormat))
        Dim vXmlElement = TryCast(vXmlNode, XmlElement)
        If vXmlElement Is Nothing Then Return
        m_strLevel = vXmlElement.GetAttribute("level")
        m_strCat = vXmlElement.GetAttribute("cat").ToLower()
        Dim vXmlElementFn = TryCast(vXmlElement.SelectSingleNode("FileNameTemplate"), XmlElement)
        If vXmlElementFn IsNot Nothing Then m_strFileName = vXmlElementFn.GetAttribute("name")
    End Sub

    ''' <summary>
    ''' Writes one entry through the environment's default, if there is one.
    ''' </summary>
    Public Shared Sub Write(strLoc As String, strCat As String, strMsg As String)
        Dim v = CLoggingEnvironment.m_gCLoggingEnvironmentDefault
        If v IsNot Nothing Then v.Write(strLoc, strCat, strMsg)
    End Sub

    Public Shared Sub WriteFmt(strLoc As String, strCat As String, strFrmt As String, ParamArray args() As Object)
        Dim v = CLoggingEnvironment.m_gCLoggingEnvironmentDefault
        If v IsNot Nothing Then v.WriteFmt(strLoc, strCat, strFrmt, args)
    End Sub

    Public Overridable Sub Log(vCInfo As CInfo)
        If m_strLevel = "e" AndAlso vCInfo.m_strLevel <> "e" Then Return
        If m_strCat <> "" AndAlso Not m_strCat.Split(","c).Contains(vCInfo.m_strCat.ToLower()) Then Return
        m_vCInfo = vCInfo
        m_vStringBuilder.Length = 0
        m_vILoggingFormat.WriteFmt2String(Me)
        Dump()
    End Sub

    Public Overridable Sub Dump()
        If m_strFileName = "" Then Return
        Dim strFile = String.Format("{0}_{1:yyyyMMdd}.log", m_strFileName, m_vCInfo.m_dt)
        Dim strDir = Path.GetDirectoryName(Path.GetFullPath(strFile))
        Directory.CreateDirectory(strDir)
        File.AppendAllText(strFile, m_vStringBuilder.ToString() & Environment.NewLine)
    End Sub
End Class

''' <summary>
''' Writes each entry to a file of its own: m_strFn, which is m_strPath.m_strExt unless the format
''' names it (004's bfLoggingXml: m_strPath plus the entry's own name). m_strPath is the
''' FileNameTemplate without its extension, m_strExt that extension.
''' </summary>
Public Class bfLoggingFileOnce
    Inherits bfLogging

    Public m_strPath As String = ""
    Public m_strFn As String = ""
    Public m_strExt As String = ""

    Public Sub New(vILoggingFormat As ILoggingFormat, vXmlNode As XmlNode)
        MyBase.New(vILoggingFormat, vXmlNode)
        If m_strFileName = "" Then Return
        m_strPath = Path.Combine(Path.GetDirectoryName(m_strFileName), Path.GetFileNameWithoutExtension(m_strFileName))
        m_strExt = Path.GetExtension(m_strFileName).TrimStart("."c)
    End Sub

    Public Overrides Sub Log(vCInfo As CInfo)
        m_strFn = m_strPath & "." & m_strExt
        MyBase.Log(vCInfo)
    End Sub

    Public Overrides Sub Dump()
        If m_strPath = "" Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(m_strFn)))
        File.WriteAllText(m_strFn, m_vStringBuilder.ToString())
    End Sub
End Class

''' <summary>
''' Sends each entry as a mail: info/@host, @port (25), @from, @to (a comma-separated list) and
''' @subject (m_strSubject, which a format may complete per entry).
''' </summary>
Public Class bfLoggingSmtp
    Inherits bfLogging

    Public m_strSubject As String = ""
    Public m_strHost As String = ""
    Public m_iPort As Integer = 25
    Public m_strFrom As String = ""
    Public m_strTo As String = ""

    Public Sub New(vILoggingFormat As ILoggingFormat, vXmlNode As XmlNode)
        MyBase.New(vILoggingFormat, vXmlNode)
        Dim vXmlElement = TryCast(vXmlNode?.SelectSingleNode("info"), XmlElement)
        If vXmlElement Is Nothing Then Return
        m_strSubject = vXmlElement.GetAttribute("subject")
        m_strHost = vXmlElement.GetAttribute("host")
        If vXmlElement.GetAttribute("port") <> "" Then m_iPort = CInt(vXmlElement.GetAttribute("port"))
        m_strFrom = vXmlElement.GetAttribute("from")
        m_strTo = vXmlElement.GetAttribute("to")
    End Sub

    Public Overrides Sub Dump()
        Using vSmtpClient As New Net.Mail.SmtpClient(m_strHost, m_iPort)
            vSmtpClient.Send(m_strFrom, m_strTo, m_strSubject, m_vStringBuilder.ToString())
        End Using
    End Sub
End Class
