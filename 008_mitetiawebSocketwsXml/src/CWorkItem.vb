' Wraps one unit of work: a delegate, the context it is invoked with and an optional completion
' callback. The work runs through process on a supplied CThread, which records status, timings and
' any exception, then releases waiters through an event created on demand and calls the callback.
' wait lets another thread block until that release. CWin32 gathers Win32 constants and P/Invoke
' declarations for TCP tables, windows, messages, message boxes and process tokens, and packs two
' 16-bit values into one 32-bit value.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices



Public Class CWorkItem
    ''' <summary>
    ''' Order matters: wait treats any value below INIT (ABORTED, DONE, EXCEPTION) as finished and
    ''' INIT, PROCESSING and WAITING as pending, so inserting or moving members changes what wait
    ''' reports.
    ''' </summary>
    Enum E_STATUS
        ABORTED
        DONE
        EXCEPTION
        INIT
        PROCESSING
        WAITING
    End Enum

    ''' <summary>
    ''' Set to INIT by the constructor, then to PROCESSING and finally DONE or EXCEPTION by process.
    ''' </summary>
    Friend m_vE_STATUS As E_STATUS

    Friend m_dtQueueIn As DateTime
    Friend m_dtProcessB As DateTime
    Friend m_dtProcessE As DateTime

    Friend m_id As String
    Friend m_vActionProcess As Action(Of Object)
    Friend m_voContext As Object

    ''' <summary>
    ''' Invoked last with the item itself, after status and end time are final.
    ''' </summary>
    Friend m_vActionDone As Action(Of CWorkItem)


    ''' <summary>
    ''' Stays Nothing until wait is first called, so process only signals when someone waited.
    ''' </summary>
    Friend m_vManualResetEvent As Threading.ManualResetEvent

    ''' <summary>
    ''' Exceptions from the process delegate are kept here and not rethrown, so callers must check
    ''' the status or this field.
    ''' </summary>
    Friend m_vException As Exception

    Public Sub New(ByVal strDescr As String, ByVal vActionProcess As Action(Of Object), ByVal voContext As Object, ByVal vActionDone As Action(Of CWorkItem))
        m_vActionProcess = vActionProcess
        m_voContext = voContext
        m_vActionDone = vActionDone
        m_vE_STATUS = E_STATUS.INIT
        ' A fresh GUID is appended to the description, so items sharing a description still get
        ' distinct ids.
        m_id = strDescr & (Guid.NewGuid.ToString)
        Mitetia.Logging.bfLogging.WriteFmt("CWorkItem::New", "", "{0}", Me)
    End Sub

    ''' <summary>
    ''' Marks the thread PROCESSING for the duration and restores RUNNING afterwards; because
    ''' failures of the delegate are caught, the thread state is restored and waiters are released
    ''' on both paths, while an exception from the done callback reaches the caller.
    ''' </summary>
    Public Sub process(ByVal vCThread As CThread)

        vCThread.m_vE_STATUS = CThread.E_STATUS.PROCESSING
        vCThread.m_dt = DateTime.Now

        Me.m_vE_STATUS = E_STATUS.PROCESSING
        Me.m_dtProcessB = DateTime.Now
        Mitetia.Logging.bfLogging.WriteFmt("CWorkItem::process", "", "B {0} {1}", vCThread, Me)

        Try
            ' A Nothing delegate throws here and is recorded as EXCEPTION like any other failure.
            m_vActionProcess.Invoke(m_voContext)
            Me.m_vE_STATUS = E_STATUS.DONE

        Catch ex As System.Exception
            Me.m_vE_STATUS = E_STATUS.EXCEPTION
            Me.m_vException = ex
        End Try

        vCThread.m_vE_STATUS = CThread.E_STATUS.RUNNING
        vCThread.m_dt = DateTime.Now

        Me.m_dtProcessE = DateTime.Now
        Mitetia.Logging.bfLogging.WriteFmt("CWorkItem::process", "", "E {0} {1}", vCThread, Me)


        ' Waiters are released before the done callback runs, so they may resume while it is still
        ' executing.
        If m_vManualResetEvent IsNot Nothing Then
            m_vManualResetEvent.Set()
        End If

        If m_vActionDone IsNot Nothing Then
            m_vActionDone.Invoke(Me)
        End If

    End Sub

    Public Overrides Function ToString() As String
        ' Dates show milliseconds and are separated by "$"; an unset date prints as
        ' 0001/01/01-00:00:00:000.
        Return String.Format("workItem id={0} st={1} dtQ/dtPb/dtPe {2:yyyy/MM/dd-HH:mm:ss:fff}${3:yyyy/MM/dd-HH:mm:ss:fff}${4:yyyy/MM/dd-HH:mm:ss:fff}",
                             Me.m_id, Me.m_vE_STATUS, Me.m_dtQueueIn, Me.m_dtProcessB, Me.m_dtProcessE)
    End Function

    ''' <summary>
    ''' Returns True at once for a finished item, otherwise blocks up to iMs milliseconds and
    ''' returns False on timeout; -1 waits without limit.
    ''' </summary>
    Public Function wait(ByVal iMs As Integer) As Boolean
        If (m_vE_STATUS < E_STATUS.INIT) Then Return True
        If m_vManualResetEvent Is Nothing Then
            m_vManualResetEvent = New ManualResetEvent(False)
        End If
        ' An item that finished while the event was being made did not see it: checked again.
        If (m_vE_STATUS < E_STATUS.INIT) Then Return True
        Return m_vManualResetEvent.WaitOne(iMs)
    End Function
End Class

Public Class CWin32

    ''' <summary>
    ''' Address family values for the ulAf argument of GetExtendedTcpTable.
    ''' </summary>
    Public Const AF_INET As Integer = 2
    Public Const AF_INET6 As Integer = 23

    'https://docs.microsoft.com/de-de/windows/win32/debug/system-error-codes
    Public Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

    'https://msdn.microsoft.com/en-us/library/windows/desktop/aa379295(v=vs.85).aspx
    Public Const TOKEN_QUERY As Integer = 8

    ''' <summary>
    ''' Members number from 0 in declared order and are passed as those integers, so the order must
    ''' match the native table class list.
    ''' </summary>
    Enum E_TCP_TABLE_CLASS
        TCP_TABLE_BASIC_LISTENER
        TCP_TABLE_BASIC_CONNECTIONS
        TCP_TABLE_BASIC_ALL
        TCP_TABLE_OWNER_PID_LISTENER
        TCP_TABLE_OWNER_PID_CONNECTIONS
        TCP_TABLE_OWNER_PID_ALL
        TCP_TABLE_OWNER_MODULE_LISTENER
        TCP_TABLE_OWNER_MODULE_CONNECTIONS
        TCP_TABLE_OWNER_MODULE_ALL
    End Enum

    'Access message type and buttons.
    'https://msdn.microsoft.com/en-us/library/windows/desktop/ms645505(v=vs.85).aspx

    <DllImport("kernel32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function GetConsoleWindow() As IntPtr
    End Function

    ''' <summary>
    ''' When the buffer is too small it returns ERROR_INSUFFICIENT_BUFFER and writes the required
    ''' size to pdwSize, so it is normally called once to size the buffer and again to fill it.
    ''' </summary>
    <DllImport("iphlpapi.dll", SetLastError:=True)>
    Public Shared Function GetExtendedTcpTable(pTcpTable As IntPtr, ByRef pdwSize As Integer,
                                               <MarshalAs(UnmanagedType.Bool)> bOrder As Boolean,
                                               ulAf As Integer, TableClass As E_TCP_TABLE_CLASS,
                                               Reserved As Integer) As UInteger
    End Function

    ' in gui application
    <DllImport("user32.dll", EntryPoint:="MessageBoxW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function MessageBox(hwnd As IntPtr, <MarshalAs(UnmanagedType.LPTStr)> lpText As String,
                                 <MarshalAs(UnmanagedType.LPTStr)> lpCaption As String, <MarshalAs(UnmanagedType.U4)> uType As UInteger
            ) As <MarshalAs(UnmanagedType.U4)> UInteger
    End Function

    'https://msdn.microsoft.com/en-us/library/windows/desktop/aa379295(v=vs.85).aspx
    <DllImport("advapi32")> _
    Public Shared Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Releases handles such as the token returned by OpenProcessToken.
    ''' </summary>
    <DllImport("kernel32")> _
    Public Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    '----------------------------------------------------------------------
    ' use it 
    Public Const MK_LBUTTON As Integer = &H1

    ''' <summary>
    ''' Message ids for PostMessageA and SendMessageA; mouse messages take MAKELONG(x, y) as lParam.
    ''' </summary>
    Public Const WM_CLOSE As Integer = &H10
    Public Const BM_CLICK As Integer = &HF5

    Public Const WM_KEYDOWN As Integer = &H100
    Public Const WM_KEYUP As Integer = &H101
    Public Const WM_CHAR As Integer = &H102
    Public Const WM_LBUTTONDOWN As Integer = &H201
    Public Const WM_LBUTTONUP As Integer = &H202

    ''' <summary>
    ''' Both halves are widened to Int32 first so the shift keeps h in the upper 16 bits.
    ''' </summary>
    Public Shared Function MAKELONG(ByVal l As Int16, ByVal h As Int16) As Int32
        Dim v As Int32 = h
        ' h=1, l=2 gives &H10002.
        v = v << 16
        v = v Or l
        MAKELONG = v
    End Function

    ''' <summary>
    ''' Returns the window handle as Int32, 0 when no window matches.
    ''' </summary>
    <DllImport("User32.dll", EntryPoint:="FindWindowA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function FindWindowA(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpClassName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpWindowName As String) As Int32
    End Function

    <DllImport("User32.dll", EntryPoint:="FindWindowExA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function FindWindowExA(ByVal hwndParent As Int32, ByVal hwndChildAfter As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpClassName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpWindowName As String) As Int32
    End Function

    <DllImport("User32.dll", EntryPoint:="PostMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function PostMessageA(ByVal hWnd As Int32, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Boolean
    End Function

    ''' <summary>
    ''' Unlike PostMessageA, which queues the message and returns, this waits until the window has
    ''' handled it.
    ''' </summary>
    <DllImport("User32.dll", EntryPoint:="SendMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SendMessageA(ByVal hWnd As Int32, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Boolean
    End Function


End Class
