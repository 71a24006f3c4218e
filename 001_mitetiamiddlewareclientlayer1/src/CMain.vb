''' <summary>
''' Layer 1's entry: exchange answers one XML req document with its res document. The req's
''' namespace picks the service (CWsSrvFactoryMy); errors come back as the res's errors element.
''' </summary>
Public Class CMain
    Implements IMain

    Public Sub New()
        SyncLock GetType(CWsSrvFactory)
            If CWsSrvFactory.m_gCWsSrvFactory Is Nothing Then CWsSrvFactory.m_gCWsSrvFactory = New CWsSrvFactoryMy
        End SyncLock
    End Sub

    ''' <summary>each call is one exchange; its guid marks the call's log entries</summary>
    Public Function exchange(ByVal str As String) As String Implements IMain.exchange
        Dim vCWsSrv As New CWsSrv()
        Return vCWsSrv.Exchange(str, "l1", Nothing, Guid.NewGuid().ToString())
    End Function
End Class
