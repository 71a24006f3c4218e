' Serves as the IAsyncResult for an asynchronous request. Start queues Process on the thread pool.
' Process runs the subclass's ProcessRequest under the request's HttpContext, records any
' exception, marks the result complete and invokes the ASP.NET callback. AsyncState returns the
' object passed to the constructor. CompletedSynchronously is always false, since the work runs on
' a pool thread.
Imports System.Web
Imports System.Threading

Friend MustInherit Class CAsyncResultHttpHandler
    Implements IAsyncResult

    Friend m_bCompleted As Boolean
    Friend m_vObject As [Object]
    Friend m_vAsyncCallback As AsyncCallback
    Friend m_vHttpContext As HttpContext
    Friend m_vException As Exception

    Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
        Get
            Return m_vObject
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements System.IAsyncResult.AsyncWaitHandle
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
        Get
            Return m_bCompleted
        End Get
    End Property

    Public Sub Process(ByVal vObject As [Object])
        ' A pool thread has no current request context, so the stored one is set for any code
        ' inside ProcessRequest that reads HttpContext.Current.
        HttpContext.Current = m_vHttpContext
        ' An exception of ProcessRequest is kept for EndProcessRequest, which throws it on the
        ' request's side; the callback runs all the same.
        Try
            Me.ProcessRequest()
        Catch ex As Exception
            m_vException = ex
        End Try
        ' Set before the callback so IsCompleted is already true when ASP.NET ends the
        ' request.
        m_bCompleted = True
        Me.m_vAsyncCallback(Me)
    End Sub

    Public Sub Start()
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Process), Nothing)
    End Sub

    Public Sub New(ByVal vHttpContext As HttpContext, ByVal vAsyncCallback As AsyncCallback, ByVal vObject As [Object])
        m_vHttpContext = vHttpContext
        m_vAsyncCallback = vAsyncCallback
        m_vObject = vObject
    End Sub

    ''' <summary>
    ''' Does the request's work on the pool thread; an exception that leaves it is kept in
    ''' m_vException.
    ''' </summary>
    Public MustOverride Sub ProcessRequest()

End Class
