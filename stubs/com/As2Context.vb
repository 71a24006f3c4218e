' Plain stand-in for the COM class AS2COMCONTEXTLib.As2Context (the context program of another
' maker, not to be had here), with the members part 008 calls: Init, SessionSet, QueryEx, Reset,
' Quit. It answers from its input: a query is answered with the query itself, tagged with the
' session set and the window given to Init; a query before Init or after Quit fails. While one is
' initialized in this process, AsWeb.Config.ContextRunning is on.

Namespace AS2COMCONTEXTLib

    Public Class As2Context

        Friend Shared m_giRunning As Integer

        Private m_bInit As Boolean
        Private m_iHwnd As Integer
        Private m_strSess As String = ""

        Public Sub Init(iHwnd As Integer)
            If Not m_bInit Then Threading.Interlocked.Increment(m_giRunning)
            m_bInit = True
            m_iHwnd = iHwnd
        End Sub

        Public Sub SessionSet(strSess As String)
            m_strSess = strSess
        End Sub

        Public Function QueryEx(strQuery As String, ByRef strRes As String, ByRef iCrypted As Integer, ByRef strSecure As String) As Integer
            If Not m_bInit Then Throw New InvalidOperationException("context not initialized")
            strRes = String.Format("sess={0};hwnd={1};{2}", m_strSess, m_iHwnd, strQuery)
            iCrypted = 0
            strSecure = ""
            Return 0
        End Function

        Public Sub Reset()
            m_strSess = ""
        End Sub

        Public Sub Quit()
            If m_bInit Then Threading.Interlocked.Decrement(m_giRunning)
            m_bInit = False
        End Sub

    End Class

End Namespace
