' Plain stand-ins for the COM classes AsWeb.Explorer and AsWeb.Config (an explorer program of
' another maker, not to be had here), with the members part 008 calls. They answer from their
' input: the explorer is available, and runs, when it was given an office id; the config reads the
' context class and the language from HKLM\SOFTWARE\assurnet\Services\As2Config (ContextClass, as
' glob/install fPkgSwitch writes it, and Language, 1 when absent) and tells whether an
' As2Context stand-in is initialized in this process.

Namespace AsWeb

    Public Class Explorer
        Public Property OfficeId As String = ""
        Public Property SubOfficeID As String = ""
        Public Property CompanyCode As Integer
        Public Property ObjectCode As Integer
        Public Property ObjectActionCode As Integer
        Public Property DomainCode As Integer
        Public Property UserParameters As String = ""
        Public Property ProductCode As String = ""
        Public Property TypePolicyCode As String = ""
        Public Property Multi As Boolean
        Public Property MultiSessionId As String = ""

        Public Function IsAvailable() As Boolean
            Return OfficeId <> ""
        End Function

        Public Function Execute(iHwnd As Integer) As Boolean
            Return IsAvailable()
        End Function
    End Class

    Public Class Config
        Private Const STR_KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config"

        Public ReadOnly Property Language As Integer
            Get
                Return CInt(Microsoft.Win32.Registry.GetValue(STR_KEY, "Language", "1"))
            End Get
        End Property

        Public ReadOnly Property ContextObject As String
            Get
                Return CStr(Microsoft.Win32.Registry.GetValue(STR_KEY, "ContextClass", ""))
            End Get
        End Property

        Public ReadOnly Property ContextRunning As Boolean
            Get
                Return AS2COMCONTEXTLib.As2Context.m_giRunning > 0
            End Get
        End Property
    End Class

End Namespace
