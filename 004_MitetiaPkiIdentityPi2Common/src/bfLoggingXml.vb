' Two log formatters that require entries to be CInfoMy. bfLoggingXml writes each entry's second
' argument alone into a file named from its path, the entry's m_strFn and its extension.
' CLoggingFormat writes the ordinary line, but for the category "xml", in any case, it swaps in a
' lnk_inout= line that carries that file name.
Imports System.Web

Public Class bfLoggingXml
    Inherits Mitetia.Logging.bfLoggingFileOnce
    Implements Mitetia.Logging.ILoggingFormat

    Public Sub New(ByVal vILoggingFormat As Mitetia.Logging.ILoggingFormat, ByVal vXmlNode As System.Xml.XmlNode)
        MyBase.New(vILoggingFormat, vXmlNode)
    End Sub

    Public Overloads Sub WriteFmt2String(ByVal vbfLogging As Mitetia.Logging.bfLogging) Implements Mitetia.Logging.ILoggingFormat.WriteFmt2String
        m_strFn = m_strPath & CType(vbfLogging.m_vCInfo, CInfoMy).m_strFn & "." & m_strExt
        vbfLogging.m_vStringBuilder.Append(vbfLogging.m_vCInfo.m_args(1))
    End Sub
End Class

Public Class CLoggingFormat
    Implements Mitetia.Logging.ILoggingFormat

    Public Overloads Sub WriteFmt2String(ByVal vbfLogging As Mitetia.Logging.bfLogging) Implements Mitetia.Logging.ILoggingFormat.WriteFmt2String
        Dim strFrmt As String = ""
        Dim args As Object() = Nothing
        If (vbfLogging.m_vCInfo.m_strCat.ToLower() = "xml") Then

            strFrmt = vbfLogging.m_vCInfo.m_strFrmt
            args = vbfLogging.m_vCInfo.m_args

            ' The swap lasts only for WriteFmt2StringSub; the saved format and arguments are put
            ' back right after it.
            vbfLogging.m_vCInfo.m_strFrmt = "lnk_inout={0}"
            vbfLogging.m_vCInfo.m_args = New Object() {CType(vbfLogging.m_vCInfo, CInfoMy).m_strFn}
        End If
        CType(vbfLogging.m_vCInfo, CInfoMy).WriteFmt2StringSub(vbfLogging.m_vStringBuilder)
        If (vbfLogging.m_vCInfo.m_strCat.ToLower() = "xml") Then
            vbfLogging.m_vCInfo.m_strFrmt = strFrmt
            vbfLogging.m_vCInfo.m_args = args
        End If
    End Sub
End Class
