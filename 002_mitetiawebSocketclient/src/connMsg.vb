Imports System.Runtime.InteropServices

''' <summary>
''' 'connMsg' is the facade class of the mitetia pi2 company/client webSocket communication package.
''' The sessMsg namespace xml-methods permit:
'''    - to post messages into an urn.
'''    - to create, dump and subscribe to element trees identified by an urn.
''' This class handles also the Occured and Thrown! Errors. 
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("mitetiaAwski.connMsg")> _
<Guid("79469CC6-F510-4967-9E5A-2162D066D7EF")> _
<ComSourceInterfaces(GetType(IConnMsgEvents))> _
Public Class connMsg
Implements IConnMsg

    ''' <summary>
    ''' Session owned by this facade; it raises push through this object.
    ''' </summary>
    Private m_vCConnSessMsg As CConnSessMsg

    Sub New()
        ' Me is passed so pushed messages come back as this object's push event.
        m_vCConnSessMsg = New CConnSessMsg(Me)
    End Sub

    ' <summary>
    ' the 'push' event is the asynchronously received message of a subscription.
    ' </summary>
    ' <param name="str">The raised event string arrived.</param>
    Public Event push(ByVal str As String)

    ' raiseEvent 'push neeeds.  Not coded into a interface 'IConnMsg' paradigm
    Public Sub raiseEventPush(ByVal str As String)
        RaiseEvent push(str)
    End Sub


    ''' <summary>
    ''' Get an element tree content/properties identified by its urn identifier.
    ''' </summary>
    ''' <param name="strUrn">Element root tree urn identifier.</param>
    ''' <returns>The response of the engine.</returns>
    ''' <remarks></remarks>
    Public Function wsDump(ByVal strUrn As String) As String Implements IConnMsg.wsDump
        ' Tags the begin and end log lines of this call.
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try
            m_vCConnSessMsg.logOk("connMsg::wsDump", String.Format("B task guid={0} strUrn={1}", _
                                                                    strGuid, strUrn))

            wsDump = m_vCConnSessMsg.wsDump(strUrn)

            m_vCConnSessMsg.logOk("connMsg::wsDump", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception

            ' unwrap main throw exception sicne pi2 toolkit
            While TypeOf ex Is AggregateException
                ' Peel every AggregateException layer so the caller gets the inner message.
                ex = ex.InnerException
            End While

            ' throw the good exception
            Throw New CException(-2146232832, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Create an element tree node identified by its urn.
    ''' </summary>
    ''' <param name="strUrn">Urn-path of the node</param>
    ''' <returns>The response of the engine.</returns>
    ''' <remarks></remarks>
    Public Function wsNodeCreate(ByVal strUrn As String) As String Implements IConnMsg.wsNodeCreate
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try
            m_vCConnSessMsg.logOk("connMsg::wsNodeCreate", String.Format("B task guid={0} strUrn={1}", _
                                                                    strGuid, strUrn))

            wsNodeCreate = m_vCConnSessMsg.wsNodeCreate(strUrn)

            m_vCConnSessMsg.logOk("connMsg::wsNodeCreate", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception

            ' unwrap main throw exception sicne pi2 toolkit
            While TypeOf ex Is AggregateException
                ex = ex.InnerException
            End While

            ' throw the good exception
            Throw New CException(-2146232832, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The sessMsg::fPost function posts a 'msg' into an 'urn' msg space.
    ''' </summary>
    ''' <param name="strUrn">Element Urn(path) to post to.</param>
    ''' <param name="strQuery">The body content of the message</param>
    ''' <returns>The GUID of the posted message</returns>
    ''' <remarks></remarks>
    Public Function wsPost(ByVal strUrn As String, ByVal strQuery As String) As String Implements IConnMsg.wsPost
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try
            m_vCConnSessMsg.logOk("connMsg::wsPost", String.Format("B task guid={0} strUrn={1}", _
                                                                    strGuid, strUrn))

            ' The result is the posted message's guid, not the raw engine response.
            wsPost = m_vCConnSessMsg.wsPost(strUrn, strQuery)

            m_vCConnSessMsg.logOk("connMsg::wsPost", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception

            ' unwrap main throw exception sicne pi2 toolkit
            While TypeOf ex Is AggregateException
                ex = ex.InnerException
            End While

            ' throw the good exception
            Throw New CException(-2146232832, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Unsubscribe a push subscription.
    '''</summary>
    ''' <param name="strUrn">{guidUrn} subscription handler</param>
    ''' <returns>The response of the engine.</returns>
    ''' <remarks></remarks>
    Public Function wsSubscribeOff(ByVal strUrn As String) As String Implements IConnMsg.wsSubscribeOff
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try
            m_vCConnSessMsg.logOk("connMsg::wsSubscribeOff", String.Format("B task guid={0} strUrn={1}", _
                                                                    strGuid, strUrn))

            ' strUrn here is the guidUrn that wsSubscribeOn returned.
            wsSubscribeOff = m_vCConnSessMsg.wsSubscribeOff(strUrn)

            m_vCConnSessMsg.logOk("connMsg::wsSubscribeOff", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception

            ' unwrap main throw exception sicne pi2 toolkit
            While TypeOf ex Is AggregateException
                ex = ex.InnerException
            End While

            ' throw the good exception
            Throw New CException(-2146232832, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Subscribe on an element tree with the 'sessMsg' xml namespace 'fSubscribeOn' function.
    ''' The messages are pushed asynchronously with the 'push' event.
    ''' </summary>
    ''' <param name="strUrn">The root element urn to subscribe.</param>
    ''' <returns>The guid that identifies the subscription handler.</returns>
    ''' <remarks></remarks>
    Public Function wsSubscribeOn(ByVal strUrn As String) As String Implements IConnMsg.wsSubscribeOn
        Dim strGuid As String = Guid.NewGuid().ToString()

        Try
            m_vCConnSessMsg.logOk("connMsg::wsSubscribeOn", String.Format("B task guid={0} strUrn={1}", _
                                                                    strGuid, strUrn))

            ' Returns the guidUrn that wsSubscribeOff later needs.
            wsSubscribeOn = m_vCConnSessMsg.wsSubscribeOn(strUrn)

            m_vCConnSessMsg.logOk("connMsg::wsSubscribeOn", String.Format("E task guid={0}", _
                                                                         strGuid))

        Catch ex As Exception

            ' unwrap main throw exception sicne pi2 toolkit
            While TypeOf ex Is AggregateException
                ex = ex.InnerException
            End While

            ' throw the good exception
            Throw New CException(-2146232832, ex.Message)
        End Try

    End Function
End Class

''' <summary>
''' Session for the sessMsg namespace; every urn is escaped before it goes into an attribute.
''' </summary>
Friend Class CConnSessMsg
    Inherits CConnSess

    Private m_vconnMsg As connMsg

    ' -------------------------------------------------------------------------------
    ' sessMsg constructor
    Public Sub New(vconnMsg As connMsg)
        MyBase.New("sessMsg")
        m_vconnMsg = vconnMsg
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/local/asweb/sess/msg"
    End Sub

    ' -------------------------------------------------------------------------------
    ' handle a (pi2) 'push' event
    Public Overrides Function fPush(ByVal str As String) As Boolean

        If m_vXmlElementRes.GetAttribute("func") <> "fPush" Then
            Return False
        End If

        ' The whole response string is raised as it is, with no body unwrapping.
        m_vconnMsg.raiseEventPush(str)
        fPush = True

    End Function    ' fPush

    Public Function subscrGet(ByVal strUrn As String) As Integer
        wsDump(strUrn)
        ' Dump first, then read the count from subscr/@n; a missing node throws
        ' NullReferenceException, and a non-numeric value throws InvalidCastException from CInt.
        Return CInt(m_vXmlElementRes.SelectSingleNode("//a:subscr/@n", m_vXmlNamespaceManager).Value)
    End Function

    Public Function wsDump(ByVal strUrn As String) As String
        ' Escape turns < > & " ' into entities, so the urn cannot break the attribute.
        Dim strReq As String = xmlQuery(m_strNs, "fDump", String.Format("<info urn=""{0}""/>", System.Security.SecurityElement.Escape(strUrn)))
        Return Task.Run(Function() fReq(strReq)).Result
    End Function

    Public Function wsNodeCreate(ByVal strUrn As String) As String
        Dim strReq As String = xmlQuery(m_strNs, "fNodeCreate", String.Format("<info urn=""{0}""/>", System.Security.SecurityElement.Escape(strUrn)))
        Return Task.Run(Function() fReq(strReq)).Result
    End Function

    Public Function wsPost(ByVal strUrn As String, ByVal strQuery As String) As String
        ' Only the urn is escaped; strQuery goes into CDATA as it is and must not contain "]]>".
        Dim strReq As String = xmlQuery(m_strNs, "fPost", String.Format("<info urn=""{0}"" bRcvOnce=""1"" sender=""me""/><body><![CDATA[{1}]]></body>", System.Security.SecurityElement.Escape(strUrn), strQuery))
        Dim strRes As String = Task.Run(Function() fReq(strReq)).Result
        ' The response string of fReq is replaced by info/@guid; a missing guid throws
        ' NullReferenceException.
        strRes = m_vXmlElementRes.SelectSingleNode("a:info/@guid", m_vXmlNamespaceManager).Value
        Return strRes
    End Function

    Public Function wsSubscribeOff(ByVal strUrn As String) As String
        Dim strReq As String = xmlQuery(m_strNs, "fSubscribeOff", String.Format("<info guidUrn=""{0}""/>", System.Security.SecurityElement.Escape(strUrn)))
        Return Task.Run(Function() fReq(strReq)).Result
    End Function

    Public Function wsSubscribeOn(ByVal strUrn As String) As String
        Dim strReq As String = xmlQuery(m_strNs, "fSubscribeOn", String.Format("<info urn=""{0}"" who=""me""/>", System.Security.SecurityElement.Escape(strUrn)))
        Dim strRes As String = Task.Run(Function() fReq(strReq)).Result
        ' A missing guidUrn throws NullReferenceException.
        strRes = m_vXmlElementRes.SelectSingleNode("a:info/@guidUrn", m_vXmlNamespaceManager).Value
        Return strRes
    End Function

End Class
