' exception thrown to the callers with its HResult
Friend Class CException
    Inherits ApplicationException

    Public Sub New(ByVal hr As Integer, ByVal str As String)
        MyBase.New(str)
        ' COM callers receive this HResult as the error code.
        Me.HResult = hr
    End Sub

End Class
