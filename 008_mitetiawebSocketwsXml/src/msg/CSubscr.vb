Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Logging

Namespace msg

    ''' <summary>
    ''' A subscription to a node of the message bus: a session, to which each message is pushed as
    ''' an fPush answer, or an in-process callback with its TaskCompletionSource and an optional
    ''' filter function. m_strFilter matches the message's tags, m_strWho its audience, and
    ''' m_bBubbledMsg takes the messages that bubble up from the nodes below (CMsg.getListCSubscr).
    ''' </summary>
    Public Class CSubscr

        Private Const STR_PUSH As String =
            "<?xml version=""1.0"" encoding=""utf-8"" ?>" &
            "<req xmlns=""http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/msg"" version=""0.1"" id=""{0}"" func=""fPush"">" &
            "<header host=""awskiEngine""/><param><info guid=""{1}"" guidSubscr=""{2}""/></param></req>"

        Friend guidUrn As String = Guid.NewGuid.ToString
        Friend m_vCNode As CNode
        Friend m_vCWebSocketSession As CWebSocketSession
        Friend m_vdgCallback As Action(Of CMsg, TaskCompletionSource(Of String), Exception)
        Friend m_vTaskCompletionSource As TaskCompletionSource(Of String)
        Friend m_vdgFilter As Func(Of CMsg, Boolean)
        Friend m_bBubbledMsg As Boolean = True
        Friend m_strFilter As String = ""
        Friend m_strWho As String = ""
        Friend m_iGoblinsVers As Integer

        ''' <summary>
        ''' False when the subscriber did not take the message: its filter function refused it, the
        ''' message is gone (a receive-once message already read), or the push failed.
        ''' </summary>
        Friend Function fPush(vCMsg As CMsg) As Boolean
            Try
                If m_vdgCallback IsNot Nothing Then
                    If m_vdgFilter IsNot Nothing AndAlso Not m_vdgFilter(vCMsg) Then Return False
                    SyncLock CNode.m_gObjectLock
                        If Not CNode.m_gvListCMsgAll.Contains(vCMsg) Then Return False
                        If vCMsg.m_bRcvOnce Then CNode.gMsgRemove(vCMsg)
                    End SyncLock
                    m_vdgCallback(vCMsg, m_vTaskCompletionSource, Nothing)
                    Return True
                End If

                Dim vCWsSrv As New CWsSrv
                Dim strRes = vCWsSrv.Exchange(String.Format(STR_PUSH, vCMsg.m_dwSn, vCMsg.m_strGuid, guidUrn),
                                              "websocket", AddressOf m_vCWebSocketSession.dgfCreateObject)
                If vCWsSrv.m_vArrayListCError.Count > 0 Then Return False
                m_vCWebSocketSession.SendResponse(strRes)
                Return True
            Catch ex As Exception
                bfLogging.Write("CSubscr::fPush", "{e}", CMisc.gEx2Str(ex, 0))
                Return False
            End Try
        End Function

    End Class

End Namespace
