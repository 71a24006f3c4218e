Imports System.Runtime.InteropServices

''' <summary>
''' Every public call except the errThrow helpers clears m_strErr first, so LastError reflects only
''' the latest call.
''' </summary>
<ProgId("mitetiaAwski.Document")>
<Guid("56161686-29EE-3BF5-A7DE-F6C47B84077E")>
<ClassInterface(ClassInterfaceType.None)>
Public Class connContExch
    Implements IConnContExch

    Dim m_iHwnd As Integer = -1
    ''' <summary>
    ''' LastError maps empty to 0 and any text to -1.
    ''' </summary>
    Dim m_strErr As String ' signal error if not ""
    Dim m_vCConnSessPkgCieExch As New CConnSessPkgCieExch


    Public Sub Init(iHwnd As Integer) Implements IConnContExch.Init

        CConn.gInit("contExch")
        m_vCConnSessPkgCieExch.logOk("connContExch::Init", "B")
        m_strErr = ""
        m_iHwnd = iHwnd

        ' Called outside the Try, so the message is not routed through errThrow(Exception) again.
        If (m_iHwnd = -1) Then Call errThrow("invalid window handle")

        Try
            m_vCConnSessPkgCieExch.contextStateInit()
            m_vCConnSessPkgCieExch.logOk("connContExch::Init", "E")
        Catch e As Exception
            Call errThrow(e)
        End Try

    End Sub

    Public Function LastError() As Integer Implements IConnContExch.LastError
        Return If(m_strErr = "", 0, -1)
    End Function

    Public Function LastErrorMessage() As String Implements IConnContExch.LastErrorMessage
        Return m_strErr
    End Function
    Public Function Query(strReq As String) As String Implements IConnContExch.Query

        Dim strRes As String = ""
        CConn.gInit("contExch")
        m_vCConnSessPkgCieExch.logOk("connContExch::Query", "B")
        m_strErr = ""

        Try
            strRes = m_vCConnSessPkgCieExch.fContextStateQuery(strReq)
            m_vCConnSessPkgCieExch.logOk("connContExch::Query", "E")
        Catch e As Exception
            Call errThrow(e)
        End Try

        Return strRes
    End Function

    Public Sub Quit() Implements IConnContExch.Quit
        CConn.gInit("contExch")
        m_vCConnSessPkgCieExch.logOk("connContExch::Quit", "B")
        m_strErr = ""

        Try
            m_vCConnSessPkgCieExch.contextStateQuit()
            m_vCConnSessPkgCieExch.logOk("connContExch::Quit", "E")
        Catch e As Exception
            Call errThrow(e)
        End Try


    End Sub

    Public Sub Reset() Implements IConnContExch.Reset
        CConn.gInit("contExch")
        m_vCConnSessPkgCieExch.logOk("connContExch::Reset", "B")
        m_strErr = ""

        Try
            m_vCConnSessPkgCieExch.contextStateReset()
            m_vCConnSessPkgCieExch.logOk("connContExch::Reset", "E")
        Catch e As Exception
            Call errThrow(e)
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the id. It is sent at the next Init.
    ''' </summary>
    Public Sub SessionSet(strSessId As String) Implements IConnContExch.SessionSet
        m_strErr = ""
        m_vCConnSessPkgCieExch.m_strSessId = strSessId
    End Sub
    ''' <summary>
    ''' Records the message for LastErrorMessage before throwing, so the caller gets both the
    ''' exception and the stored text.
    ''' </summary>
    Public Sub errThrow(str As String)
        m_strErr = str

        Throw New Exception(str)

    End Sub

    Public Sub errThrow(e As Exception)
        ' Task.Run(...).Result wraps failures in AggregateException, possibly nested. The loop
        ' unwraps to the innermost message.
        While (TypeOf e Is AggregateException)
            e = CType(e, AggregateException).InnerException
        End While

        Call errThrow(e.Message)

    End Sub

End Class
