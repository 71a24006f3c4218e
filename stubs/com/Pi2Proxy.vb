' Plain stand-in for the COM class Pi2Proxy.Application (the identity proxy, not to be had here),
' with the members part 008 calls. It answers from its input: WhoEx gives the office, sub-office
' and user the user signed in with through layer 1 (HKCU\SOFTWARE\Mitetia\pki\identity\pi2\sc\mwNew
' oSo, "office/subOffice/user"; empty when nobody is); GetTokenByValueEx makes the token of what
' was asked, or sets Error when no office is given.

Namespace Pi2Proxy

    Public Class Application
        Public Property [Error] As String
        Public Property Token As String

        Public Sub WhoEx(strQuery As String, ByRef strO As String, ByRef strSo As String, ByRef strUser As String)
            Dim astr = (CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Mitetia\pki\identity\pi2\sc\mwNew", "oSo", "")) & "//").Split("/"c)
            strO = astr(0)
            strSo = astr(1)
            strUser = astr(2)
        End Sub

        Public Sub GetTokenByValueEx(strSp As String, strO As String, strSo As String, strQuery As String, iTo As Integer, ByRef strErr As String)
            [Error] = If(strO = "", "nobody signed in", Nothing)
            Token = If(strO = "", Nothing, String.Format("sp={0};o={1};so={2};{3}", strSp, strO, strSo, strQuery))
            strErr = [Error]
        End Sub
    End Class

End Namespace
