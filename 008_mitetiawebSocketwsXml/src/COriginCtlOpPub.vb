' Collects keys with hit counts in a bounded table and periodically reports them to a configured
' URL as a query string. add records or refreshes a key under a lock, evicting the earliest-added
' entry when the table reaches its size limit, and opens an expiry window on the first entry.
' process is polled repeatedly: it waits for the scheduled time, posts the table, clears it and
' schedules the next run one period later. Both methods share the table and the expiry time, and
' the table is guarded by SyncLock.
Imports System.Xml
Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Logging


Friend Class COriginCtlOpPub
    Inherits COriginCtlOp
    Private m_dwTop As Integer
    ''' <summary>
    ''' Identifies this machine and session and is prefixed to every report.
    ''' </summary>
    Private m_strId As String = String.Format("{0}_{1}",
        Environment.MachineName,
        Diagnostics.Process.GetCurrentProcess.SessionId
    )
    ''' <summary>
    ''' Maps each key to an anonymous object holding first-seen time dtB, last-seen time dtE and
    ''' count n.
    ''' </summary>
    Private m_vHashtable As Hashtable

    Public Sub New(vXmlElement As XmlElement)
        MyBase.New(vXmlElement, 2, 5)

        '--- read top and url ---
        m_dwTop = 5
        ' Zero ticks marks that process has not run yet.
        m_dtNext = New Date(0)
        m_vHashtable = New Hashtable
        If vXmlElement Is Nothing Then Return
        ' Replaces the default limit of 5 when an element is given.
        m_dwTop = vXmlElement.GetAttribute("nTop")
        m_strUrl = vXmlElement.GetAttribute("url")

    End Sub

    Public Sub add(strKey As Object)
        bfLogging.Write("COriginCtlOpPub:add", "{e}", CType(strKey, String))

        SyncLock m_vHashtable
            ' For an existing key only the count and last-seen time change, leaving dtB and the
            ' expiry window as they were.
            Dim vAny = m_vHashtable.Item(strKey)
            If Not vAny Is Nothing Then
                vAny.n += 1
                vAny.dtE = Date.Now
                Return
            End If

            '--- remove smallest ?  ---
            If Not m_vHashtable.Count < m_dwTop Then
                Dim dtSmallest = Date.Now
                Dim strSmallest = ""
                ' Finds the entry with the earliest dtB; starting from Now lets any entry added
                ' before this moment qualify.
                Dim en = m_vHashtable.GetEnumerator
                Do While en.MoveNext
                    Dim it As DictionaryEntry = en.Current
                    '--- newer? ---
                    If Not it.Value.dtB >= dtSmallest Then
                        strSmallest = it.Key
                        dtSmallest = it.Value.dtB
                    End If
                Loop
                m_vHashtable.Remove(strSmallest)
            End If

            '--- add ---
            m_vHashtable.Item(strKey) = New With {
                .dtB = Date.Now,
                .dtE = Date.Now,
                .n = 1}
            ' Zero ticks means no window is open, so the first key after a clear opens one of
            ' m_dwValidMin minutes.
            If m_dtExp.Ticks = 0 Then
                m_dtExp = Date.Now.AddMinutes(m_dwValidMin)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub process()
        Try
            '--- has url? ---
            If m_strUrl = "" Then Return

            '--- is time? ---
            If Date.Compare(Date.Now, m_dtNext) < 0 Then Return

            '--- has data ---
            If m_dtNext.Ticks > 0 AndAlso m_dtExp.Ticks = 0 Then Return

            '--- post data ---
            bfLogging.Write("COriginCtlOpPub:process", "", "B")
            ' The earlier has-data check returns without rescheduling while no key has arrived
            ' since the last clear, so the next call checks again.
            Dim strInfo = ""
            ' The first run only schedules, so reports start one period after the first due call.
            If m_dtNext.Ticks = 0 Then GoTo lblNext
            SyncLock m_vHashtable
                '--- kill expired data ---
                If Not Date.Compare(Date.Now, m_dtExp) < 0 Then
                    m_vHashtable.Clear()
                    m_dtExp = New Date(0)
                End If

                '--- build info ---
                Dim en = m_vHashtable.GetEnumerator
                Do While en.MoveNext
                    Dim it As DictionaryEntry = en.Current
                    ' Each entry becomes "_$key;count;last-seen$", so key "a" seen 3 times adds
                    ' "_$a;3;<last-seen>$" after the machine and session prefix.
                    strInfo += String.Format("_${0};{1};{2:yyyy-MM-ddTHH:mm:ss}$",
                        it.Key,
                        it.Value.n,
                        it.Value.dtE
                    )
                Loop
            End SyncLock
            If strInfo = "" Then GoTo lblNext

            '--- post url ---
            Dim vHttp As New CHttp
            vHttp.m_dwToMsec = 10000
            strInfo = String.Format("{0}{1}",
                m_strId,
                strInfo
            )
            strInfo = String.Format("{0}?info={1}",
               m_strUrl,
               strInfo
            )
            bfLogging.Write("COriginCtlOpPub:process", "", String.Format("B exch url=[{0}]", strInfo))
            ' The result is not read, so only an exception counts as failure.
            vHttp.Exchange("", strInfo)
            bfLogging.Write("COriginCtlOpPub:process", "", "E exch")
            ' Counts successful posts.
            m_dwOp += 1
            bfLogging.Write("COriginCtlOpPub:process", "", String.Format("op={0}",
                m_dwOp
            ))
        Catch ex As Exception
            bfLogging.Write("COriginCtlOpPub:process", "{e}", ex.Message)

            ' Data still valid is kept for the next run; expired data is removed below.
            If Date.Compare(m_dtExp, Date.Now) > 0 Then GoTo lblNext
        End Try

        '--- remove data ---
        SyncLock m_vHashtable
            ' Reached after a successful post, or after a failed one whose window has already
            ' expired; the next add then opens a fresh window.
            m_vHashtable.Clear()
        End SyncLock
        m_dtExp = New Date(0)

lblNext:
        '--- next ---
        m_dtNext = Date.Now.AddMinutes(m_dwPeriodMin)
        bfLogging.Write("COriginCtlOpPub:process", "", String.Format("E next at [{0:yyyy-MM-ddTHH:mm:ss}]",
                            m_dtNext
                            ))

    End Sub
End Class
