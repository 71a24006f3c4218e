''' <summary>
''' One log entry: where, which category and level, the format and its arguments, and when.
''' CLoggingEnvironment fills it, BeginLog completes it, and each writer's format turns it into
''' text. Subclasses add what they know of the host (004's CInfoMy: request and session ids).
''' </summary>
Public Class CInfo
    Public m_dt As DateTime
    ''' <summary>the category without the level marker, "" for plain entries</summary>
    Public m_strCat As String = ""
    ''' <summary>"e" for an error entry (category marked "{e}"), "i" otherwise</summary>
    Public m_strLevel As String = "i"
    Public m_strLoc As String = ""
    Public m_strFrmt As String = ""
    Public m_args As Object() = New Object() {}

    Public Overridable Sub BeginLog()
        m_dt = DateTime.Now
    End Sub
End Class

''' <summary>
''' Makes the CInfo of each entry; an environment whose entries need more than CInfo is given a
''' factory of its own before Init (002 and the engine give 004's CInfoFactoryMy).
''' </summary>
Public Class CInfoFactory
    Public Overridable Function Create() As CInfo
        Return New CInfo()
    End Function
End Class
