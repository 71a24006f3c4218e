' Manages WebSocket connections to a local middleware service that exchanges XML requests and
' replies, one request at a time per connection. A one-time shared initialisation reads a
' configuration file named in the registry, sets up logging, prunes old log files and maps handler
' names to TCP ports. Each connection runs a small state machine. fReq opens the socket if needed
' and waits on a TaskCompletionSource, which the socket event handlers complete or fault. It then
' sends the request and waits on a fresh one for the reply or a timeout. Session connections learn
' their port by first asking a global connection on a fixed port, and derived classes may claim
' server push messages through fPush.
Imports System.Xml

Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Logging
Imports WebSocket4Net
Imports SuperSocket.ClientEngine

''' <summary>
''' one connection (and session)
''' thread safe
''' 1 req at a time
''' </summary>
Public MustInherit Class CConn

    ''' <summary>
    ''' START means no usable socket, CONNECTING waits for the Opened event, CONNECTED is idle with
    ''' an open socket, and REQ waits for a reply; closeSilent sends any state back to START.
    ''' </summary>
    Public Enum E_STATE
        CONNECTED
        CONNECTING
        REQ
        START
    End Enum

    ''' <summary>
    ''' Request envelope filled by xmlQuery with namespace, id, function name, UTC timestamp, host
    ''' suffix and param body; the body is inserted unescaped, so it must already be well-formed
    ''' XML.
    ''' </summary>
    Friend Const STR_REQ As String =
       "<?xml version=""1.0"" encoding=""utf-8"" ?>" &
       "<req xmlns=""{0}"" version=""0.1"" id=""{1}"" func=""{2}"" dt=""{3:yyyy-MM-ddTHH:mm:ssZ}"">" &
        "<header host=""awskiX_{4}""/>" &
        "<param>" &
        "{5}" &
        "</param>" &
       "</req>"

    ''' <summary>
    ''' Registry key whose fnConfig value gives the path of the configuration file that gInit loads.
    ''' </summary>
    Friend Const STR_REG As String =
        "HKEY_LOCAL_MACHINE\Software\mitetia\middleware\server\webSocket"

    ''' <summary>
    ''' gInit creates this array with POOL_N slots, along with a semaphore of the same size.
    ''' </summary>
    Friend Shared m_gaCConnGlob() As CConnGlob
    Friend Shared m_gvSemaphore As System.Threading.Semaphore
    ''' <summary>
    ''' Shared by all instances so only one socket opens at a time across the process.
    ''' </summary>
    Friend Shared m_gvSemaphoreOpen As New System.Threading.SemaphoreSlim(1, 1)

    Friend Const POOL_N As Integer = 10

    ''' <summary>
    ''' Set once gInit has finished; gTerm clears it so a later constructor reloads the
    ''' configuration.
    ''' </summary>
    Friend Shared m_gbInit As Boolean = False
    Friend Shared m_giReq As Integer = 0
    ''' <summary>
    ''' Maps each handler's np attribute to the tcpPort of an enclosing element; filled by gInit.
    ''' </summary>
    Friend Shared m_gHashtableNp2Tcp As Hashtable = New Hashtable
    '
    Friend m_bPoolBusy As Boolean
    ''' <summary>
    ''' Reply timeout in milliseconds passed to Task.Delay; the default -1 makes the delay infinite,
    ''' so fReq waits for the reply without limit.
    ''' </summary>
    Friend m_iTo As Integer
    Friend m_strType As String
    Friend m_strId As String
    '
    Public m_vE_STATE As E_STATE
    ''' <summary>
    ''' Port of the local socket; 0 means fReq must resolve it through fTcp before connecting.
    ''' </summary>
    Public m_iTcp As Integer
    Public m_strNs As String
    Public m_strXmlReq As String
    Public m_strXmlRes As String

    ''' <summary>
    ''' Root res element of the last parsed reply, later narrowed by fReq to its param child;
    ''' Nothing when the reply was not XML or had no res root.
    ''' </summary>
    Public m_vXmlElementRes As XmlElement
    Public m_vXmlNamespaceManager As XmlNamespaceManager
    '
    Public m_vWebSocket As WebSocket4Net.WebSocket
    ''' <summary>
    ''' Completed or faulted by the socket event handlers to resume fReq; Nothing when no call is
    ''' waiting, which the handlers check before using it.
    ''' </summary>
    Public m_vTaskCompletionSource As System.Threading.Tasks.TaskCompletionSource(Of Object)

    Friend Shared m_gvCLoggingEnvironment As New CLoggingEnvironment

    ''' <summary>
    ''' gInit runs here, so the first connection of the process loads configuration and logging, and
    ''' it throws if the registry value is missing. Each instance gets a GUID that appears as connId
    ''' in every log line.
    ''' </summary>
    Sub New(iTcp As Integer, strType As String, Optional iTo As Integer = -1)
        '
        m_strType = strType
        m_iTo = iTo
        m_strId = System.Guid.NewGuid.ToString
        gInit(strType)
        m_vE_STATE = E_STATE.START
        m_iTcp = iTcp
        m_bPoolBusy = False
        logOk("CConn::New", "")
    End Sub

    ''' <summary>
    ''' Closed and Error handlers are detached before Close, so the events raised by this deliberate
    ''' close do not reach evt_closed or evt_error and fault a pending call.
    ''' </summary>
    Sub closeSilent()

        logOk("closeSilent", String.Format("{0} to START", m_vE_STATE))
        m_vE_STATE = E_STATE.START
        If m_vWebSocket IsNot Nothing Then
            RemoveHandler m_vWebSocket.Closed, AddressOf evt_closed
            RemoveHandler m_vWebSocket.Error, AddressOf evt_error
            '
            Dim vWebSocket = m_vWebSocket
            m_vWebSocket = Nothing

            logOk("closeSilent", "close the socket")
            vWebSocket.Close()
        End If

    End Sub

    '' <summary>
    '' async
    '' </summary>
    Sub evt_closed(sender As Object, e As EventArgs)
        ' Only a close during REQ fails the waiting call; a close in any other state is just
        ' logged.
        Dim eState As E_STATE = m_vE_STATE
        logOk("evt_closed", String.Format("st={0}", m_vE_STATE))
        If eState = E_STATE.REQ AndAlso m_vTaskCompletionSource IsNot Nothing Then
            ' The dead socket is dropped (state START), so the next request connects again.
            closeSilent()
            m_vTaskCompletionSource.SetException(New Exception("connection closed"))
        End If
    End Sub ' evt_closed


    '' <summary>
    '' async
    '' </summary>
    Sub evt_dataReceived(sender As Object, e As DataReceivedEventArgs)
    End Sub 'evt_dataReceived


    Sub evt_error(sender As Object, e As ErrorEventArgs)
        ' On either branch the socket is dropped and the state returns to START. A waiting fReq is
        ' faulted with the logged text, which names the state and whether this is the global or a
        ' session connection.
        Dim strType = If(TypeOf Me Is CConnGlob, "global", "session")
        Dim strMess = logErr("evt_error",
                             String.Format("while {0} to {1} ({2})", m_vE_STATE, strType, CMisc.gEx2Str(e.Exception, 0)), False, True)
        If m_vTaskCompletionSource Is Nothing Then
            '' app is not working, there are no more PKI call
            If m_vWebSocket IsNot Nothing AndAlso m_vWebSocket.State = WebSocketState.Open Then
                closeSilent()
                Return
            End If
        End If
        closeSilent()
        '
        If m_vTaskCompletionSource IsNot Nothing Then
            m_vTaskCompletionSource.SetException(New Exception(strMess))
        End If
    End Sub ' evt_error

    Sub evt_messageReceived(sender As Object, e As MessageReceivedEventArgs)
        Dim eState As E_STATE = m_vE_STATE
        ' Messages are accepted only while CONNECTED or REQ. A push claimed by fPush returns early
        ' without touching a pending request, so pushes may also arrive while idle.
        Select Case m_vE_STATE
            Case E_STATE.CONNECTED, E_STATE.REQ
                logOk("evt_messageReceived", String.Format("st={0} msg={1}", m_vE_STATE, e.Message))
                xmlRes(e.Message)
                If fPush(e.Message) Then
                    '' msg Push from server were correctly processed
                    '' (i.e. Push from server is targeted to some function from our code
                    '' used to notify app that something happened)
                    logOk("evt_messageReceived", "push received")
                    Return
                End If
                '
                If m_vE_STATE = E_STATE.REQ AndAlso m_vTaskCompletionSource IsNot Nothing Then
                    m_vE_STATE = E_STATE.CONNECTED
                    logOk("evt_messageReceived", "REQ to CONNECTED")
                    xmlRes(e.Message)
                    m_vTaskCompletionSource.SetResult(e.Message)
                    Return
                End If
        End Select
        ' Reached for a non-push message while CONNECTED, or for any message in START or
        ' CONNECTING.
        closeSilent()
        If m_vTaskCompletionSource Is Nothing Then
            logErr("evt_messageReceived", "no TaskCompletionSource", False, True)
        Else
            Dim strMess As String = logErr("evt_messageReceived", String.Format("{0} is an unexpected state", eState), False, True)
            m_vTaskCompletionSource.SetException(New Exception(strMess))
        End If
    End Sub 'evt_messageReceived


    Sub evt_opened(sender As Object, e As EventArgs)
        Dim eState As E_STATE = m_vE_STATE
        ' Opened completes the connect wait only in CONNECTING; an Opened in any other state drops
        ' the socket and faults the waiting call.
        If m_vE_STATE = E_STATE.CONNECTING AndAlso m_vTaskCompletionSource IsNot Nothing Then
            m_vE_STATE = E_STATE.CONNECTED
            logOk("evt_opened", "CONNECTING to CONNECTED")
            m_vTaskCompletionSource.SetResult(Nothing)
        Else
            closeSilent()
            If m_vTaskCompletionSource Is Nothing Then
                logErr("evt_opened", "no TaskCompletionSource", False, True)
            Else
                Dim strMess As String = logErr("evt_opened", String.Format("{0} is an unexpected state", eState), False, True)
                m_vTaskCompletionSource.SetException(New Exception(strMess))
            End If
        End If
    End Sub ' evt_opened


    ''' <summary>
    ''' Derived classes return True to consume a server push so it is not taken as the reply; the
    ''' base claims nothing.
    ''' </summary>
    Public Overridable Function fPush(str As String) As Boolean
        Return False
    End Function ' fPush

    ''' <summary>
    ''' Runs its body once under a lock on the CConn type; later calls return at once until gTerm
    ''' clears the flag.
    ''' </summary>
    Shared Sub gInit(strType As String)
        SyncLock GetType(CConn)
            If m_gbInit Then
                Return
            End If
            '
            Dim strFile As String = My.Computer.Registry.GetValue(STR_REG, "fnConfig", Nothing)
            If strFile Is Nothing Then
                Throw New Exception("CConn::gInit cannot read fnConfig")
            End If
            '
            Dim vXmlDocument As XmlDocument = New XmlDocument
            vXmlDocument.Load(strFile)
            '
            Dim vXmlElement As XmlElement = vXmlDocument.DocumentElement.SelectSingleNode("/configuration/mitetia/client")
            ' The logging FileNameTemplate name is expanded with the connection type, the process
            ' id and name, and the user name with its first letter upper-cased.
            vXmlElement = vXmlElement.SelectSingleNode("Logging/LogEntry/FileNameTemplate")
            strFile = vXmlElement.GetAttribute("name")
            Dim vProcess As Process = Process.GetCurrentProcess
            strFile = strFile.Replace("%C_TYPE%", strType)
            strFile = strFile.Replace("%P_ID%", vProcess.Id)
            strFile = strFile.Replace("%P_NAME%", vProcess.ProcessName)
            strFile = strFile.Replace("%USER%", CStr(Environment.UserName(0)).ToUpper & Environment.UserName.Substring(1))
            '
            Dim i As Integer = 0
            ' Replaces each %ENV_name% with that environment variable. For "a%ENV_X%b" with X set
            ' to "hh", the marker is found at 1 and i moves to 5 at the underscore. The closing %
            ' is at 7, i moves to 6 and the name is "X". The text becomes "ahhb" and scanning
            ' resumes at 6-5+2=3, just after "hh". An unset variable removes its marker, and an
            ' empty name stops the loop.
            While (i < strFile.Length)
                Dim j As Integer = strFile.IndexOf("%ENV_", i)
                If j < 0 Then
                    Exit While
                End If
                i = j + 4
                j = strFile.IndexOf("%"c, i)
                If j < 0 Then
                    Exit While
                End If
                i = i + 1
                If j <= i Then
                    Exit While
                End If
                Dim strVar As String = strFile.Substring(i, j - i)
                Dim strVal As String = Environment.GetEnvironmentVariable(strVar)
                strFile = strFile.Replace($"%ENV_{strVar}%", strVal)
                ' Scanning resumes after the value that took the marker's place (at i - 5).
                i = i - 5 + If(strVal, "").Length
            End While
            '
            Dim strDir = System.IO.Path.GetDirectoryName(strFile)
            ' The log directory is created before logging starts, and the expanded name is written
            ' back into the XML so the logging environment uses it.
            System.IO.Directory.CreateDirectory(strDir)
            ''
            vXmlElement.SetAttribute("name", strFile)
            m_gvCLoggingEnvironment.m_vCInfoFactory = New CInfoFactoryMy
            m_gvCLoggingEnvironment.Init(vXmlElement.SelectSingleNode("../.."))
            m_gvCLoggingEnvironment.WriteFmt("CConn::gInit", "", "STARTED pid={0}", System.Diagnostics.Process.GetCurrentProcess.Id)
            ''
            Dim vXmlNode As XmlNode = vXmlDocument.DocumentElement.SelectSingleNode("mitetia/@nDaysDelete")
            ' Defaults to 3 days when the attribute is absent.
            Dim nDaysDelete As Integer = If(vXmlNode Is Nothing, 3, vXmlNode.Value)
            Dim dtNow = DateTime.Now
            ' All, with a lambda that always returns True, visits every "<log file name>_*.log"
            ' file. A file is deleted when the whole days since its last write reach nDaysDelete:
            ' with 3, a file 3 days 2 hours old goes and one 2 days 23 hours old stays.
            Call System.IO.Directory.EnumerateFiles(strDir, String.Format("{0}_*.log", System.IO.Path.GetFileName(strFile))
                ).All(Function(x)
                          Dim vFileInfo As IO.FileInfo = New IO.FileInfo(x)
                          Dim span As TimeSpan = dtNow.Subtract(vFileInfo.LastWriteTime)
                          If span.Days >= nDaysDelete Then
                              ''
                              m_gvCLoggingEnvironment.WriteFmt("CConn::gInit", "", "delete [{0}]", vFileInfo.FullName)
                              vFileInfo.Delete()
                          End If
                          Return True
                      End Function)
            ''
            Dim vXmlNodeList As XmlNodeList = vXmlDocument.DocumentElement.SelectNodes("/configuration/mitetia/global//handler[string(@np)]")
            For Each vXmlElementHandler As XmlElement In vXmlNodeList
                m_gHashtableNp2Tcp(vXmlElementHandler.GetAttribute("np")) = DirectCast(vXmlElementHandler.ParentNode.ParentNode.ParentNode, XmlElement).GetAttribute("tcpPort")
            Next
            m_gaCConnGlob = New CConnGlob(POOL_N - 1) {}
            m_gvSemaphore = New System.Threading.Semaphore(POOL_N, POOL_N)
            m_gbInit = True
            m_gvCLoggingEnvironment.WriteFmt("CConn::gInit", "", "DONE")
        End SyncLock
    End Sub ' gInit

    ''' <summary>
    ''' Returns increasing numbers starting at 0, used to pair the begin and end log lines of fReq.
    ''' </summary>
    Shared Function gReq() As Integer
        SyncLock GetType(CConn)
            gReq = m_giReq
            m_giReq = m_giReq + 1
        End SyncLock
    End Function ' gReq


    ''' <summary>
    ''' Shuts down the default logging and clears m_gbInit, so the next connection runs gInit again.
    ''' </summary>
    Shared Sub gTerm()
        SyncLock GetType(CConn)
            If Not m_gbInit Then
                Return
            End If
            m_gvCLoggingEnvironment.WriteFmt("CConn::gTerm", "", "TERM")
            CLoggingEnvironment.TermDefault()
            m_gbInit = False
        End SyncLock
    End Sub ' gTerm


    Sub logOk(strFunc As String, strMess As String)
        m_gvCLoggingEnvironment.WriteFmt(
            String.Format("{0}:{1}", Me.GetType().Name, strFunc), "",
            "connId={0} {1}", m_strId, strMess)
    End Sub ' logOk


    ''' <summary>
    ''' Builds the message with the type name and connId. With bThrow it throws; otherwise it
    ''' returns the text, which callers put into a faulted task.
    ''' </summary>
    Function logErr(strFunc As String, strMess As String, bThrow As Boolean, bLog As Boolean) As String
        Dim strMess2 As String = String.Format("{0}:{1} connId={2} {3}", Me.GetType().Name, strFunc, m_strId, strMess)
        If bLog Then
            m_gvCLoggingEnvironment.WriteFmt(String.Format("{0}:{1}", Me.GetType().Name, strFunc), "{e}",
                "connId={0} {1}", m_strId, strMess)
        End If
        '
        If bThrow Then
            Throw New Exception(strMess2)
        Else
            Return strMess2
        End If
    End Function ' logErr


    ''' <summary>
    ''' The id attribute is always 1, and the host attribute ends with this machine's name.
    ''' </summary>
    Function xmlQuery(strNs As String, strFunc As String, strParam As String) As String
        Return String.Format(STR_REQ, strNs, 1, strFunc, DateTime.UtcNow, My.Computer.Name, strParam)
    End Function

    ''' <summary>
    ''' A parse failure leaves m_vXmlElementRes Nothing, so fReq returns the raw text. The root is
    ''' sought first as res in m_strNs, then as res without a namespace.
    ''' </summary>
    Sub xmlRes(str As String)
        Dim xmlDoc As XmlDocument = New XmlDocument
        '
        m_vXmlElementRes = Nothing
        Try
            xmlDoc.LoadXml(str)
        Catch ex As Exception
            Return
        End Try
        '
        m_vXmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
        m_vXmlNamespaceManager.AddNamespace("a", m_strNs)
        m_vXmlElementRes = xmlDoc.SelectSingleNode("/a:res", m_vXmlNamespaceManager)
        If m_vXmlElementRes IsNot Nothing Then
            Return
        End If
        '
        m_vXmlElementRes = xmlDoc.SelectSingleNode("res")

    End Sub

    ''' <summary>
    ''' Sends a command to the Middleware and wait for the response
    ''' </summary>
    ''' <param name="strXml"></param>
    ''' <returns></returns>
    Public Async Function fReq(strXml As String) As Task(Of String)
        Dim iReq As Integer = gReq()
        m_strXmlReq = strXml
        m_strXmlRes = ""
        logOk("fReq", String.Format("B req_{0} state={1} xml=[{2}]", iReq, m_vE_STATE, strXml))
        m_vTaskCompletionSource = Nothing
        ' A call is allowed only from CONNECTED or START; otherwise logErr throws.
        If m_vE_STATE <> E_STATE.CONNECTED AndAlso m_vE_STATE <> E_STATE.START Then
            logErr("fReq", String.Format("{0} is an unexpected state", m_vE_STATE), True, True)
        End If
        '
        If m_iTcp = 0 Then
            m_iTcp = Await fTcp()
        End If
        '
        logOk("fReq", String.Format("state={0} tcp={1}", m_vE_STATE, m_iTcp))
        ' Reconnects from START, or when a socket exists but is no longer open.
        If m_vE_STATE = E_STATE.START OrElse (m_vWebSocket IsNot Nothing And m_vWebSocket.State <> WebSocketState.Open) Then
            '
            logOk("fReq", String.Format("{0} to CONNECTING", m_vE_STATE))
            m_vE_STATE = E_STATE.CONNECTING
            '
            m_vWebSocket = New WebSocket4Net.WebSocket(String.Format("wss://127.0.0.1:{0}/", m_iTcp), Nothing, Nothing, Nothing, Nothing, Nothing, WebSocketVersion.DraftHybi00, Nothing,
                Security.Authentication.SslProtocols.Tls _
                Or Security.Authentication.SslProtocols.Tls11 _
                Or Security.Authentication.SslProtocols.Tls12, 0)
            AddHandler m_vWebSocket.Closed, AddressOf evt_closed
            AddHandler m_vWebSocket.DataReceived, AddressOf evt_dataReceived
            AddHandler m_vWebSocket.Error, AddressOf evt_error
            AddHandler m_vWebSocket.MessageReceived, AddressOf evt_messageReceived
            AddHandler m_vWebSocket.Opened, AddressOf evt_opened

            ' Created before Open so evt_opened or evt_error can complete or fault it; a fault
            ' rethrows at the Await after the semaphore is released.
            m_vTaskCompletionSource = New System.Threading.Tasks.TaskCompletionSource(Of Object)
            ' WebSocket4Net keeps one draft-76 handshake state for all its sockets: one open at a time.
            Await m_gvSemaphoreOpen.WaitAsync()
            Try
                m_vWebSocket.Open()

                Await m_vTaskCompletionSource.Task
            Finally
                m_gvSemaphoreOpen.Release()
            End Try
            m_vTaskCompletionSource = Nothing
        End If
        '
        If m_vE_STATE <> E_STATE.CONNECTED OrElse m_vWebSocket.State <> WebSocketState.Open Then
            logErr("fReq", String.Format("expecting CONNECTED/open but {0}/{1}", m_vE_STATE, m_vWebSocket.State), True, True)
        End If
        m_vE_STATE = E_STATE.REQ
        logOk("fReq", "CONNECTED to REQ")
        ' The new task exists before Send, so a reply that arrives immediately finds something to
        ' complete.
        m_vTaskCompletionSource = New System.Threading.Tasks.TaskCompletionSource(Of Object)
        m_vWebSocket.Send(strXml)
        ' The reply races Task.Delay(m_iTo); if the delay wins, the task is dropped and "timeout"
        ' is thrown.
        Dim vTaskDone As Task = Await Task.WhenAny(m_vTaskCompletionSource.Task, Task.Delay(m_iTo))
        If vTaskDone IsNot m_vTaskCompletionSource.Task Then
            m_vTaskCompletionSource = Nothing
            Throw New Exception("timeout")
        End If

        m_strXmlRes = m_vTaskCompletionSource.Task.Result
        m_vTaskCompletionSource = Nothing
        logOk("fReq", String.Format("E req_{0} state={1} xml=[{2}]", iReq, m_vE_STATE, m_strXmlRes))

        ' Replies that are not XML or lack a res root are returned as they are, without error
        ' checks.
        If m_vXmlElementRes Is Nothing Then
            Return m_strXmlRes
        End If

        '' verify for error and extract param
        Dim vXmlElement As XmlElement
        ' The error descr is sought with the namespace, then without it; its text becomes the
        ' exception message.
        vXmlElement = m_vXmlElementRes.SelectSingleNode("a:errors/a:error/a:descr", m_vXmlNamespaceManager)
        If vXmlElement Is Nothing Then
            vXmlElement = m_vXmlElementRes.SelectSingleNode("errors/error/descr")
        End If
        If vXmlElement IsNot Nothing Then
            Throw New Exception(vXmlElement.InnerText)
        End If
        '
        m_vXmlElementRes = m_vXmlElementRes.SelectSingleNode("a:param", m_vXmlNamespaceManager)
        '
        Return m_strXmlRes
    End Function

    ''' <summary>
    ''' Base returns 0; session connections override it to find their port.
    ''' </summary>
    Public Overridable Async Function fTcp() As Task(Of Integer)
        Return 0
    End Function

End Class ' CConn

''' <summary>
''' Created with port 0, so its first fReq asks fTcp for the port.
''' </summary>
Friend Class CConnSess : Inherits CConn
    Public Sub New(strType As String)
        MyBase.New(0, strType)
    End Sub

    Private m_iReserved As Integer
    ''' <summary>
    ''' Shared by all sessions; the global service is contacted only while this is not positive.
    ''' </summary>
    Shared m_gTcpPort As Integer = 0

    Public Overrides Async Function fTcp() As Task(Of Integer)
        If m_gTcpPort <= 0 Then
            logOk("fTcp", "B contacting global service")
            ' Each lookup creates a new global connection with its own socket.
            Dim connGlobal As CConnGlob = New CConnGlob(m_strType)
            m_gTcpPort = Await connGlobal.tcpSess()
            logOk("fTcp", "E contacting global service")
        End If
        Return m_gTcpPort
    End Function
End Class ' CConnSess

''' <summary>
''' Connects on a fixed port and sets its own request namespace.
''' </summary>
Friend Class CConnGlob : Inherits CConn
    Public Sub New(strType As String)
        MyBase.New(10219, strType)
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/local/asweb/glob/gen"
    End Sub

    Async Function tcpSess() As Task(Of Integer)
        Dim strRes As String = Await fReq(xmlQuery(m_strNs, "fTcpPortGet", ""))
        Dim vXmlNode As XmlNode = Me.m_vXmlElementRes.SelectSingleNode("a:info/@tcpPort", m_vXmlNamespaceManager)
        Return vXmlNode.Value
    End Function
End Class ' CConnGlob

''' <summary>
''' gInit installs this factory before initialising logging; each Create returns a new CInfoMyCons.
''' </summary>
Public Class CInfoFactoryMy : Inherits CInfoFactory
    Public Overrides Function Create() As CInfo
        Return New CInfoMyCons
    End Function
End Class
