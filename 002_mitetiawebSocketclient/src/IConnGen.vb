''' <summary>
''' Contract for an object holding integer properties iPort and iTo, whose exchange method takes one
''' string and returns a string.
''' </summary>
Public Interface IConnGen
    Property iPort As Integer
    Property iTo As Integer

    Function exchange(ByVal str As String) As String

End Interface
