' Makes the logging framework create CInfoMy entries, which the formatters cast to.
Imports Mitetia.Logging

Public Class CInfoFactoryMy
    Inherits CInfoFactory

    Public Overrides Function Create() As CInfo
        Return New CInfoMy()
    End Function
End Class
