Imports Mitetia.Logging

''' <summary>a format as the callers write theirs: time, category marked with its level, place, text</summary>
Public Class CFormatTest
    Implements ILoggingFormat
    ''' <summary>
    ''' Worked example: Write("CX::f", "", "hello {not a format}") gives "{i}|CX::f|hello {not a
    ''' format}", an empty category upper-cased to nothing and the level i shown in braces.
    ''' </summary>
    Public Sub WriteFmt2String(vbfLogging As bfLogging) Implements ILoggingFormat.WriteFmt2String
        With vbfLogging.m_vCInfo
            vbfLogging.m_vStringBuilder.AppendFormat("{0}{{{1}}}|{2}|", .m_strCat.ToUpper(), .m_strLevel, .m_strLoc)
            vbfLogging.m_vStringBuilder.AppendFormat(.m_strFrmt, .m_args)
        End With
    End Sub
End Class

''' <summary>
''' Always throws, so the test can show that one failing entry leaves the others writing.
''' </summary>
Public Class CFormatFailing
    Implements ILoggingFormat
    Public Sub WriteFmt2String(vbfLogging As bfLogging) Implements ILoggingFormat.WriteFmt2String
        Throw New Exception("broken writer")
    End Sub
End Class

<Collection("logging")>
Public Class LoggingTests
    Implements IDisposable

    ''' <summary>
    ''' Unique for each instance; envNew replaces DIR in the entries with it.
    ''' </summary>
    Private ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "logtest_" & Guid.NewGuid().ToString("N"))

    Private Function envNew(strEntries As String) As CLoggingEnvironment
        Dim vXmlDocument As New XmlDocument
        vXmlDocument.LoadXml("<Logging>" & strEntries.Replace("DIR", m_strDir) & "</Logging>")
        Dim v As New CLoggingEnvironment
        v.Init(vXmlDocument.DocumentElement)
        Return v
    End Function

    ''' <summary>
    ''' The file name is the template plus "_", today's date as yyyyMMdd and ".log".
    ''' </summary>
    Private Function linesOf(strTemplate As String) As String()
        Return File.ReadAllLines(Path.Combine(m_strDir, strTemplate) & "_" & DateTime.Now.ToString("yyyyMMdd") & ".log")
    End Function

    ''' <summary>
    ''' Names CFormatTest by type and assembly.
    ''' </summary>
    Private Const FMT As String = "format=""Logging.Tests.CFormatTest, Logging.Tests"""

    <Fact>
    Public Sub DefaultEnvironmentWritesFormattedLinesToItsFile()
        ' Clears any default left by an earlier test so the next Init becomes the default.
        CLoggingEnvironment.TermDefault()
        Dim v = envNew("<LogEntry type=""Mitetia.Logging.bfLogging, Mitetia.Logging"" " & FMT & "><FileNameTemplate name=""DIR/a.log""/></LogEntry>")
        Assert.Same(v, CLoggingEnvironment.m_gCLoggingEnvironmentDefault)
        Assert.True(CLoggingEnvironment.b(v, CLoggingEnvironment.E_S.NOAI))
        ' Braces in Write's text come through unchanged, while WriteFmt fills {0} and {1}; "{e}"
        ' as category gives an empty category with level e.
        bfLogging.Write("CX::f", "", "hello {not a format}")
        bfLogging.WriteFmt("CX::g", "{e}", "failed n={0} s={1}", 3, "x")
        Assert.Equal({"{i}|CX::f|hello {not a format}", "{e}|CX::g|failed n=3 s=x"}, linesOf("a.log"))
        ' After TermDefault the static writes go nowhere, so the file keeps its two lines.
        CLoggingEnvironment.TermDefault()
        bfLogging.Write("CX::h", "", "after term")
        Assert.Equal(2, linesOf("a.log").Length)
    End Sub

    <Fact>
    Public Sub EntriesFilterByLevelAndCategoryAndAFailingWriterStopsNoOther()
        ' Three entries: one whose format throws, one limited to level e, and a once-file limited
        ' to category xml.
        Dim v = envNew(
            "<LogEntry type=""Mitetia.Logging.bfLogging, Mitetia.Logging"" format=""Logging.Tests.CFormatFailing, Logging.Tests""><FileNameTemplate name=""DIR/broken.log""/></LogEntry>" &
            "<LogEntry type=""Mitetia.Logging.bfLogging, Mitetia.Logging"" " & FMT & " level=""e""><FileNameTemplate name=""DIR/err.log""/></LogEntry>" &
            "<LogEntry type=""Mitetia.Logging.bfLoggingFileOnce, Mitetia.Logging"" " & FMT & " cat=""xml""><FileNameTemplate name=""DIR/x/one.xml""/></LogEntry>")
        v.Write("L1", "", "info")
        v.Write("L2", "db{e}", "bad")
        v.WriteFmt("L3", "xml", "<a n=""{0}""/>", 1)
        ' Only the level e line reaches err.log; category "db{e}" is shown as "DB{e}".
        Assert.Equal({"DB{e}|L2|bad"}, linesOf("err.log"))
        ' The once-file entry writes to x/one.xml exactly as named, with no date suffix.
        Assert.Equal("XML{i}|L3|<a n=""1""/>", File.ReadAllText(Path.Combine(m_strDir, "x", "one.xml")))
        ' The failing format leaves no file behind.
        Assert.False(File.Exists(Path.Combine(m_strDir, "broken.log_" & DateTime.Now.ToString("yyyyMMdd") & ".log")))
    End Sub

    <Fact>
    Public Sub AnEntryWithoutFormatIsRefused()
        ' Assert.Throws requires the exact Exception type, not a subclass.
        Dim ex = Assert.Throws(Of Exception)(Function() envNew("<LogEntry type=""Mitetia.Logging.bfLogging, Mitetia.Logging""/>"))
        Assert.Contains("no format", ex.Message)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tests that write nothing leave no folder, so the delete is guarded.
        If Directory.Exists(m_strDir) Then Directory.Delete(m_strDir, True)
    End Sub
End Class
