' Holds one published message attached to a node, which CNode tracks both in a per-node list and
' in a global list. The constructor gives the message the next wrapping serial number and
' registers it in both lists. getListCSubscr walks from the message's node up through its parents
' to collect matching subscribers. read writes the message into a session reply and, for
' receive-once messages, first removes it from both lists.
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security

Imports Mitetia.Logging

Namespace msg


    Public Class CMsg

        Friend m_bBubble As Boolean
        Friend m_bRcvOnce As Boolean
        Friend m_dwSn As UInt32
        ''' <summary>
        ''' Formatting to whole seconds and parsing back drops the fraction. For example,
        ''' 10:15:30.742 becomes 10:15:30, matching the precision that read writes.
        ''' </summary>
        Friend m_dt As DateTime = DateTime.Parse(String.Format("{0:yyyy-MM-ddTHH:mm:ss}", DateTime.Now))
        Friend m_strGuid As String = Guid.NewGuid.ToString
        Friend m_strBody As String
        Friend m_strTags As String
        Friend m_strAudience As String
        Friend m_strSender As String
        Friend m_vCNode As CNode

        ''' <summary>
        ''' Next serial number to hand out. It is read and advanced only through gSnNext.
        ''' </summary>
        Friend Shared m_gdwSn As UInt32 = 0


        Public Sub New(
            ByVal vCNode As CNode,
            ByVal strBody As String,
            ByVal strTags As String,
            ByVal strAudience As String,
            ByVal bBubble As Boolean
        )

            m_bBubble = bBubble
            m_dwSn = gSnNext()
            m_strBody = strBody
            m_strTags = strTags
            m_strAudience = strAudience
            m_vCNode = vCNode

            vCNode.m_vListCMsg.Add(Me)

            CNode.m_gvListCMsgAll.Add(Me)

        End Sub


        Public Function getListCSubscr() _
        As List(Of CSubscr)

            Dim vListCSubscr As New List(Of CSubscr)

            Dim bNodeIsParent = False
            Dim vCNode_i = m_vCNode
            While vCNode_i IsNot Nothing

                ' The message's own node is always scanned. Parent nodes are scanned only for
                ' bubbling messages, and there only subscribers with m_bBubbledMsg set are taken.
                If bNodeIsParent And Not m_bBubble Then Exit While

                For Each vCSubscr In vCNode_i.m_vListCSubscriber

                    If bNodeIsParent And Not vCSubscr.m_bBubbledMsg Then
                    Else
                        ' Both tests are substring tests. Filter "news" matches tags "news;sport",
                        ' and audience "alice,bob" admits a subscriber whose m_strWho is "bob". An
                        ' empty filter or empty audience admits every subscriber.
                        If vCSubscr.m_strFilter <> "" Then
                            If m_strTags.IndexOf(vCSubscr.m_strFilter) < 0 Then Continue For
                        End If
                        If m_strAudience <> "" Then
                            If m_strAudience.IndexOf(vCSubscr.m_strWho) < 0 Then Continue For
                        End If

                        vListCSubscr.Add(vCSubscr)

                    End If

                Next

                vCNode_i = vCNode_i.m_vCNodeParent
                bNodeIsParent = True

            End While

            Return vListCSubscr

        End Function


        Public Shared Function gSnNext() As UInt32

            Dim dwSn As UInt32 = m_gdwSn
            ' Returns the current value, then advances it. The explicit wrap avoids the overflow
            ' exception that VB's checked arithmetic would raise, so after 4294967295 the next
            ' serial is 0.
            m_gdwSn = If(
                m_gdwSn = UInt32.MaxValue,
                0,
                m_gdwSn + 1
            )

            Return dwSn

        End Function


        Public Sub read(ByVal vCWsAsWebSessMsg As CWsAsWebSessMsg, ByVal strPushId As String)

            ' Removal happens before writing, so the message is still written out this one time
            ' but is no longer found by later scans of either list.
            If m_bRcvOnce Then
                'remove the message
                CNode.m_gvListCMsgAll.Remove(Me)
                m_vCNode.m_vListCMsg.Remove(Me)
            End If

            If (vCWsAsWebSessMsg.m_strFunc = "fPush") And (strPushId <> "") Then

                strPushId = String.Format("guidSubscr=""{0}"" ", SecurityElement.Escape(strPushId))
            End If

            vCWsAsWebSessMsg.m_vStringBuilderResParam.AppendFormat(
                "<info {0}guid=""{1}"" dt=""{2:yyyy-MM-ddTHH:mm:ss}"" sn=""{3}"" sender=""{4}"" audience=""{5}"" tags=""{6}"" bBubble=""{7}"" bRcvOnce=""{8}""/>",
                strPushId, m_strGuid, m_dt, m_dwSn,
                SecurityElement.Escape(m_strSender),
                SecurityElement.Escape(m_strAudience),
                SecurityElement.Escape(m_strTags),
                If(m_bBubble, 1, 0), If(m_bRcvOnce, 1, 0)
            )

            vCWsAsWebSessMsg.m_vStringBuilderResParam.AppendFormat(
                "<node urn=""{0}"" ttl=""{1}""/>",
                SecurityElement.Escape(m_vCNode.m_strUrn), m_vCNode.m_iTtlSec
            )

            ' Any "]]>" in the body is split across two CDATA sections so the body cannot end the
            ' section early. For example, a]]>b becomes a]]]]><![CDATA[>b. A Nothing body is
            ' written as empty.
            vCWsAsWebSessMsg.m_vStringBuilderResParam.AppendFormat(
                "<body><![CDATA[{0}]]></body>",
                If(m_strBody, "").Replace("]]>", "]]]]><![CDATA[>")
            )
        End Sub


    End Class

End Namespace
