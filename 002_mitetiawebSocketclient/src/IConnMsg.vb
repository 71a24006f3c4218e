' Declares a URN-keyed web-socket messaging contract for dumping, node creation, posting and
' subscription toggling, plus an IDispatch event interface whose push carries no data.
Imports System.Runtime.InteropServices
Public Interface IConnMsg
    Function wsDump(strUrn As String) As String
    Function wsNodeCreate(strUrn As String) As String
    Function wsPost(strUrn As String, strQuery As String) As String
    Function wsSubscribeOff(strUrn As String) As String
    Function wsSubscribeOn(strUrn As String) As String
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IConnMsgEvents
    Sub push()
End Interface
