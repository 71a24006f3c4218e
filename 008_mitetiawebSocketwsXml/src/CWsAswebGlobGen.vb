Imports Mitetia.Pki.Identity.Pi2.Common
Imports System.Diagnostics
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports mitetia.webSocket.wsXml.CWin32
Imports Mitetia.Logging

''' <summary>
''' Web service handler with one function, fTcpPortGet. Its shared helpers find the engine process
''' of a user session, read the IPv4 TCP table, and log the owner of a process.
''' </summary>
Public Class CWsAswebGlobGen
  Inherits CWsSrv

  Friend Shared m_giTcpPort As Integer

  Public Sub New(strNs As String, strBinding As String)
    MyBase.New(strNs, strBinding)
    m_strName = "wsAswebGlobGen"
    m_strVer = "0.1"
    m_strErrSrcDefault = "WS_ASWEBGLOBGEN (" + Environment.MachineName + ")"
  End Sub


  Protected Overrides Sub Process()
    Select Case m_strFunc
      Case "fTcpPortGet"
        Dim iTcpPort As Integer
        Dim iTcpPortDom As Integer
        Dim aTcpPort As Object() = Nothing

        iTcpPort = gfTcpGet(Me, True, aTcpPort)
        iTcpPortDom = -1
        ' Ports come back sorted in ascending order, so tcpPort is the lowest listening port and
        ' tcpPortDom the second lowest, or -1 if only one is listening. For example, listeners on
        ' 9443 and 9001 give tcpPort=9001 and tcpPortDom=9443.
        If aTcpPort IsNot Nothing AndAlso Not aTcpPort.Length < 2 Then iTcpPortDom = aTcpPort(1)(0)

        m_vStringBuilderResParam.AppendFormat("<info tcpPort=""{0}"" tcpPortDom=""{1}"" v=""{2}""/>",
            iTcpPort, iTcpPortDom, CWsAsWeb.m_gstrVer)
      Case Else
        Throw New Exception("unknown function")
    End Select
  End Sub


  ''' <summary>
  ''' return the wsk process associated with a session id
  ''' </summary>
  ''' <returns>nothing if not found</returns>
  Public Shared Function gfSessionEngine(iSessId As Integer) As Process
    Dim aProcess As Process() = System.Diagnostics.Process.GetProcessesByName("mitetia.webSocket.engine")

    gfSessionEngine = Nothing
    ' And binds tighter than Or. A nonzero iSessId matches only an engine in that same session,
    ' while iSessId 0 takes an engine in any nonzero session. The first match in
    ' GetProcessesByName order wins.
    For Each vProcess As Process In aProcess
      If iSessId <> 0 And iSessId = vProcess.SessionId Or
        iSessId = 0 And vProcess.SessionId <> 0 Then
        gfSessionEngine = vProcess
        Exit For
      End If
    Next
  End Function


  ''' <summary>
  ''' if no tcp server, return zero
  ''' </summary>
  Public Shared Function gfTcpGet(vCWsSrv As CWsSrv, bThrow As Boolean) As Integer
    Dim aTcpPort As Object() = Nothing
    Return gfTcpGet(vCWsSrv, bThrow, aTcpPort)
  End Function
  ''' <summary>
  ''' Finds the session of the caller's websocket process and then the engine process in that
  ''' session. It returns that engine's lowest listening port and hands back the sorted (port, pid)
  ''' list through aTcpPort. On failure with bThrow False it returns -1: aTcpPort is Nothing when no
  ''' process was found, or an empty array when the process has no listener.
  ''' </summary>
  Public Shared Function gfTcpGet(vCWsSrv As CWsSrv, bThrow As Boolean, ByRef aTcpPort As Object()) As Integer
    Dim strQuery As String
    Dim strMsg As String
    Dim iTcpPort As Integer
    Dim vProcess As Process
    Dim iSessId As Integer
    Dim iPid As Integer

    strMsg = ""
    iTcpPort = -1
    iPid = -1
    aTcpPort = Nothing

    'get wsk process
    vProcess = CType(vCWsSrv.m_vdgfCreateObject.Invoke("CWebSocketSession"), CWebSocketSession).m_vProcess
    iSessId = vProcess.SessionId
    vProcess = gfSessionEngine(iSessId)
    If vProcess IsNot Nothing Then iPid = vProcess.Id

    ' If no engine was found, a vshost engine process in the same session is accepted instead. Any
    ' vshost process whose command line contains "-type g" after its first character is skipped.
    If iPid = -1 Then  'running in debug mode?
      Dim vSearcher As ManagementObjectSearcher
      Dim vCollection As ManagementObjectCollection
      Dim aProcess As Process()
      Dim vProcess2 As Process
      Dim bType As Boolean

      aProcess = System.Diagnostics.Process.GetProcessesByName("mitetia.webSocket.engine.vshost")
      For Each vProcess2 In aProcess
        If vProcess2.SessionId = iSessId Then
          strQuery = String.Format("select CommandLine from Win32_Process where ProcessId='{0}'", vProcess2.Id)
          vSearcher = New ManagementObjectSearcher(strQuery)
          vCollection = vSearcher.Get()
          ' Only the CommandLine of the first WMI result is read; a query by ProcessId is expected
          ' to return a single row.
          strQuery = vCollection.Cast(Of Object)()(0)("CommandLine")
          vCollection.Dispose()
          vSearcher.Dispose()
          bType = strQuery.IndexOf("-type g") > 0
          If bType Then Continue For
          iPid = vProcess2.Id
          Exit For
        End If
      Next
    End If

    If iPid = -1 Then
      strMsg = "no wsk process running in the user session"
    Else
      ' The filter is listener rows owned by iPid on any port.
      aTcpPort = gfTcpPortGetAll(CWin32.E_TCP_TABLE_CLASS.TCP_TABLE_OWNER_PID_LISTENER, iPid, -1)
      If aTcpPort.Length = 0 Then
        strMsg = "wsk process running in the user session has no listening port"
      Else
        iTcpPort = aTcpPort(0)(0)
      End If
    End If

    If strMsg <> "" And bThrow Then Throw New Exception(strMsg)

    gfTcpGet = iTcpPort
  End Function


  ''' <summary>
  ''' Gets the process based on the remote end point of the session
  ''' </summary>
  Public Shared Function gfGetProcess(vCWebSocketSession As CWebSocketSession) As Process
    Dim iPid As Integer
    Dim iTcpPort As Integer

    iTcpPort = vCWebSocketSession.RemoteEndPoint.Port
    Dim aTcpPort As Object() = gfTcpPortGetAll(CWin32.E_TCP_TABLE_CLASS.TCP_TABLE_OWNER_PID_ALL, -1, iTcpPort)
    If aTcpPort.Length = 0 Then Throw New Exception("cannot find the process id")
    iPid = aTcpPort(0)(1)
    gfGetProcess = System.Diagnostics.Process.GetProcessById(iPid)
  End Function

  ''' <param name="iPid">-1 for all processId</param>
  ''' <param name="iSocket">-1 for all socket port</param>
  ''' <returns>array((port0, pid0), ...)</returns>
  Public Shared Function gfTcpPortGetAll(vE_TCP_TABLE_CLASS As CWin32.E_TCP_TABLE_CLASS, ByVal iPid As Integer, ByVal iSocket As Integer) As Object()
    Dim hrPointer As IntPtr
    Dim vPtrRow As IntPtr
    Dim iRowCount As Integer
    Dim aTcpPort As Object() = New Object() {}
    Dim sPort As Integer
    Dim sPid As Integer
    Dim iSize As Integer
    Dim iRet As Integer

    Try
      ' The first call passes no buffer, so it is expected to fail with ERROR_INSUFFICIENT_BUFFER
      ' and set iSize to the number of bytes the table needs. The second call fills a buffer of
      ' that size.
      iRet = GetExtendedTcpTable(hrPointer, iSize, False, AF_INET, vE_TCP_TABLE_CLASS, 0)
      If iRet <> ERROR_INSUFFICIENT_BUFFER Then Throw New Exception(String.Format(
          "GetExtendedTcpTable 1 error {0}", Marshal.GetLastWin32Error.ToString))
      hrPointer = Marshal.AllocHGlobal(iSize)
      iRet = GetExtendedTcpTable(hrPointer, iSize, False, AF_INET, vE_TCP_TABLE_CLASS, 0)
      If iRet <> 0 Then Throw New Exception(String.Format(
          "GetExtendedTcpTable 2 error {0}", Marshal.GetLastWin32Error.ToString))

      iRowCount = Marshal.ReadInt32(hrPointer)
      If iRowCount = 0 Then Throw New Exception("GetExtendedTcpTable returns 0 rows")
      ' The buffer starts with a 4-byte row count, and each 24-byte row starts with state and
      ' local address. Offset 12 therefore lands on the first row's local port, and the owning pid
      ' sits 12 bytes further on.
      vPtrRow = hrPointer + 12

      For i As Integer = 0 To iRowCount - 1
        sPort = Marshal.ReadInt32(vPtrRow)
        ' The port is held in network byte order in the low 16 bits, so its two bytes are swapped.
        ' For example, port 80 reads as 0x5000: (0x00 << 8) + 0x50 = 80.
        sPort = ((sPort And &HFF) << 8) + ((sPort And &HFF00) >> 8) ' convert big to little endian
        sPid = Marshal.ReadInt32(vPtrRow, 12)
        If (iPid < 0 OrElse iPid = sPid) AndAlso (iSocket < 0 OrElse iSocket = sPort) Then

          ' The array grows by one slot for each matching row.
          ReDim Preserve aTcpPort(0 To aTcpPort.Length)
          aTcpPort.SetValue(New Object() {sPort, sPid}, aTcpPort.Length - 1)
        End If

        vPtrRow += 24
      Next

      Array.Sort(aTcpPort, Function(ByVal x, ByVal y) (x(0) - y(0)))
    Finally
      ' Freeing in Finally releases the buffer even when a call or the row loop throws.
      If hrPointer <> IntPtr.Zero Then Marshal.FreeHGlobal(hrPointer)
    End Try

    Return aTcpPort
  End Function

  ''' <summary>
  ''' Logs the session id, user SID, account name, pid and name of a process. If the token cannot be
  ''' opened or read, the SID and user are logged as "NA" instead.
  ''' </summary>
  Public Shared Sub gProcessLog(vProcess As Process)
    Dim hToken As IntPtr
    Dim cIdentity As WindowsIdentity
    Dim strSid As String
    Dim strUser As String

    strSid = "NA"
    strUser = "NA"
    cIdentity = Nothing
    Try
      OpenProcessToken(vProcess.Handle, TOKEN_QUERY, hToken)
      cIdentity = New WindowsIdentity(hToken)
      strSid = cIdentity.User.Value
      strUser = cIdentity.Name
    Catch ex As Exception
    End Try

    bfLogging.WriteFmt("CWsAswebGlobGen::gProcessLog", "", String.Format("sess={0} sid={1} user=[{2}] pid={3}, pname=[{4}]",
        vProcess.SessionId, strSid, strUser, vProcess.Id, vProcess.ProcessName))
    CloseHandle(hToken)
  End Sub
End Class
