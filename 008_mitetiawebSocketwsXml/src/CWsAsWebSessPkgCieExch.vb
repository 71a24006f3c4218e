' Serves web-service requests that exchange queries with a package's context and that drive an
' AsWeb Explorer window. Process dispatches each request function to a public method, which reads
' its inputs from the request XML and appends its reply to m_vStringBuilderResParam. Each context
' method picks one of two routes from slot 0 of gContExchMsg. With 1 it posts XML over the message
' bus through contextMsgPostQueryWait, launching the package first when nothing subscribes; with 0
' it drives an As2Context COM object kept by guid in CWsAsWeb.m_gCGit. The Explorer methods share
' one static Explorer whose parameters persist across requests, guarded by m_gObjectLock.
Imports System.Linq
Imports System.Text
Imports System.Threading.Tasks
Imports System.Xml
Imports Mitetia.Pki.Identity.Pi2.Common.CMisc
Imports gLog = Mitetia.Logging.bfLogging
Imports mitetia.webSocket.wsXml.msg

Public Class CWsAsWebSessPkgCieExch
  Inherits Mitetia.Pki.Identity.Pi2.Common.CWsSrv

  ''' <summary>
  ''' Lock held by every Explorer method while it reads or changes the shared Explorer.
  ''' </summary>
  Private Shared m_gObjectLock As New Object

  ''' <summary>
  ''' Shared Explorer that keeps the parameters set by fExplorerParamsSet and the office ids set by
  ''' fExplorerIsAvailable; each method creates it lazily under the lock.
  ''' </summary>
  Private Shared m_gvExplorer As AsWeb.Explorer

  ''' <summary>
  ''' Set while fExplorerInvoke runs and cleared in its Finally, so the flag is only seen inside
  ''' that lock.
  ''' </summary>
  Private Shared m_gbExplorerOpen As Boolean = False

  ''' <summary>
  ''' True when the first subscriber to the query node reports m_iGoblinsVers of 85 or more; set by
  ''' contextMsgPostQueryWait and read by fIsForMe and fContextStateQuery to choose the wrapped
  ''' message format.
  ''' </summary>
  Private m_bPkgNew As Boolean

  ''' <summary>
  ''' Guid of the current context: read from the request, newly generated, or returned by
  ''' m_gCGit.add; in bus mode it is sent with the message and matched by fIsForMe.
  ''' </summary>
  Private m_strGuid As String

  Private m_vAs2Context As AS2COMCONTEXTLib.As2Context

  ''' <summary>
  ''' Carries the dialog thread's outcome back to contextMsgPostQueryWait under the key "ex".
  ''' </summary>
  Private m_HashtableThreadInOut As Hashtable

  ''' <summary>
  ''' Cached registry settings: slot 0 route flag, 1 browser, 2 launcher url, 3 read-always flag, 4
  ''' wait in ms. The -1 in slot 0 marks the cache as not yet loaded.
  ''' </summary>
  Private Shared m_gastrContExchMsg As String() = {-1, "", "", "", ""}

#Region "CWsSrv"
  Public Sub New(strNs As String, strBinding As String)
    MyBase.New(strNs, strBinding)
    m_strName = "wsAswebSessPkgCieExch"
    m_strVer = "0.1"
    m_strErrSrcDefault = "WS_ASWEBSESSPKGCIEEXCH (" & System.Environment.MachineName & ")"
  End Sub


  ''' <summary>
  ''' fContextInitQueryQuit maps to a one-shot query with a fresh guid, and the array returned by
  ''' fContextStateQuit is discarded here. Any failure, including an unknown function, is logged and
  ''' rethrown to the caller.
  ''' </summary>
  Protected Overrides Sub Process()
    Try
      Select Case m_strFunc
      Case "fContextConfig"
        fContextConfig()

      Case "fContextInitQueryQuit"
        fContextStateQuery(False)

      Case "fContextReset"
        fContextReset()

      Case "fContextStateInit"
        fContextStateInit()

      Case "fContextStateQuery"
        fContextStateQuery(True)

      Case "fContextStateQuit"
        fContextStateQuit(True)

      Case "fExplorerInvoke"
        fExplorerInvoke()

      Case "fExplorerInvokeOff"
        fExplorerInvokeOff()

      Case "fExplorerIsAvailable"
        fExplorerIsAvailable()

      Case "fExplorerParamsGet"
        fExplorerParamsGet()

      Case "fExplorerParamsSet"
        fExplorerParamsSet()

      Case Else
        Throw New Exception("unknown function")
      End Select
    Catch ex As Exception
      gLog.Write("CWsAsWebSessPkgCieExch::Process", "{e}", String.Format("EXCEPTION {0}", gEx2Str(ex, 0)))
      Throw
    End Try
  End Sub
