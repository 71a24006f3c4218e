Imports System.Runtime.InteropServices

''' <summary>
''' 'connGen' is the facade class of the mitetia pi2 company/client webSocket communication package.
''' This class permits to exchange xml-methods with the engine through a pool of connections.
''' A command-result exchange is made with a synchrone request/response protocol. The result is returned by the 'exchange' method.
''' This class handles also the Occured and Thrown! Errors. 
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("mitetiaAwski.connGen")> _
<Guid("FB43077F-EB58-4A2F-A414-F5791BF1CC0E")> _
Public Class connGen
Implements IConnGen

    ''' <summary>
    ''' Port of the engine; copied onto the chosen pool connection by each exchange.
    ''' </summary>
    Private m_iTcp As Int32
    ''' <summary>
    ''' Timeout in ms; copied onto the chosen pool connection by each exchange.
    ''' </summary>
    Private m_iTo As Int32


    ' constructor
    Sub New()
        CConn.gInit("gen")
        ' Default exchange timeout of 30000 ms, until iTo is set.
        m_iTo = 30000
    End Sub


    ''' <summary>
    ''' Exchange the 'strIn' tcp/ip string with a Mitetia Pi2 engine and wait for the response.
    ''' This call may throw an exception.
    ''' This method is multi-thread and exchanges multiple requests at the same time on different connections of the pool.
    ''' </summary>
    ''' <param name="strIn">The tcp/ip string to send, request, to the Mitetia Pi2 server.</param>
    ''' <returns>The return response string. The method will block the caller thread until the mitetia pi2 server returns the response result. </returns>
    ''' <remarks></remarks>
    Public Function exchange(ByVal strIn As String) As String Implements IConnGen.exchange

        ' Tells the Finally block whether this call has passed the semaphore wait and so must
        ' release it.
        Dim bSemaphoreWaitDone As Boolean

        Dim str As String = ""

        Dim vCConnGlob As CConnGlob = Nothing
        ' Tags the begin and end log lines of this call so concurrent exchanges can be told apart.
        Dim strGuid As String = Guid.NewGuid().ToString()
        Dim vCConnGlobPool As CConnGlob

        Try

            CConn.m_gvCLoggingEnvironment.WriteFmt("connGen::exchange", "", "B guid={0} In=[{1}]", strGuid, strIn)

            ' avoid to many requestResponse methods bebings exchanged in "sae time" (-> not anymore a multitask toolkit -> poll of socket)
            ' Set when the wait got a slot, so every path out of the Try releases the semaphore
            ' for this call, and only then; no slot within 30 s is an error.
            bSemaphoreWaitDone = CConn.m_gvSemaphore.WaitOne(30000)
            If Not bSemaphoreWaitDone Then
                Throw New Exception("unable to find a free connection from the pool")
            End If

            ' find a free connexion form the pool
            CConn.m_gvCLoggingEnvironment.WriteFmt("connGen::exchange", "", "B Find guid={0} In=[{1}]", strGuid, strIn)
            ' The semaphore object doubles as the lock over the pool scan and the busy flags; the
            ' Finally block takes the same lock to clear the flag.
            SyncLock CConn.m_gvSemaphore

                ' take the first tcp fit, or a free, or whatever is first connexion busy.
                vCConnGlob = Nothing
                ' Selection order: a connected connection on the same port wins at once; otherwise
                ' the first new or START connection; otherwise the first connected one on another
                ' port. Busy connections and other states are skipped.
                For i As Integer = 0 To CConn.m_gaCConnGlob.Count - 1

                    ' get a unsed connexion
                    vCConnGlobPool = CConn.m_gaCConnGlob(i)
                    If vCConnGlobPool Is Nothing Then
                        ' alloc a new connexion
                        vCConnGlobPool = New CConnGlob("connGen")
                        ' Every empty slot met before the loop ends is filled, so one scan can
                        ' grow the pool by several connections.
                        CConn.m_gaCConnGlob(i) = vCConnGlobPool

                        ' select the first unconnected, not the first connected
                        If vCConnGlob Is Nothing OrElse vCConnGlob.m_vE_STATE = CConn.E_STATE.CONNECTED Then
                            vCConnGlob = vCConnGlobPool
                        End If
                    ElseIf vCConnGlobPool.m_bPoolBusy Then

                    ElseIf vCConnGlobPool.m_vE_STATE = CConn.E_STATE.START Then
                        ' select the first unconnected, not the first connected
                        If vCConnGlob Is Nothing OrElse vCConnGlob.m_vE_STATE = CConn.E_STATE.CONNECTED Then
                            vCConnGlob = vCConnGlobPool
                        End If
                    ElseIf vCConnGlobPool.m_vE_STATE = CConn.E_STATE.CONNECTED Then

                        ' a connexion to reuse in priority
                        If vCConnGlobPool.m_iTcp = Me.m_iTcp Then
                            vCConnGlob = vCConnGlobPool
                            Exit For
                        End If

                        ' memorize the first connexion to one in worst case
                        If vCConnGlob Is Nothing Then
                            vCConnGlob = vCConnGlobPool
                        End If
                    Else
                        ' skip the others states
                    End If
                Next

                ' Every slot busy or in a skipped state; the Catch turns this into a CException.
                If vCConnGlob Is Nothing Then
                    Throw New Exception("unable to find a free connection from the pool")
                End If

                ' Reserved inside the lock, so no other thread can pick this connection before it
                ' is released.
                vCConnGlob.m_bPoolBusy = True

            End SyncLock

            ' A connected connection left with another port or timeout is closed silently before the
            ' new settings are put on it, so the next request connects to the port asked for.
            If vCConnGlob.m_vE_STATE = CConn.E_STATE.CONNECTED AndAlso (Not (vCConnGlob.m_iTcp = m_iTcp) _
                 Or Not (vCConnGlob.m_iTo = m_iTo)) Then
                vCConnGlob.closeSilent()
            End If

            vCConnGlob.m_iTcp = m_iTcp
            vCConnGlob.m_iTo = m_iTo

            vCConnGlob.logOk("connGen::exchange", String.Format("B task guid={0} In=[{1}]", _
                                                        strGuid, strIn))

            ' Result blocks the caller until fReq ends; its failures arrive wrapped in
            ' AggregateException.
            str = Task.Run(Function() vCConnGlob.fReq(strIn)).Result

            vCConnGlob.logOk("connGen::exchange", String.Format("E task guid={0} out=[{1}]", _
                                                    strGuid, str))

            CConn.m_gvCLoggingEnvironment.WriteFmt("connGen::exchange", "", "E guid={0} out=[{1}]", strGuid, str)


        Catch ex As Exception

            ' unwrap main throw exception sicne pi2 toolkit
            While TypeOf ex Is AggregateException
                ' Peel every AggregateException layer so the caller gets the inner message.
                ex = ex.InnerException
            End While

            ' throw the good exception
            Throw New CException(-2146232832, ex.Message)
        Finally

            If Not (vCConnGlob Is Nothing) Then
                ' Cleared under the pool lock, so a scan never reads the flag while it changes.
                SyncLock CConn.m_gvSemaphore
                    vCConnGlob.m_bPoolBusy = False
                End SyncLock
            End If

            ' Release only a wait that was actually done, after the connection is free again, so
            ' the caller it lets in finds it.
            If bSemaphoreWaitDone Then
                CConn.m_gvSemaphore.Release()
            End If
        End Try

        ' Reached only on success; every failure leaves by the rethrow.
        Return str

    End Function

    ''' <summary>
    ''' The tcp/ip port number of the Mitetia Pi2 server to connect actual or next 'exchange'. It can be changed between two 'exchange'.
    ''' </summary>
    ''' <value>The tcp/ip port.</value>
    ''' <returns>The tcp/ip port used by the next 'exchange'</returns>
    ''' <remarks></remarks>
    Public Property iPort As Integer Implements IConnGen.iPort
        Set(ByVal Value As Integer)
            ' Takes effect at the next exchange, which picks and configures its connection with
            ' it.
            m_iTcp = Value
        End Set
        Get
            iPort = m_iTcp
        End Get
    End Property

    ''' <summary>
    ''' The 'exchange' timeout in millisecond.
    ''' 
    ''' The default value is 30000 ms.
    ''' </summary>
    ''' <value>In milli-second.</value>
    ''' <returns>The 'exchange' timeout used by the next 'exchange' call.</returns>
    ''' <remarks></remarks>
    Public Property iTo As Integer Implements IConnGen.iTo
        Set(ByVal Value As Integer)
            ' Takes effect at the next exchange, like iPort.
            m_iTo = Value
        End Set
        Get
            iTo = m_iTo
        End Get
    End Property

    ''' <summary>
    ''' The tcp/ip port mapped to a Mitetia Pi2 node name.
    ''' With '*' all the mappings are returned in one string, written 'name$port' and separated by '$$'.
    ''' </summary>
    ''' <returns>The mapping value of the requested node, an empty string if the node is unknown.</returns>
    Public ReadOnly Property np(ByVal str As String) As String
        Get

            Dim strRes As String = ""

            ' Any key other than "*" is a single lookup.
            If str <> "*" Then

                ' serach a mapping value
                strRes = CType(CConn.m_gHashtableNp2Tcp(str), String)
                ' An unknown node gives Nothing, returned as an empty string.
                If strRes Is Nothing Then strRes = ""

            Else
                ' With entries a->1 and b->2 the result is "a$1$$b$2"; the order is the table's
                ' enumeration order, and an empty table gives "".
                Dim de As IDictionaryEnumerator = CConn.m_gHashtableNp2Tcp.GetEnumerator()
                Dim de2 As DictionaryEntry
                While de.MoveNext()
                    de2 = CType(de.Current, DictionaryEntry)
                    ' The separator goes only between entries, never before the first.
                    If strRes <> "" Then
                        strRes &= "$$"
                    End If
                    strRes &= de2.Key & "$" & de2.Value
                End While
            End If

            np = strRes

        End Get
    End Property
End Class
