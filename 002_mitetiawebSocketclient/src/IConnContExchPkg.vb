' Declares a subscription and response-posting contract, plus an IDispatch event interface whose
' push delivers a string.
Imports System.Runtime.InteropServices

Public Interface IConnContExchPkg

    Sub subscribe(bOn As Boolean)
    Sub responsePost(str As String)

End Interface


<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IConnContExchPkgEvents

    Sub push(str As String)

End Interface