#End Region

#Region "CWsAsWebSessPkgCieExch"
#Region "CWsAsWebSessPkgCieExch.Api"
  ''' <summary>
  ''' Builds one &lt;info&gt; element; when the request's bSso attribute is exactly "1", the office,
  ''' sub-office, user and language are appended as extra attributes.
  ''' </summary>
  Public Sub fContextConfig()
    Dim strVal As String
    Dim info As AsWeb.Config = New AsWeb.Config
    Dim isSso As Boolean
    Dim userInfo As String
    Dim uc As String
    Dim us As String
    Dim u As String

    userInfo = ""
    strVal = hlpGetAttrVal("a:info/@bSso")
    isSso = (strVal = "1")

    If isSso Then
      uc = ""
      us = ""
      u = ""
      CWsAswebSessSso.gfOsoUserGet(Me, uc, us, u)

      userInfo = String.Format(" o=""{0}"" so=""{1}"" user=""{2}"" lang=""{3}""",
                               uc, us, u, info.Language)
    End If

    ' bGoblins reports the route flag from slot 0, so a client sees 1 for bus routing and 0 for
    ' the COM context.
    strVal = String.Format("ctxClass=""{0}"" bCtxRunning=""{1}"" bGoblins=""{2}"" browser=""{3}"" url=""{4}""{5}",
      info.ContextObject, If(info.ContextRunning, 1, 0),
      gContExchMsg()(0), gContExchMsg()(1), gContExchMsg()(2), userInfo)

    m_vStringBuilderResParam.AppendFormat("<info {0}/>", strVal)
  End Sub


  ''' <summary>
  ''' The guid is optional here. In bus mode a missing guid is sent as "NA", which fIsForMe accepts
  ''' for every context. In COM mode a missing guid resets a fresh As2Context, while a given guid
  ''' resets the stored one without removing it from the table.
  ''' </summary>
  Public Sub fContextReset()
    Dim contextMsg As String()

    contextGuid(False)
    contextMsg = gContExchMsg()

    If contextMsg(0) = 1 Then
      If m_strGuid = "" Then m_strGuid = "NA"
      contextMsgPostQueryWait("reset", "", "")
    Else
      If m_strGuid = "" Then
        m_vAs2Context = New AS2COMCONTEXTLib.As2Context
      Else
        m_vAs2Context = fContextStateQuit(False)(1)
      End If

      m_vAs2Context.Reset()
    End If
  End Sub


  ''' <summary>
  ''' Creates a context and answers with the guid that later query and quit calls must pass. The
  ''' session guid defaults to "NA" when the request has no guidSess attribute.
  ''' </summary>
  Public Sub fContextStateInit()
    Dim strGuidSess As String
    Dim contextMsg As String()

    Dim oNode As XmlNode

    m_strGuid = ""
    strGuidSess = "NA"

    oNode = m_vXmlElement.SelectSingleNode("a:query/@guidSess", m_vXmlNamespaceManager)
    If oNode IsNot Nothing Then strGuidSess = oNode.Value

    contextMsg = gContExchMsg()

    Dim aiDispId As Integer()
    Dim guidNull As Guid

    If contextMsg(0) = 0 Then
      gLog.Write("CWsAsWebSessPkgCieExch::fContextStateInit", "", "As2Context new B")
      m_vAs2Context = New AS2COMCONTEXTLib.As2Context
      gLog.Write("CWsAsWebSessPkgCieExch::fContextStateInit", "", "As2Context new E")

      ' SessionSet is called only when the COM object exposes that name through IDispatch. A
      ' negative result from GetIDsOfNames skips it, and any exception is swallowed so Init still
      ' runs.
      If strGuidSess <> "NA" Then
        Try
          ReDim aiDispId(0)
          Dim vCOMInterface As IDispatch

          vCOMInterface = m_vAs2Context
          If Not vCOMInterface.GetIDsOfNames(guidNull, New String() {"SessionSet"}, 1, &H800, aiDispId) < 0 Then
            gLog.Write("CWsAsWebSessPkgCieExch::fContextStateInit", "", "As2Context SessionSet B")
            m_vAs2Context.SessionSet(strGuidSess)
            gLog.Write("CWsAsWebSessPkgCieExch::fContextStateInit", "", "As2Context SessionSet E")
          End If
        Catch ex As Exception
        End Try
      End If

      gLog.Write("CWsAsWebSessPkgCieExch::fContextStateInit", "", "As2Context Init B")
      m_vAs2Context.Init(CWsAsWeb.gWindowGet(Me))
      gLog.Write("CWsAsWebSessPkgCieExch::fContextStateInit", "", "As2Context Init E")

      ' The context is kept in the shared table; the returned guid is the only handle to it for
      ' later requests.
      m_strGuid = CWsAsWeb.m_gCGit.add(Nothing, m_vAs2Context, "AS2COMCONTEXTLib.As2Context", "")
    Else
      ' In bus mode no object is stored locally; the random guid only tags messages so fIsForMe
      ' can match the package's answers.
      m_strGuid = Guid.NewGuid.ToString
      contextMsgPostQueryWait("init", String.Format(" guidSess=""{0}""", System.Security.SecurityElement.Escape(strGuidSess)), "")
    End If

    m_vStringBuilderResParam.AppendFormat("<response guid=""{0}""/>", m_strGuid)
  End Sub


  ''' <summary>
  ''' With bGuid True the request must name an existing context; with False a one-shot context is
  ''' used under a fresh guid. An empty or missing query text throws before any routing.
  ''' </summary>
  Public Sub fContextStateQuery(bGuid As Boolean)
    Dim i_Result As Integer
    Dim i_IsCrypted As Integer
    Dim contextMsg As String()
    Dim objects As Object() = Nothing

    Dim oNode As XmlNode
    Dim strQuery As String
    Dim strResult As String
    Dim strSecure As String

    If bGuid Then
      contextGuid(True)
    Else
      m_strGuid = Guid.NewGuid.ToString
    End If

    strQuery = ""
    strResult = ""
    strSecure = ""
    oNode = Me.m_vXmlElement.SelectSingleNode("a:query/text()", Me.m_vXmlNamespaceManager)

    If oNode IsNot Nothing Then strQuery = oNode.Value
    If strQuery = "" Then Throw New Exception("empty query")

    contextMsg = gContExchMsg()

    ' The response subscription is made inside the callback that contextMsgPostQueryWait runs
    ' after it finds a subscriber and before it posts. The Finally removes it on success, timeout
    ' or failure.
    If contextMsg(0) = 1 Then
      Dim subscription As String = ""

      Try
        Dim tcs As New System.Threading.Tasks.TaskCompletionSource(Of String)
        ' Subscribed once the package's version is known (fIsForMe reads it) and before the query
        ' is posted: the response node exists before a package can answer.
        contextMsgPostQueryWait("query", "", strQuery, Sub() subscription = CNode.gSubscribeOn("mitetia.exchContext.response",
                                          m_vdgfCreateObject("CWebSocketSession"),
                                          AddressOf cb,
                                          tcs,
                                          AddressOf fIsForMe).guidUrn)
        Try
          ' A package that never answers ends the wait after 30 s, as the subscription wait does.
          If Not tcs.Task.Wait(30000) Then Throw New TimeoutException("no package response")
          strResult = tcs.Task.Result
        Catch ex As Exception
          ' Task.Wait wraps a failure set by cb in an AggregateException, so its inner exception
          ' is rethrown to give the caller the package's own error.
          Dim e As Exception = ex

          If e.InnerException IsNot Nothing Then e = e.InnerException
          Throw e
        End Try

        ' A newer package returns an XML envelope, and only its text content is passed on; an
        ' older package's body is used as it is.
        If m_bPkgNew Then
          Dim xmlDoc As New XmlDocument

          xmlDoc.LoadXml(strResult)
          strResult = xmlDoc.DocumentElement.InnerText
        End If
      Finally
        If subscription <> "" Then CNode.gWsSubscribeOff(Nothing, subscription)
      End Try
    Else
      Try
        If bGuid Then
          ' The table lookup passes False, so the stored context stays registered after this
          ' query.
          objects = fContextStateQuit(False)
          m_vAs2Context = objects(1)
        Else
          gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context new B")
          m_vAs2Context = New AS2COMCONTEXTLib.As2Context
          gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context Init B")
          m_vAs2Context.Init(CWsAsWeb.gWindowGet(Me))
          gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context Init E")
        End If
        gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context QueryEx B")
        i_Result = m_vAs2Context.QueryEx(strQuery, strResult, i_IsCrypted, strSecure)
        gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context QueryEx E")
      Catch When Not bGuid AndAlso m_vAs2Context IsNot Nothing
        ' The one-shot context made here is quit when its Init or QueryEx fails.
        m_vAs2Context.Quit()
        Throw
      End Try
      ' Trailing NUL characters left in the string returned by QueryEx are removed before the
      ' result is wrapped in CDATA.
      strResult = strResult.TrimEnd(Convert.ToChar(0))

      If bGuid Then
        ' Stamps slot 2 of the looked-up entry with the time of this query.
        objects(2) = DateTime.Now
      Else
        gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context Quit B")
        m_vAs2Context.Quit()
        gLog.Write("CWsAsWebSessPkgCieExch::fContextStateQuery", "", "As2Context Quit E")
      End If
    End If

    m_vStringBuilderResParam.AppendFormat("<response><![CDATA[{0}]]></response>", strResult)
  End Sub


  ''' <summary>
  ''' With bQuit True the guid must come from the request and the found context is quit. With False
  ''' it uses the m_strGuid already set by the caller and only returns the entry, whose slot 1 holds
  ''' the As2Context. In bus mode it posts "quit" and returns Nothing.
  ''' </summary>
  Public Function fContextStateQuit(bQuit As Boolean) As Object()
    Dim contextMsg As String()
    Dim objects As Object()

    If bQuit Then contextGuid(True)
    contextMsg = gContExchMsg()

    If contextMsg(0) = 1 Then
      contextMsgPostQueryWait("quit", "", "")
      Return Nothing
    Else
      objects = CWsAsWeb.m_gCGit.find(m_strGuid, bQuit)

      ' An unknown guid fails the request rather than returning an empty entry.
      If objects Is Nothing Then Throw New Exception("no object for the given guid")

      If bQuit Then
        m_vAs2Context = objects(1)
        m_vAs2Context.Quit()
      End If
    End If

    Return objects
  End Function
