Imports System.Runtime.InteropServices

''' <summary>
''' 'connMsgCloud' is the facade class of the mitetia pi2 company/client webSocket communication package.
''' It exchanges the "cloud-global" msg namespace xml commands with the engine and raises its 'push' events.
''' This class handles also the Occured and Thrown! Errors. 
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("mitetiaAwski.connMsgCloud")> _
<Guid("B8870F6D-C861-48A0-B24C-5FA64019E052")> _
<ComSourceInterfaces(GetType(IConnMsgCloudEvents))> _
Public Class connMsgCloud
Implements IConnMsgCloud

    ''' <summary>
    ''' This object's own connection; exchange does not use the connGen pool.
    ''' </summary>
    Private m_vCConnGlobMsgCloud As CConnGlobMsgCloud

    Sub New()
        m_vCConnGlobMsgCloud = New CConnGlobMsgCloud(Me)
        m_iTo = 30000
    End Sub

    ' <summary>
    ' the 'push' event is the asynchronously received message of the engine.
    ' </summary>
    ' <param name="str">The raised event string arrived.</param>
    Public Event push(ByVal str As String)

    ''' <summary>
    ''' Exchange the 'strIn' string with the engine and wait for the response.
    ''' </summary>
    Public Function exchange(ByVal strIn As String) As String Implements IConnMsgCloud.exchange

        Dim strGuid As String = Guid.NewGuid().ToString()

        Try

            m_vCConnGlobMsgCloud.logOk("connMsgCloud::exchange", String.Format("B task guid={0} In=[{1}]", _
                                                                               strGuid, strIn))

            ' Result blocks until fReq ends; its failures arrive wrapped in AggregateException.
            exchange = Task.Run(Function() m_vCConnGlobMsgCloud.fReq(strIn)).Result

            m_vCConnGlobMsgCloud.logOk("connMsgCloud::exchange", String.Format("E task guid={0} In=[{1}]", _
                                                                               strGuid, strIn))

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
    ''' The tcp/ip port number of the Mitetia Pi2 server to connect actual or next 'exchange'.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property iPort As Int32 Implements IConnMsgCloud.iPort
        Set(ByVal Value As Int32)
            ' Stored straight on the connection, which reads it at its next request.
            m_vCConnGlobMsgCloud.m_iTcp = Value
        End Set
        Get
            iPort = m_vCConnGlobMsgCloud.m_iTcp
        End Get
    End Property

    ''' <summary>
    ''' The 'exchange' timeout in millisecond.
    ''' </summary>
    ''' <value>In milli-second.</value>
    ''' <returns>The 'exchange' timeout used by the next 'exchange' call.</returns>
    ''' <remarks></remarks>
    Private m_iTcp As Int32
    Private m_iTo As Integer
    Public Property iTo As Integer Implements IConnMsgCloud.iTo
        Set(ByVal Value As Integer)
            ' Stored straight on the connection, like iPort.
            m_vCConnGlobMsgCloud.m_iTo = Value
        End Set
        Get
            iTo = m_vCConnGlobMsgCloud.m_iTo
        End Get
    End Property

    ' raiseEvent 'push neeeds.  Not coded into a interface 'IConnMsgCloud' paradigm
    Public Sub raiseEventPush(ByVal str As String)
        RaiseEvent push(str)
    End Sub

    ''' <summary>
    ''' The host; always returns an empty string and ignores the set value.
    ''' </summary>
    Public Property strHost As String Implements IConnMsgCloud.strHost
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property
End Class

''' <summary>
''' Connection for the cloud global msg namespace; it sends push messages back to its facade.
''' </summary>
Class CConnGlobMsgCloud
    Inherits CConnGlob

    Private m_vconnMsgCloud As connMsgCloud

    ' -------------------------------------------------------------------------------
    ' connGlob constructor
    Public Sub New(vconnMsgCloud As connMsgCloud)
        MyBase.New("connMsgCloud")
        m_vconnMsgCloud = vconnMsgCloud
        m_strNs = "http://www.mitetia.com/pki/identity/pi2/cloud/global/msg"
    End Sub

    ' -------------------------------------------------------------------------------
    ' handle a (pi2) 'push' event
    Public Overrides Function fPush(ByVal str As String) As Boolean

        ' Other funcs return False so the message is not handled as a push.
        If m_vXmlElementRes.GetAttribute("func") <> "fPush" Then
            Return False
        End If

        ' The whole response string is raised as it is.
        m_vconnMsgCloud.raiseEventPush(str)
        fPush = True

    End Function    ' fPush

End Class
