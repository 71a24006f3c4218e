Imports System.Text
Imports Mitetia.Logging

Public Class CInfoMyCons
Inherits CInfoMy

  Public Overrides Sub BeginLog()
    MyBase.BeginLog()
  End Sub

  ''' <summary>
  ''' Shorter layout: timestamp, category{level} and location only, then the message. It has no
  ''' session, request or delta columns, because these entries carry no request context.
  ''' </summary>
  Public Overrides Sub WriteFmt2StringSub(vStringBuilder As StringBuilder)
    Dim strBuf As String

    strBuf = m_strCat.ToUpper() & "{" & m_strLevel & "}"
    vStringBuilder.AppendFormat("{0:yyyy/MM/dd-HH:mm:ss:fff}|{1}|{2}|", m_dt, strBuf, m_strLoc)
    vStringBuilder.AppendFormat(m_strFrmt, m_args)
  End Sub

End Class
