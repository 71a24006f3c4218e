' Declares a host- and port-configured string exchange contract, plus an IDispatch event interface
' whose push carries no payload.
Imports System.Runtime.InteropServices
Public Interface IConnMsgCloud
    Property strHost As String
    Property iPort As Integer
    Property iTo As Integer

    Function exchange(ByVal str As String) As String
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IConnMsgCloudEvents
    Sub push()
End Interface
