''' <summary>
''' Layer 1's services by the namespace of the req.
''' </summary>
Friend Class CWsSrvFactoryMy
    Inherits CWsSrvFactory

    ''' <summary>
    ''' Each case below appends one service name to this prefix to form the full namespace it
    ''' accepts.
    ''' </summary>
    Friend Const STR_NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/"

    ''' <summary>
    ''' strBinding is passed unchanged to whichever service is created.
    ''' </summary>
    Public Overrides Function CreateCWsSrv(ByVal strNs As String, ByVal strBinding As String) As CWsSrv
        ' The whole string must match, so a namespace with anything extra, such as a trailing
        ' slash after wsIdp, falls through to Case Else.
        Select Case strNs
            Case STR_NS & "wsIdp" : Return New CWsIdp(strNs, strBinding)
            Case STR_NS & "wsInt" : Return New CWsInt(strNs, strBinding)
            Case STR_NS & "wsMisc" : Return New CWsMisc(strNs, strBinding)
            Case STR_NS & "wsCredentialSc2Local" : Return New CWsCredentialSc2Local(strNs, strBinding)
            Case Else
                Throw New Exception("unknown namespace " & strNs)
        End Select
    End Function
End Class
