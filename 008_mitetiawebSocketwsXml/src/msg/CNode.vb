Imports System.Security
Imports System.Text
Imports System.Threading

Imports Mitetia.Logging

Namespace msg

    ''' <summary>
    ''' A node of the message bus. Nodes make a tree under a root named "": the urn "a.b" is the
    ''' node b under the node a under the root. A node holds its messages and its subscribers; a
    ''' message older than its node's ttl (seconds, 0 never) is dropped. One lock guards the bus.
    ''' The gWs* functions serve the sess/msg namespace, with the request's info element.
    ''' </summary>
    Public Class CNode

        Friend Const TTL_SEC_DEFAULT As Integer = 300

        Friend Shared m_gvListCMsgAll As New List(Of CMsg)
        Friend Shared m_gvDictCSubscr As New Dictionary(Of String, CSubscr)
        Friend Shared m_gvCNodeRoot As New CNode(Nothing, "")
        Friend Shared m_gObjectLock As New Object
        Private Shared m_gvTimer As Timer

        Friend m_vListCMsg As New List(Of CMsg)
        Friend m_vListCSubscriber As New List(Of CSubscr)
        Friend m_vListCNodeChild As New List(Of CNode)
        Friend m_vCNodeParent As CNode
        Friend m_strName As String
        Friend m_strUrn As String
        Friend m_iTtlSec As Integer = TTL_SEC_DEFAULT

        ''' <summary>
        ''' A new node takes the ttl of its parent.
        ''' </summary>
        Friend Sub New(vCNodeParent As CNode, strName As String)
            m_vCNodeParent = vCNodeParent
            m_strName = strName
            m_strUrn = strName
            If vCNodeParent Is Nothing Then Return
            If vCNodeParent.m_strUrn <> "" Then m_strUrn = vCNodeParent.m_strUrn & "." & strName
            m_iTtlSec = vCNodeParent.m_iTtlSec
            vCNodeParent.m_vListCNodeChild.Add(Me)
        End Sub


        Public Shared Sub gInit()
            SyncLock m_gObjectLock
                If m_gvTimer Is Nothing Then m_gvTimer = New Timer(AddressOf gTtlPurge, Nothing, 1000, 1000)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Stops the ttl purge and ends every subscription; an in-process waiter gets an exception.
        ''' </summary>
        Public Shared Sub gTerm()
            SyncLock m_gObjectLock
                If m_gvTimer IsNot Nothing Then m_gvTimer.Dispose()
                m_gvTimer = Nothing
                For Each vCSubscr In m_gvDictCSubscr.Values.ToList
                    gSubscrDrop(vCSubscr, New Exception("message bus stopped"))
                Next
            End SyncLock
        End Sub

        Private Shared Sub gTtlPurge(o As Object)
            SyncLock m_gObjectLock
                For Each vCMsg In m_gvListCMsgAll.Where(
                        Function(x) x.m_vCNode.m_iTtlSec > 0 AndAlso x.m_dt.AddSeconds(x.m_vCNode.m_iTtlSec) < DateTime.Now).ToList
                    gMsgRemove(vCMsg)
                Next
            End SyncLock
        End Sub

        Friend Shared Sub gMsgRemove(vCMsg As CMsg)
            m_gvListCMsgAll.Remove(vCMsg)
            vCMsg.m_vCNode.m_vListCMsg.Remove(vCMsg)
        End Sub


        ''' <summary>
        ''' astrUrn starts with the root's name "" (".a.b".Split(".")). Returns the deepest node of
        ''' the path that exists; iNodeSub is the index of the first name not found (the length
        ''' when all are), bOk tells whether the whole path exists.
        ''' </summary>
        Public Shared Function gNodeByUrn(astrUrn As String(), ByRef iNodeSub As Integer, ByRef bOk As Boolean) As CNode
            Dim vCNode = m_gvCNodeRoot
            Dim i As Integer = 1
            SyncLock m_gObjectLock
                Do While i < astrUrn.Length
                    Dim strName = astrUrn(i)
                    Dim vCNodeChild = vCNode.m_vListCNodeChild.Find(Function(x) x.m_strName = strName)
                    If vCNodeChild Is Nothing Then Exit Do
                    vCNode = vCNodeChild
                    i += 1
                Loop
            End SyncLock
            iNodeSub = i
            bOk = (i >= astrUrn.Length)
            Return vCNode
        End Function

        ''' <summary>
        ''' The node of an urn ("" is the root), created with its missing parents when bCreate;
        ''' Nothing when it does not exist and bCreate is off. Called under the lock.
        ''' </summary>
        Friend Shared Function gfNode(strUrn As String, bCreate As Boolean) As CNode
            Dim iNodeSub As Integer, bOk As Boolean
            Dim astrUrn = If(strUrn = "", {""}, ("." & strUrn).Split("."c))
            If astrUrn.Skip(1).Contains("") Then Throw New Exception("bad urn " & strUrn)
            Dim vCNode = gNodeByUrn(astrUrn, iNodeSub, bOk)
            If bOk Then Return vCNode
            If Not bCreate Then Return Nothing
            For i = iNodeSub To astrUrn.Length - 1
                vCNode = New CNode(vCNode, astrUrn(i))
            Next
            Return vCNode
        End Function

        Private Shared Function gfNodeCheck(strUrn As String) As CNode
            gfNodeCheck = gfNode(strUrn, False)
            If gfNodeCheck Is Nothing Then Throw New Exception("node not found " & strUrn)
        End Function

        Private Shared Function gfMsgCheck(strGuid As String) As CMsg
            gfMsgCheck = m_gvListCMsgAll.Find(Function(x) x.m_strGuid = strGuid)
            If gfMsgCheck Is Nothing Then Throw New Exception("message not found " & strGuid)
        End Function


        ''' <summary>
        ''' Subscribes a session (its pushes go there) or an in-process callback, with an optional
        ''' filter function, to an urn; the node is created when missing. Receive-once messages that
        ''' already wait in the node and match are delivered at once.
        ''' </summary>
        Public Shared Function gSubscribeOn(strUrn As String, vSession As Object,
                                            vdgCallback As Action(Of CMsg, TaskCompletionSource(Of String), Exception),
                                            vTaskCompletionSource As TaskCompletionSource(Of String),
                                            vdgFilter As Func(Of CMsg, Boolean)) As CSubscr
            Return gfSubscribeOn(strUrn, vSession, vdgCallback, vTaskCompletionSource, vdgFilter, Nothing, 0)
        End Function

        Private Shared Function gfSubscribeOn(strUrn As String, vSession As Object,
                                              vdgCallback As Action(Of CMsg, TaskCompletionSource(Of String), Exception),
                                              vTaskCompletionSource As TaskCompletionSource(Of String),
                                              vdgFilter As Func(Of CMsg, Boolean),
                                              vXmlElementInfo As XmlElement, iGoblinsVers As Integer) As CSubscr
            Dim vCSubscr As New CSubscr
            Dim vListCMsg As List(Of CMsg)

            vCSubscr.m_vCWebSocketSession = TryCast(vSession, CWebSocketSession)
            vCSubscr.m_vdgCallback = vdgCallback
            vCSubscr.m_vTaskCompletionSource = vTaskCompletionSource
            vCSubscr.m_vdgFilter = vdgFilter
            vCSubscr.m_iGoblinsVers = iGoblinsVers
            If vCSubscr.m_vCWebSocketSession Is Nothing And vdgCallback Is Nothing Then Throw New Exception("no session to push to")
            If vXmlElementInfo IsNot Nothing Then
                vCSubscr.m_bBubbledMsg = vXmlElementInfo.GetAttribute("bBubbledMsg") <> "0"
                vCSubscr.m_strFilter = vXmlElementInfo.GetAttribute("filterTag")
                vCSubscr.m_strWho = vXmlElementInfo.GetAttribute("who")
            End If

            SyncLock m_gObjectLock
                vCSubscr.m_vCNode = gfNode(strUrn, True)
                vCSubscr.m_vCNode.m_vListCSubscriber.Add(vCSubscr)
                m_gvDictCSubscr.Add(vCSubscr.guidUrn, vCSubscr)
                vListCMsg = vCSubscr.m_vCNode.m_vListCMsg.Where(
                    Function(x) x.m_bRcvOnce AndAlso x.getListCSubscr().Contains(vCSubscr)).ToList
            End SyncLock

            For Each vCMsg In vListCMsg
                vCSubscr.fPush(vCMsg)
            Next
            Return vCSubscr
        End Function

        ''' <summary>
        ''' Ends a subscription; with vException, an in-process waiter gets it. Called under the lock.
        ''' </summary>
        Friend Shared Sub gSubscrDrop(vCSubscr As CSubscr, vException As Exception)
            m_gvDictCSubscr.Remove(vCSubscr.guidUrn)
            vCSubscr.m_vCNode.m_vListCSubscriber.Remove(vCSubscr)
            If vException IsNot Nothing AndAlso vCSubscr.m_vdgCallback IsNot Nothing Then
                vCSubscr.m_vdgCallback(Nothing, vCSubscr.m_vTaskCompletionSource, vException)
            End If
        End Sub

        ''' <summary>
        ''' A closed session's subscriptions go; an in-process waiter of that session gets an exception.
        ''' </summary>
        Public Shared Sub gSessionRemove(vSession As Object)
            SyncLock m_gObjectLock
                For Each vCSubscr In m_gvDictCSubscr.Values.Where(Function(x) x.m_vCWebSocketSession Is vSession).ToList
                    gSubscrDrop(vCSubscr, New Exception("session closed"))
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Delivers a message to the subscribers CMsg.getListCSubscr found; a receive-once message
        ''' to the first that takes it. Returns how many took it.
        ''' </summary>
        Friend Shared Function gfDeliver(vCMsg As CMsg, vListCSubscr As List(Of CSubscr)) As Integer
            Dim n As Integer = 0
            For Each vCSubscr In vListCSubscr
                If vCMsg.m_bRcvOnce And n > 0 Then Exit For
                If vCSubscr.fPush(vCMsg) Then n += 1
            Next
            Return n
        End Function


