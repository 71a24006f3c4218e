' Two COM-visible facades forward calls to engine sessions. connContExchPkg passes subscribe and
' responsePost to a CConnSessPkgCieExchPkg session, logs each call's begin and end under one guid,
' and rethrows any failure as CException. That session subscribes to the exchange-context query
' urn and keeps the subscription guid for the later unsubscribe. It turns each pushed fPost body
' into a push event on this facade, raised on a task chain. connContExch wraps
' CConnSessPkgCieExch: each call clears m_strErr, and a failure stores its message there before
' throwing, so LastError and LastErrorMessage describe the latest call.
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' 'connContExchPkg' is the facade class of the mitetia pi2 company/client webSocket communication package.
''' object to exchange pi2 engine data with a js browser 
'''     prior invoke the subscribe(true) method to make subscription
''' This class handles also the Occured and Thrown! Errors. 
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("mitetiaAwski.connContExchPkg")> _
<Guid("0623716F-566F-462C-BDE8-18245DCA9EC2")> _
<ComSourceInterfaces(GetType(IConnContExchPkgEvents))> _
Public Class connContExchPkg
Implements IConnContExchPkg

    ''' <summary>
    ''' Built in the constructor with a back-reference to this facade, so the session's fPush can
    ''' raise push on it.
    ''' </summary>
    Private m_vCConnSessPkgCieExchPkg As CConnSessPkgCieExchPkg

    Sub New()
        m_vCConnSessPkgCieExchPkg = New CConnSessPkgCieExchPkg(Me)
    End Sub

    Public Event push(ByVal str As String)

    Public Sub responsePost(ByVal str As String) Implements IConnContExchPkg.responsePost

        ' The same guid tags the B and E log lines of one call, so interleaved calls can be paired
        ' in the log.
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try
            m_vCConnSessPkgCieExchPkg.logOk("connContExchPkg::responsePost", String.Format("B task guid={0} str=[{1}]", _
                                                                                           strGuid, str))

            m_vCConnSessPkgCieExchPkg.responsePost(str)

            m_vCConnSessPkgCieExchPkg.logOk("connContExchPkg::responsePost", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception
            errThrow(ex)
        End Try

    End Sub

    Public Sub subscribe(ByVal bOn As Boolean) Implements IConnContExchPkg.subscribe
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try

            m_vCConnSessPkgCieExchPkg.logOk("connContExchPkg::subscribe", String.Format("B task guid={0} bOn={1}", _
                                                                                        strGuid, bOn))

            m_vCConnSessPkgCieExchPkg.subscribe(bOn)

            m_vCConnSessPkgCieExchPkg.logOk("connContExchPkg::subscribe", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception
            errThrow(ex)
        End Try

    End Sub

    ' raiseEvent 'push neeeds.  Not coded into a interface 'IConnContExchPkg' paradigm
    Public Sub raiseEventPush(ByVal str As String)
        RaiseEvent push(str)
    End Sub


    ''' <summary>
    ''' Walks down nested AggregateException wrappers, such as those from the session's
    ''' Task.Run(...).Result, to the first other exception. It then always throws a CException with
    ''' a fixed HResult and that message, dropping the original type and stack.
    ''' </summary>
    Private Sub errThrow(ByVal ex As Exception)
        ' unwrap main throw exception sicne pi2 toolkit
        While TypeOf ex Is AggregateException
            ex = ex.InnerException
        End While

        ' throw the good exception
        Throw New CException(-2146232832, ex.Message)
    End Sub
End Class

