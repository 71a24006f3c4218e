' Keeps a table, shared by every instance, of entries keyed by a string, each holding a pool, a
' value, its creation time and a label. Adding an entry, or removing one through find, also sweeps
' the table and drops entries older than five minutes; delete does not sweep.
Imports Mitetia.Logging

Public Class CGit
    Private Shared m_vHashtable As Hashtable = New Hashtable

    Public Function add(vCThreadPool As CThreadPool, vInt As Object, ByVal strLabel As String, ByVal Optional key As String = "") As String
        If key = "" Then
            key = System.Guid.NewGuid.ToString()
        End If
        ' An existing key is overwritten and its timer restarts; dump relies on index 2 being the
        ' creation time and index 3 the label.
        m_vHashtable(key) = {vCThreadPool, vInt, DateTime.Now, strLabel}
        dump("add")
        Return key
    End Function
    Public Sub delete(ByVal strGuid As String)
        m_vHashtable.Remove(strGuid)
    End Sub

    Public Sub dump(str As String)
        Dim dt As DateTime
        Dim al As ArrayList = New ArrayList

        bfLogging.WriteFmt("CGit::dump", "", " B {0} entries ({1})", m_vHashtable.Count, str)
        Dim ide As IDictionaryEnumerator = m_vHashtable.GetEnumerator()
        While ide.MoveNext
            Dim dict As DictionaryEntry = ide.Current
            Dim av As Object() = CType(dict.Value, Object())
            dt = CDate(av(2))
            ' An entry added at 10:00:00 is kept and logged at 10:04:59 but collected at 10:05:01;
            ' keys are removed after the loop because a Hashtable cannot change while being
            ' enumerated.
            If dt.AddMinutes(5) > DateTime.Now Then
                bfLogging.WriteFmt("CGit::dump", "", "guid/dt={0}/{1:yyyy/MM/dd-HH:mm:ss:fff} name={2}", dict.Key, av(2), av(3))
                Continue While
            End If
            al.Add(dict.Key)
        End While
        For Each str In al
            m_vHashtable.Remove(str)
        Next
        bfLogging.WriteFmt("CGit::dump", "", " E {0} entries", m_vHashtable.Count)
    End Sub

    Public Function find(ByVal strGuid As String, bDelete As Boolean) As Object()
        Dim av As Object()
        av = m_vHashtable(strGuid)
        If bDelete Then
            m_vHashtable.Remove(strGuid)
            dump("delete")
        End If
        Return av
    End Function

End Class