#Region "sess/msg functions"

        ''' <summary>
        ''' info: urn ("" the root). Dumps the node and its subtree, each with its subscriber count
        ''' (subscr/@n) and its message count.
        ''' </summary>
        Public Shared Sub gWsDump(v As CWsAsWebSessMsg)
            SyncLock m_gObjectLock
                gDump(gfNodeCheck(v.m_vXmlElementInfo.GetAttribute("urn")), v.m_vStringBuilderResParam)
            End SyncLock
        End Sub

        Private Shared Sub gDump(vCNode As CNode, vStringBuilder As StringBuilder)
            vStringBuilder.AppendFormat("<node urn=""{0}"" ttl=""{1}""><subscr n=""{2}""/><msgs n=""{3}""/>",
                SecurityElement.Escape(vCNode.m_strUrn), vCNode.m_iTtlSec, vCNode.m_vListCSubscriber.Count, vCNode.m_vListCMsg.Count)
            For Each vCNodeChild In vCNode.m_vListCNodeChild
                gDump(vCNodeChild, vStringBuilder)
            Next
            vStringBuilder.Append("</node>")
        End Sub

        ''' <summary>
        ''' info: guid of the message.
        ''' </summary>
        Public Shared Sub gWsMsgDelete(v As CWsAsWebSessMsg)
            Dim strGuid = v.m_vXmlElementInfo.GetAttribute("guid")
            SyncLock m_gObjectLock
                Dim vCMsg = gfMsgCheck(strGuid)
                gMsgRemove(vCMsg)
            End SyncLock
            v.m_vStringBuilderResParam.AppendFormat("<info guid=""{0}""/>", SecurityElement.Escape(strGuid))
        End Sub

        ''' <summary>
        ''' info: urn, ttl (seconds, optional). Creates the node and its missing parents; bNew tells
        ''' whether it was missing.
        ''' </summary>
        Public Shared Sub gWsNodeCreate(v As CWsAsWebSessMsg)
            Dim vCNode As CNode, bNew As Boolean
            Dim strUrn = v.m_vXmlElementInfo.GetAttribute("urn")
            Dim strTtl = v.m_vXmlElementInfo.GetAttribute("ttl")
            SyncLock m_gObjectLock
                bNew = gfNode(strUrn, False) Is Nothing
                vCNode = gfNode(strUrn, True)
                If strTtl <> "" Then vCNode.m_iTtlSec = CInt(strTtl)
            End SyncLock
            v.m_vStringBuilderResParam.AppendFormat("<node urn=""{0}"" ttl=""{1}"" bNew=""{2}""/>",
                SecurityElement.Escape(vCNode.m_strUrn), vCNode.m_iTtlSec, If(bNew, 1, 0))
        End Sub

        ''' <summary>
        ''' info: urn. The node goes with its subtree, their messages and subscriptions.
        ''' </summary>
        Public Shared Sub gWsNodeDelete(v As CWsAsWebSessMsg)
            Dim strUrn = v.m_vXmlElementInfo.GetAttribute("urn")
            SyncLock m_gObjectLock
                Dim vCNode = gfNodeCheck(strUrn)
                If vCNode Is m_gvCNodeRoot Then Throw New Exception("the root node cannot be deleted")
                gNodeDrop(vCNode)
                vCNode.m_vCNodeParent.m_vListCNodeChild.Remove(vCNode)
            End SyncLock
            v.m_vStringBuilderResParam.AppendFormat("<node urn=""{0}""/>", SecurityElement.Escape(strUrn))
        End Sub

        Private Shared Sub gNodeDrop(vCNode As CNode)
            For Each vCNodeChild In vCNode.m_vListCNodeChild
                gNodeDrop(vCNodeChild)
            Next
            For Each vCMsg In vCNode.m_vListCMsg.ToList
                gMsgRemove(vCMsg)
            Next
            For Each vCSubscr In vCNode.m_vListCSubscriber.ToList
                gSubscrDrop(vCSubscr, New Exception("node deleted"))
            Next
        End Sub

        ''' <summary>
        ''' info: urn, bMustExist (else the node is created), bBubble (default 1), bRcvOnce, tags,
        ''' audience, sender; body: the message. Answers the message's guid and sn, and nPush, how
        ''' many subscribers took it.
        ''' </summary>
        Public Shared Sub gWsPost(v As CWsAsWebSessMsg)
            Dim vInfo = v.m_vXmlElementInfo
            Dim vXmlNodeBody = v.m_vXmlElement.SelectSingleNode("a:body", v.m_vXmlNamespaceManager)
            Dim vCMsg As CMsg
            Dim vListCSubscr As List(Of CSubscr)

            SyncLock m_gObjectLock
                Dim vCNode = gfNode(vInfo.GetAttribute("urn"), vInfo.GetAttribute("bMustExist") <> "1")
                If vCNode Is Nothing Then Throw New Exception("node not found " & vInfo.GetAttribute("urn"))
                vCMsg = New CMsg(vCNode, If(vXmlNodeBody Is Nothing, "", vXmlNodeBody.InnerText),
                                 vInfo.GetAttribute("tags"), vInfo.GetAttribute("audience"), vInfo.GetAttribute("bBubble") <> "0")
                vCMsg.m_bRcvOnce = vInfo.GetAttribute("bRcvOnce") = "1"
                vCMsg.m_strSender = vInfo.GetAttribute("sender")
                vListCSubscr = vCMsg.getListCSubscr()
            End SyncLock

            v.m_vStringBuilderResParam.AppendFormat("<info guid=""{0}"" sn=""{1}"" nPush=""{2}""/>",
                vCMsg.m_strGuid, vCMsg.m_dwSn, gfDeliver(vCMsg, vListCSubscr))
        End Sub

        ''' <summary>
        ''' info: guid of the message, guidSubscr. Writes the message as read does; the bus sends
        ''' this answer to a subscribed session.
        ''' </summary>
        Public Shared Sub gWsPush(v As CWsAsWebSessMsg)
            Dim strGuid = v.m_vXmlElementInfo.GetAttribute("guid")
            SyncLock m_gObjectLock
                Dim vCMsg = gfMsgCheck(strGuid)
                vCMsg.read(v, v.m_vXmlElementInfo.GetAttribute("guidSubscr"))
            End SyncLock
        End Sub

        ''' <summary>
        ''' info: urn, sn (optional). Reads the first message of the node, or the first one posted
        ''' after the message sn; answers nothing when there is none.
        ''' </summary>
        Public Shared Sub gWsReadNext(v As CWsAsWebSessMsg)
            Dim strSn = v.m_vXmlElementInfo.GetAttribute("sn")
            SyncLock m_gObjectLock
                Dim vCMsg = gfNodeCheck(v.m_vXmlElementInfo.GetAttribute("urn")).m_vListCMsg.Find(
                    Function(x) strSn = "" OrElse x.m_dwSn > CUInt(strSn))
                If vCMsg IsNot Nothing Then vCMsg.read(v, "")
            End SyncLock
        End Sub

        ''' <summary>
        ''' info: urn, who, filterTag, bBubbledMsg (default 1); the request's goblVers is kept.
        ''' Answers guidUrn, the subscription.
        ''' </summary>
        Public Shared Sub gWsSubscribeOn(v As CWsAsWebSessMsg)
            Dim vSession As Object = Nothing
            If v.m_vdgfCreateObject IsNot Nothing Then vSession = v.m_vdgfCreateObject("CWebSocketSession")
            Dim vCSubscr = gfSubscribeOn(v.m_vXmlElementInfo.GetAttribute("urn"), vSession, Nothing, Nothing, Nothing,
                                         v.m_vXmlElementInfo, v.m_iGoblinsVers)
            v.m_vStringBuilderResParam.AppendFormat("<info guidUrn=""{0}""/>", vCSubscr.guidUrn)
        End Sub

        ''' <summary>
        ''' From a request (info: guidUrn), or in-process with v Nothing and the subscription's guid,
        ''' which may be gone already.
        ''' </summary>
        Public Shared Sub gWsSubscribeOff(v As CWsAsWebSessMsg, strGuid As String)
            Dim vCSubscr As CSubscr = Nothing
            If v IsNot Nothing Then strGuid = v.m_vXmlElementInfo.GetAttribute("guidUrn")
            SyncLock m_gObjectLock
                If m_gvDictCSubscr.TryGetValue(strGuid, vCSubscr) Then
                    gSubscrDrop(vCSubscr, Nothing)
                ElseIf v IsNot Nothing Then
                    Throw New Exception("subscription not found " & strGuid)
                End If
            End SyncLock
            If v IsNot Nothing Then v.m_vStringBuilderResParam.AppendFormat("<info guidUrn=""{0}""/>", SecurityElement.Escape(strGuid))
        End Sub

#End Region

    End Class

End Namespace