''' <summary>
''' Session that answers exchange-context queries: it subscribes to mitetia.exchContext.query and
''' posts answers to mitetia.exchContext.response.
''' </summary>
Friend Class CConnSessPkgCieExchPkg
    Inherits CConnSess

    ''' <summary>
    ''' Empty when no subscription is held; otherwise the guidUrn returned by fSubscribeOn, which
    ''' fSubscribeOff needs.
    ''' </summary>
    Private m_strGuidSubscr As String
    Private m_vconnContExchPkg As connContExchPkg
    ''' <summary>
    ''' The pushes, raised in order off the receive thread (a handler may answer with responsePost).
    ''' </summary>
    Private m_vTaskPush As Task = Task.CompletedTask

    Public Sub New(vconnContExchPkg As connContExchPkg)
        MyBase.New("sessPkgCieExchPkg")
        ' Namespace given to every xmlQuery this session builds.
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/msg"
        m_vconnContExchPkg = vconnContExchPkg
    End Sub

    ' post the response of an exchange context query
    Public Sub responsePost(ByVal strResponse As String)

        ' strResponse is the text of the r element (escaped, as the engine escapes the query in its q element).
        Dim strReq As String = xmlQuery(m_strNs, "fPost", String.Format("<info urn=""mitetia.exchContext.response"" bRcvOnce=""1"" bMustExist=""1"" bBubble=""0"" tags="""" audience="""" sender=""Me""/>" & vbCrLf & _
                                                                       "        <body><![CDATA[<r guid=""NA"">{0}</r>]]></body>", System.Security.SecurityElement.Escape(strResponse)))
        ' Blocks until fReq finishes, and failures arrive wrapped in AggregateException. The
        ' goblVers attribute is added to the literal <param> tag. The response was escaped first,
        ' so its text cannot contain that tag or close the CDATA: "a<b" is sent as "a&lt;b".
        strReq = Task.Run(Function() fReq(strReq.Replace("<param>", "<param goblVers=""0.164"">"))).Result

    End Sub

    ' (un)subscribe to the exchange context queries
    Public Sub subscribe(ByVal bOn As Boolean)

        Dim strReq As String

        ' Off: unsubscribe only if a guid is held, then forget it. If fReq throws, the clear below
        ' is skipped and the guid is kept.
        If Not bOn Then
            If m_strGuidSubscr <> "" Then
                strReq = xmlQuery(m_strNs, "fSubscribeOff", String.Format("<info guidUrn=""{0}""/>", m_strGuidSubscr))
                strReq = Task.Run(Function() fReq(strReq)).Result
            End If
            m_strGuidSubscr = ""
        Else
            ' Dropping any previous subscription first means at most one guid is held, so a second
            ' subscribe(True) replaces the first.
            subscribe(False)
            strReq = xmlQuery(m_strNs, "fSubscribeOn", "<info urn=""mitetia.exchContext.query"" bBubbledMsg=""0"" filterTag="""" filterSender="""" who=""me""/>")
            strReq = Task.Run(Function() fReq(strReq.Replace("<param>", "<param goblVers=""0.164"">"))).Result
            ' If the response has no guidUrn, SelectSingleNode returns Nothing and .Value throws,
            ' leaving m_strGuidSubscr empty.
            m_strGuidSubscr = m_vXmlElementRes.SelectSingleNode("a:info/@guidUrn", m_vXmlNamespaceManager).Value
        End If

    End Sub

    ' -------------------------------------------------------------------------------
    ' handle a (pi2) 'push' event: raise the text of the posted body
    Public Overrides Function fPush(ByVal str As String) As Boolean

        ' Returning False leaves any response other than fPush to other handling.
        If m_vXmlElementRes.GetAttribute("func") <> "fPush" Then
            Return False
        End If

        Dim vXmlDocument As New XmlDocument()
        Dim vXmlNamespaceManager As New XmlNamespaceManager(vXmlDocument.NameTable)
        vXmlDocument.LoadXml(str)
        vXmlNamespaceManager.AddNamespace("a", vXmlDocument.DocumentElement.NamespaceURI)
        Dim vXmlElementBody As XmlElement = CType(vXmlDocument.DocumentElement.SelectSingleNode("/a:res/a:param/a:body", m_vXmlNamespaceManager), XmlElement)
        ' The body's text is itself an XML message. It is parsed again, and the root's InnerText,
        ' with entities decoded, is what gets raised: a body of "<q>a&amp;b</q>" yields "a&b".
        str = vXmlElementBody.InnerText
        vXmlDocument = New XmlDocument()
        vXmlDocument.LoadXml(str)
        Dim strText As String = vXmlDocument.DocumentElement.InnerText
        ' Each push is chained after the previous one, so handlers run one at a time in arrival
        ' order. ContinueWith without options also runs after a failed earlier handler.
        m_vTaskPush = m_vTaskPush.ContinueWith(Sub(t) m_vconnContExchPkg.raiseEventPush(strText))
        Return True

    End Function    ' fPush

End Class

<ProgId("mitetiaAwski.Document")>
<Guid("56161686-29EE-3BF5-A7DE-F6C47B84077E")>
<ClassInterface(ClassInterfaceType.None)>
Public Class connContExch
    Implements IConnContExch

    ''' <summary>
    ''' -1 means no window was given, and Init rejects it.
    ''' </summary>
    Dim m_iHwnd As Integer = -1
    Dim m_strErr As String ' signal error if not ""
    Dim m_vCConnSessPkgCieExch As New CConnSessPkgCieExch


    Public Sub Init(iHwnd As Integer) Implements IConnContExch.Init

        ' Each entry point except SessionSet calls gInit first, so logging and shared state are
        ' set up whichever method a client calls first.
        CConn.gInit("contExch")
        m_vCConnSessPkgCieExch.logOk("connContExch::Init", "B")
        m_strErr = ""
        m_iHwnd = iHwnd

        ' Called outside the Try, so this message is stored and thrown as it is, without being
        ' rewrapped.
        If (m_iHwnd = -1) Then Call errThrow("invalid window handle")

        Try
            m_vCConnSessPkgCieExch.contextStateInit()
            m_vCConnSessPkgCieExch.logOk("connContExch::Init", "E")
        Catch e As Exception
            Call errThrow(e)
        End Try

    End Sub

    Public Function LastError() As Integer Implements IConnContExch.LastError
        ' Only two codes: 0 after a call that succeeded, -1 after one that failed.
        Return If(m_strErr = "", 0, -1)
    End Function

    Public Function LastErrorMessage() As String Implements IConnContExch.LastErrorMessage
        Return m_strErr
    End Function
    Public Function Query(strReq As String) As String Implements IConnContExch.Query

        ' Query returns only on success; on failure errThrow throws, so an empty result never
        ' stands for an error.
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

    Public Sub SessionSet(strSessId As String) Implements IConnContExch.SessionSet
        m_strErr = ""
        ' Only stores the id on the session; it neither logs nor calls gInit.
        m_vCConnSessPkgCieExch.m_strSessId = strSessId
    End Sub
    ''' <summary>
    ''' Records the message first, so LastErrorMessage still reports it after the exception reaches
    ''' the COM caller.
    ''' </summary>
    Public Sub errThrow(str As String)
        m_strErr = str

        Throw New Exception(str)

    End Sub

    ''' <summary>
    ''' Unwraps AggregateException so that m_strErr and the thrown message carry the innermost
    ''' cause, not the task wrapper.
    ''' </summary>
    Public Sub errThrow(e As Exception)
        While (TypeOf e Is AggregateException)
            e = e.InnerException
        End While

        Call errThrow(e.Message)

    End Sub

End Class
