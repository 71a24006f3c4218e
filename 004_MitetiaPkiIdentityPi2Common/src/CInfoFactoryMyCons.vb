Imports Mitetia.Logging

Public Class CInfoFactoryMyCons
Inherits CInfoFactoryMy

  ''' <summary>
  ''' Makes the factory produce CInfoMyCons entries, whose lines leave out the session, request and
  ''' delta columns.
  ''' </summary>
  Public Overrides Function Create() As CInfo
    Return New CInfoMyCons()
  End Function

End Class
