''' <summary>
''' Declares one exchange call that takes a request string and returns a reply string.
''' </summary>
Public Interface IMain
    Function exchange(ByVal str As String) As String
End Interface
