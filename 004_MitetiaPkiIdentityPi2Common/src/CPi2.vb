''' <summary>
''' Looks up a credential's day thresholds through the spCredAction stored procedure, using the
''' escaped operation, type and DN as arguments, and turns the caller's days-left count into one
''' action letter. It returns "N" when the procedure returns no rows.
''' </summary>
Public Class CPi2

  Shared Public Function fCredActionChar( _
    ByVal strOp As String, _
    ByVal strType As String, _
    ByVal strDn As String, _
    ByVal nDaysLeft As Int32) As Char

    Dim cDb As New CDb
    Dim nDayLeft As Int32

    cDb.getResultSet("exec [spCredAction] '" & strOp.Replace("'", "''") & "','" & strType.Replace("'", "''") & "','" & strDn.Replace("'", "''") & "'", True)
    cDb.Close()
    If cDb.m_vArrayList.Count = 0 Then Return "N"c

    ' warn
    nDayLeft = CType(cDb.m_vArrayList(0)(1), Int32)
    ' Threshold column 1 is tested first, then column 0, and a negative threshold skips that test.
    ' For columns (30, 7): 5 days left gives "F", 20 gives "P", and 40 gives "N".
    If nDayLeft >= 0 And nDaysLeft <= nDayLeft Then Return "F"c
    ' force
    nDayLeft = CType(cDb.m_vArrayList(0)(0), Int32)
    If nDayLeft >= 0 And nDaysLeft <= nDayLeft Then Return "P"c
    ' no action req
    Return "N"c

  End Function

End Class
