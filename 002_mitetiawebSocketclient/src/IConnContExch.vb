''' <summary>
''' Contract for a session-context exchange with lifecycle calls plus last-error code and message
''' retrieval.
''' </summary>
Public Interface IConnContExch
    Sub Init(iHwnd As Integer)
    Function Query(strReq As String) As String
    Sub Quit()
    Sub Reset()
    Sub SessionSet(strSessId As String)

    Function LastError() As Integer
    Function LastErrorMessage() As String

End Interface