#End Region

#Region "CWsAsWebSessPkgCieExch.Api Explorer"
  ''' <summary>
  ''' Runs the Explorer with the shared parameters and the caller's office ids, replying b=1 when
  ''' Execute returns True. A fresh Explorer is built each time, so the caller's office ids are not
  ''' written into the shared instance.
  ''' </summary>
  Public Sub fExplorerInvoke()
    Dim bOpen As Boolean
    Dim strUtilUserOfficeId As String = ""
    Dim strUtilUserSubOfficeId As String = ""
    Dim strUtilUserCode As String = ""

    Try
      Dim explorerSync As AsWeb.Explorer

      SyncLock m_gObjectLock
        If m_gvExplorer Is Nothing Then m_gvExplorer = New AsWeb.Explorer
        ' Both the check and Execute happen inside the lock, so a concurrent call blocks on the
        ' lock before it reaches this test.
        If m_gbExplorerOpen Then Throw New Exception("an instance of Asweb Explorer is already running")
        m_gbExplorerOpen = True

        CWsAswebSessSso.gfOsoUserGet(Me, strUtilUserOfficeId, strUtilUserSubOfficeId, strUtilUserCode)

        gLog.WriteFmt("CWsAsWebSessPkgCieExch::fExplorerInvoke", "", "o/so={0}/{1}", strUtilUserOfficeId, strUtilUserSubOfficeId)
        explorerSync = New AsWeb.Explorer
        explorerSync.OfficeId = strUtilUserOfficeId
        explorerSync.SubOfficeID = strUtilUserSubOfficeId
        explorerSync.CompanyCode = m_gvExplorer.CompanyCode
        explorerSync.ObjectCode = m_gvExplorer.ObjectCode
        explorerSync.ObjectActionCode = m_gvExplorer.ObjectActionCode
        explorerSync.DomainCode = m_gvExplorer.DomainCode
        explorerSync.UserParameters = m_gvExplorer.UserParameters
        explorerSync.ProductCode = m_gvExplorer.ProductCode
        explorerSync.TypePolicyCode = m_gvExplorer.TypePolicyCode
        explorerSync.Multi = m_gvExplorer.Multi
        explorerSync.MultiSessionId = m_gvExplorer.MultiSessionId
        bOpen = explorerSync.Execute(CWsAsWeb.gWindowGet(Me))
        m_vStringBuilderResParam.AppendFormat("<info b=""{0}""/>", If(bOpen, 1, 0))
      End SyncLock
    Finally
      m_gbExplorerOpen = False
    End Try
  End Sub


  ''' <summary>
  ''' Locates the explorer window, then its button panel, then the button, each by class and
  ''' caption. Each lookup takes the handle from the step before.
  ''' </summary>
  Public Sub fExplorerInvokeOff()
    Dim hwnd As Int32
    Dim lpClassName, lpWindowName As String
    Dim strUtilUserOfficeId As String = ""
    Dim strUtilUserSubOfficeId As String = ""
    Dim strUtilUserCode As String = ""

    CWsAswebSessSso.gfOsoUserGet(Me, strUtilUserOfficeId, strUtilUserSubOfficeId, strUtilUserCode)
    gLog.WriteFmt("CWsAsWebSessPkgCieExch::fExplorerInvokeOff", "", "o/so={0}/{1}", strUtilUserOfficeId, strUtilUserSubOfficeId)

    lpClassName = "TExplorerFrm"
    lpWindowName = String.Format("ASWEB Explorer - {0}", strUtilUserOfficeId)
    hwnd = CWin32.FindWindowA(lpClassName, lpWindowName)
    hwnd = CWin32.FindWindowExA(hwnd, 0, "TAsWebButtonPanelEx", "")
    hwnd = CWin32.FindWindowExA(hwnd, 0, "TAsWebButtonEx", "Annuler")
    ' Presses the "Annuler" button of the explorer window titled with the caller's office id.
    CWin32.SendMessageA(hwnd, CWin32.BM_CLICK, 0, 0)
  End Sub


  ''' <summary>
  ''' Writes the caller's office ids into the shared Explorer before asking IsAvailable, so they
  ''' stay set for later parameter reads.
  ''' </summary>
  Public Sub fExplorerIsAvailable()
    Dim strUtilUserOfficeId As String = ""
    Dim strUtilUserSubOfficeId As String = ""
    Dim strUtilUserCode As String = ""

    SyncLock m_gObjectLock
      If m_gvExplorer Is Nothing Then m_gvExplorer = New AsWeb.Explorer
      CWsAswebSessSso.gfOsoUserGet(Me, strUtilUserOfficeId, strUtilUserSubOfficeId, strUtilUserCode)
      gLog.WriteFmt("CWsAsWebSessPkgCieExch::fExplorerIsAvailable", "", "o/so={0}/{1}", strUtilUserOfficeId, strUtilUserSubOfficeId)

      m_gvExplorer.OfficeId = strUtilUserOfficeId  'officeId/subOfficeId depuis client
      m_gvExplorer.SubOfficeID = strUtilUserSubOfficeId
      m_vStringBuilderResParam.AppendFormat("<info b=""{0}""/>", If(m_gvExplorer.IsAvailable(), 1, 0))
    End SyncLock
  End Sub


  ''' <summary>
  ''' Multi is reported as 1 or 0; the other values are written as they are held.
  ''' </summary>
  Public Sub fExplorerParamsGet()
    SyncLock m_gObjectLock
      If m_gvExplorer Is Nothing Then m_gvExplorer = New AsWeb.Explorer
      m_vStringBuilderResParam.AppendFormat("<info cc=""{0}"" oc=""{1}"" oac=""{2}"" d=""{3}"" up=""{4}"" " & vbCrLf &
            "            ProductCode=""{5}"" TypePolicyCode=""{6}"" Multi=""{7}"" MultiSessionId=""{8}""/>",
            m_gvExplorer.CompanyCode, m_gvExplorer.ObjectCode, m_gvExplorer.ObjectActionCode, m_gvExplorer.DomainCode, m_gvExplorer.UserParameters,
            m_gvExplorer.ProductCode, m_gvExplorer.TypePolicyCode, If(m_gvExplorer.Multi, 1, 0), m_gvExplorer.MultiSessionId)
    End SyncLock
  End Sub


  ''' <summary>
  ''' A missing info element leaves every parameter unchanged.
  ''' </summary>
  Public Sub fExplorerParamsSet()
    SyncLock m_gObjectLock
      Dim tmp As Integer
      Dim info As XmlElement
      Dim attr As XmlNode

      If m_gvExplorer Is Nothing Then m_gvExplorer = New AsWeb.Explorer
      info = m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager)
      If info Is Nothing Then Return

      ' A missing or non-numeric code attribute fails TryParse and keeps the previous value; for
      ' example cc="12" sets CompanyCode to 12, while cc="x" changes nothing.
      If Integer.TryParse(info.GetAttribute("cc"), tmp) Then m_gvExplorer.CompanyCode = tmp
      If Integer.TryParse(info.GetAttribute("oc"), tmp) Then m_gvExplorer.ObjectCode = tmp
      If Integer.TryParse(info.GetAttribute("oac"), tmp) Then m_gvExplorer.ObjectActionCode = tmp
      If Integer.TryParse(info.GetAttribute("d"), tmp) Then m_gvExplorer.DomainCode = tmp

      ' String parameters change only when the attribute is present, so an empty attribute value
      ' still clears them.
      attr = info.GetAttributeNode("ProductCode")
      If attr IsNot Nothing Then m_gvExplorer.ProductCode = attr.Value
      attr = info.GetAttributeNode("TypePolicyCode")
      If attr IsNot Nothing Then m_gvExplorer.TypePolicyCode = attr.Value
      attr = info.GetAttributeNode("Multi")
      ' Multi becomes True only when the attribute value equals 1.
      If attr IsNot Nothing Then m_gvExplorer.Multi = attr.Value = 1
      attr = info.GetAttributeNode("MultiSessionId")
      If attr IsNot Nothing Then m_gvExplorer.MultiSessionId = attr.Value

      attr = info.SelectSingleNode("@up", m_vXmlNamespaceManager)
      If attr IsNot Nothing Then m_gvExplorer.UserParameters = attr.Value
    End SyncLock
  End Sub
#End Region
#End Region

#Region "Helper routines"
  ''' <summary>
  ''' Always clears m_strGuid first, so a request without a guid attribute never keeps the guid of
  ''' an earlier call.
  ''' </summary>
  Public Sub contextGuid(bMandatory As Boolean)
    Dim oNode As XmlNode

    m_strGuid = ""
    oNode = m_vXmlElement.SelectSingleNode("a:query/@guid", m_vXmlNamespaceManager)
    If oNode IsNot Nothing Then m_strGuid = oNode.Value
    If bMandatory And m_strGuid = "" Then Throw New Exception("empty guid")
  End Sub


  ''' <summary>
  ''' Waits up to 30 s for a package to subscribe to the query node, offering on the first pass to
  ''' launch it. It then runs dgBeforePost and posts the message through the websocket. A newer
  ''' package receives every urn wrapped with its guid; an older one receives only "query", as raw
  ''' data.
  ''' </summary>
  Public Sub contextMsgPostQueryWait(strUrn As String, strAttr As String, strData As String, Optional dgBeforePost As Action = Nothing)
    Dim i_NodeSub As Integer
    Dim i_Try As Integer
    Dim bOk As Boolean
    Dim contextMsg As String()

    Dim d As Date
    Dim oCNode As msg.CNode
    Dim wsSrv As Mitetia.Pki.Identity.Pi2.Common.CWsSrv

    m_bPkgNew = False

    contextMsg = gContExchMsg()

    i_Try = 0
    bOk = False
    d = Date.Now

    Do While Date.Now.Subtract(d).TotalMilliseconds < 30000
      ' The leading dot makes the split start with an empty segment before mitetia, exchContext
      ' and query.
      oCNode = CNode.gNodeByUrn(".mitetia.exchContext.query".Split("."), i_NodeSub, bOk)

      If oCNode.m_vListCSubscriber.Count > 0 Then
        m_bPkgNew = oCNode.m_vListCSubscriber(0).m_iGoblinsVers >= 85
        bOk = True
        Exit Do
      Else
        Dim config As AsWeb.Config
        Dim txt As String
        Dim threadDlgPkg As Threading.Thread

        bOk = False

        ' Only the first pass asks the user and starts the browser; later passes just poll every
        ' 200 ms until the 30 s since entry run out.
        If i_Try = 0 Then
          config = New AsWeb.Config
          txt = "Voulez-vous démarrer votre logiciel de gestion?"
          If config.Language = 2 Then txt = "Wil u uw beheerpakket openen?"

          ' The dialog runs on its own thread and is joined at once, with the outcome returned
          ' through the hashtable.
          threadDlgPkg = New Threading.Thread(AddressOf contextMsgPostQueryWaitDg)
          m_HashtableThreadInOut = New Hashtable
          threadDlgPkg.Start(txt)
          threadDlgPkg.Join()
          If m_HashtableThreadInOut("ex") <> "" Then Throw New Exception(m_HashtableThreadInOut("ex"))

          If contextMsg(2) = "" Then Throw New Exception("no url for package launcher")

          ' A browser name containing "edge" is started with the url appended to its path, while
          ' any other browser gets the url as an argument.
          If contextMsg(1).ToLower.IndexOf("edge") >= 0 Then
            System.Diagnostics.Process.Start(contextMsg(1) & contextMsg(2))
          Else
            System.Diagnostics.Process.Start(contextMsg(1), contextMsg(2))
          End If

          ' Slot 4 gives the settling time in milliseconds after the launch, 300 by default,
          ' before polling resumes.
          Threading.Thread.Sleep(contextMsg(4))
        End If

        i_Try += 1
        Threading.Thread.Sleep(200)
      End If
    Loop

    If Not bOk Then Throw New Exception("no package subscription")
    If dgBeforePost IsNot Nothing Then dgBeforePost()

    wsSrv = New Mitetia.Pki.Identity.Pi2.Common.CWsSrv
    Dim strMsg As String

    If m_bPkgNew Then
      strMsg = String.Format("<q urn=""{0}"" guid=""{1}""{2}>{3}</q>",
                             System.Security.SecurityElement.Escape(strUrn),
                             System.Security.SecurityElement.Escape(m_strGuid),
                             strAttr,
                             System.Security.SecurityElement.Escape(strData))
    Else
      ' Older packages are sent only queries, so reset, init and quit return here without posting.
      If strUrn <> "query" Then Exit Sub

      strMsg = strData
    End If

    ' bRcvOnce is 0 for a newer package and 1 for an older one. The urn, guid and data are
    ' escaped, but strAttr is inserted as it is and must already be escaped by the caller.
    strMsg = wsSrv.Exchange(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><req xmlns=""http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/msg"" version=""0.1"" id=""1"" func=""fPost""><header host=""awskiEngine""/><param><info urn=""{0}"" bRcvOnce=""{1}"" sender=""me""/><body><![CDATA[{2}]]></body></param></req>",
                                            "mitetia.exchContext.query", If(m_bPkgNew, 0, 1), strMsg), "websocket", Nothing, Nothing)
  End Sub


  ''' <summary>
  ''' Any result other than 6 records a rejection. An accepted dialog leaves the key absent, and
  ''' Nothing compares equal to an empty string, so the caller does not throw.
  ''' </summary>
  Public Sub contextMsgPostQueryWaitDg(o As Object)
    If CWin32.MessageBox(0, o, "Info", &H40024) <> 6 Then m_HashtableThreadInOut("ex") = "package launching was rejected"
  End Sub


  ''' <summary>
  ''' Response filter for the subscription: older packages send no guid, so every message is
  ''' accepted. Otherwise the body's guid must equal m_strGuid, or be "NA", which every waiting call
  ''' accepts.
  ''' </summary>
  Public Function fIsForMe(vCMsg As CMsg) As Boolean
    Dim strGuid As String
    Dim xmlDoc As New XmlDocument

    If Not m_bPkgNew Then Return True

    xmlDoc.LoadXml(vCMsg.m_strBody)
    strGuid = xmlDoc.DocumentElement.GetAttribute("guid")

    If strGuid = "NA" Then
      Return True
    Else
      Return (m_strGuid = strGuid)
    End If
  End Function


  ''' <summary>
  ''' Completes the waiting task once, with the message body on success or with the exception raised
  ''' by the subscription.
  ''' </summary>
  Public Sub cb(vCMsg As msg.CMsg, v As TaskCompletionSource(Of String), vException As Exception)
    If vException IsNot Nothing Then
      v.SetException(vException)
    Else
      v.SetResult(vCMsg.m_strBody)
    End If
  End Sub


  ''' <summary>
  ''' Returns a copy of the shared cached array, taken under its lock, so a reload by another
  ''' thread never shows. It is re-read from the registry on the first call, and on every call
  ''' while slot 3 is not "1". Slot 3 defaults to "1", so with no registry value every call reloads.
  ''' </summary>
  Public Shared Function gContExchMsg() As String()
    SyncLock m_gastrContExchMsg
      If m_gastrContExchMsg(0) <> -1 AndAlso m_gastrContExchMsg(3) <> 1 Then Return m_gastrContExchMsg.Clone()

      ' The string is collapsed to the numeric flag on the next line, so slot 0 holds "1" or "0"
      ' after each load.
      m_gastrContExchMsg(0) = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "ContextClassTech", "")
      ' Only the exact value "mitetiaAwski.Document" selects message-bus routing; anything else,
      ' including an empty value, selects the COM context.
      m_gastrContExchMsg(0) = If(m_gastrContExchMsg(0) = "mitetiaAwski.Document", 1, 0)
      m_gastrContExchMsg(1) = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowser", "iexplore")
      m_gastrContExchMsg(2) = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowserUrl", "")
      ' Any value other than 1 here makes later calls reuse the cache instead of reading the
      ' registry again.
      m_gastrContExchMsg(3) = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowserReadAlways", "1")
      m_gastrContExchMsg(4) = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowserWaitMs", "300")

      Return m_gastrContExchMsg.Clone()
    End SyncLock
  End Function
#End Region
End Class
