' Runs queued work items on pools of dedicated threads, each pool either single-threaded-apartment
' or multithreaded-apartment. gInit creates and starts one shared MTA pool of ten threads and one
' STA pool of one thread, gFind hands out the first non-exclusive pool or a new exclusive one, and
' gTerm stops and forgets them all. Each CThread runs process as its loop: it takes items from the
' pool queue or parks itself in the wait list, and queue either enqueues an item or hands it
' straight to a parked thread through that thread's event. Queue and wait-list changes happen
' under a lock on the pool.
Imports System.Threading
Imports Mitetia.Logging

Public Class CThreadPool

	Friend m_id As String
	Friend m_bSta As Boolean
	Friend m_bExclusive As Boolean
	Friend m_bRunning As Boolean
	Friend m_iMin As Integer
	Friend m_iMax As Integer
	Friend m_vQueueCWorkItem As New Queue(Of CWorkItem)
	Friend m_vListCThread As New List(Of CThread)
	Friend m_vListCThreadWait As New List(Of CThread)
	Friend m_vManualResetEventStop As New ManualResetEvent(False)
	Friend Shared m_gListCThreadPoolMta As New List(Of CThreadPool)
	Friend Shared m_gListCThreadPoolSta As New List(Of CThreadPool)

	Public Sub New(ByVal id As String, bSta As Boolean, bExclusive As Boolean, iMin As Integer, iMax As Integer)
		m_id = id
		m_bSta = bSta
		m_iMin = iMin
		m_iMax = iMax
		m_bRunning = False
		m_bExclusive = bExclusive
		bfLogging.WriteFmt("CThreadPool::New", "", " B {0}", Me)
		' Only the minimum count of threads is created here, and they run once start is called;
		' queue adds more up to m_iMax.
		For i As Integer = 0 To m_iMin - 1
			m_vListCThread.Add(New CThread(Me, bSta))
		Next
		bfLogging.WriteFmt("CThreadPool::New", "", " E {0}", Me)
	End Sub

	Public Shared Function gFind(ByVal bSta As Boolean, ByVal bExclusive As Boolean) As CThreadPool

        Dim vCThreadPool As CThreadPool
        Dim l As List(Of CThreadPool)

        l = If(bSta, m_gListCThreadPoolSta, m_gListCThreadPoolMta)

        ' An exclusive pool is a fresh one-thread pool that is registered but returned unstarted;
        ' the loop below skips it, so no later caller receives it.
        If bExclusive Then
            Dim id As String = String.Format("pool{0}_{1}", If(bSta, "Sta", "Mta"), Guid.NewGuid.ToString)
            vCThreadPool = New CThreadPool(id, bSta, True, 1, 1)
            l.Add(vCThreadPool)
            Return vCThreadPool
        End If

        For Each v As CThreadPool In l
            If v.m_bExclusive Then
                Continue For
            End If

            Return v
        Next

        Throw New Exception(String.Format("cannot find a {0} pool", If(bSta, "Sta", "Mta")))

	End Function

	Public Shared Sub gInit()

		bfLogging.WriteFmt("CThreadPool::gInit", "", "B {0}", Thread.CurrentThread.ManagedThreadId)

		m_gListCThreadPoolMta.Add(New CThreadPool("poolMta_0", False, False, 10, 10))
		m_gListCThreadPoolSta.Add(New CThreadPool("poolSta_0", True, False, 1, 1))

		For Each v As CThreadPool In m_gListCThreadPoolMta
			v.start()
		Next

		For Each v As CThreadPool In m_gListCThreadPoolSta
			v.start()
		Next

		bfLogging.Write("CThreadPool::gInit", "", "E")
	End Sub

	Public Shared Sub gTerm(bAbort As Boolean)

		bfLogging.WriteFmt("CThreadPool::gTerm", "", "B th={0} {1}", Thread.CurrentThread.ManagedThreadId, bAbort)

		For Each v As CThreadPool In m_gListCThreadPoolMta
			v.stop(bAbort)
		Next

		For Each v As CThreadPool In m_gListCThreadPoolSta
			v.stop(bAbort)
		Next

		m_gListCThreadPoolMta.Clear()
		m_gListCThreadPoolSta.Clear()

		bfLogging.WriteFmt("CThreadPool::gTerm", "", "E {0}", bAbort)

	End Sub

	''' <summary>
	''' Body of every worker thread; it returns only when the stop event is signalled while the
	''' thread is parked.
	''' </summary>
	Public Sub process(ByVal vCThread As CThread)

		vCThread.m_vE_STATUS = CThread.E_STATUS.RUNNING
		vCThread.m_dt = DateTime.Now
		bfLogging.WriteFmt("CThreadPool::process", "", "B {0}", vCThread)

		While True

			Dim vCWorkItem As CWorkItem

			SyncLock Me
				vCWorkItem = Nothing
				' Checking the queue and joining the wait list under one lock means an item
				' arriving afterwards finds this thread in the list and is handed to it.
				If m_vQueueCWorkItem.Count > 0 Then
					vCWorkItem = m_vQueueCWorkItem.Dequeue()
				Else
					m_vListCThreadWait.Add(vCThread)
					vCThread.m_vE_STATUS = CThread.E_STATUS.WAITING
					vCThread.m_dt = DateTime.Now
				End If
			End SyncLock

			If vCWorkItem IsNot Nothing Then
				vCThread.m_vCWorkItem = vCWorkItem
				vCWorkItem.process(vCThread)
				Continue While
			End If

			bfLogging.WriteFmt("CThreadPool::process", "", "wB {0}", vCThread)
			' Index 0 is the pool's stop event; index 1 is this thread's work event, which queue
			' sets after storing the item in m_vCWorkItem.
			Dim index As Integer = WaitHandle.WaitAny(New WaitHandle() {m_vManualResetEventStop, vCThread.m_vManualResetEventWork})
			vCThread.m_vE_STATUS = CThread.E_STATUS.RUNNING
			vCThread.m_dt = DateTime.Now
			If 0 = index Then
				SyncLock Me
					m_vListCThreadWait.Remove(vCThread)
				End SyncLock
			End If
			bfLogging.WriteFmt("CThreadPool::process", "", "wE {0}", vCThread)

			If 1 = index Then
				' The work event is manual-reset, so it has to be cleared before running, or the
				' next wait would return at once.
				vCThread.m_vManualResetEventWork.Reset()
				vCThread.m_vCWorkItem.process(vCThread)
				Continue While
			End If

			Exit While

		End While

		bfLogging.WriteFmt("CThreadPool::process", "", "E {0}", vCThread)
	End Sub

	''' <summary>
	''' The caller gets the item back at once, without waiting for it to run.
	''' </summary>
	Public Function queue(ByVal strDescr As String, ByVal vActionProcess As Action(Of Object), ByVal voContext As Object, ByVal vActionDone As Action(Of CWorkItem)) As CWorkItem

		Dim vCWorkItemRet As CWorkItem

		vCWorkItemRet = New CWorkItem(strDescr, vActionProcess, voContext, vActionDone)
		vCWorkItemRet.m_vE_STATUS = CWorkItem.E_STATUS.WAITING
		vCWorkItemRet.m_dtQueueIn = DateTime.Now

		bfLogging.WriteFmt("CThreadPool::queue", "", "{0} {1}", Me, vCWorkItemRet)

		SyncLock Me
			' Items join the queue when others are already queued, which keeps their order, or
			' when no thread is parked.
			If m_vQueueCWorkItem.Count > 0 Or m_vListCThreadWait.Count = 0 Then
				m_vQueueCWorkItem.Enqueue(vCWorkItemRet)
				' With one busy thread and m_iMax 3, the first queued item adds no thread (1 > 1
				' fails), and the second adds one (2 > 1).
				If m_vQueueCWorkItem.Count > m_vListCThread.Count And m_vListCThread.Count < m_iMax Then
					m_vListCThread.Add(New CThread(Me, m_bSta))
					m_vListCThread(m_vListCThread.Count - 1).start()
				End If
				Return vCWorkItemRet
			End If
			' Otherwise the most recently parked thread gets the item and leaves the wait list, so
			' it cannot be handed a second item.
			Dim vCThread As CThread = m_vListCThreadWait(m_vListCThreadWait.Count - 1)
			vCThread.m_vCWorkItem = vCWorkItemRet
			vCThread.m_vManualResetEventWork.Set()
			m_vListCThreadWait.RemoveAt(m_vListCThreadWait.Count - 1)
		End SyncLock

		Return vCWorkItemRet

	End Function

	Public Sub start()
		bfLogging.WriteFmt("CThreadPool::start", "", "B {0}", Me)
		If m_bRunning Then
			Throw New Exception("already running")
		End If
		m_bRunning = True
		' Clearing the stop event lets a pool started again after stop park its threads normally.
		m_vManualResetEventStop.Reset()
		For i As Integer = 0 To m_iMin - 1
			m_vListCThread(i).start()
		Next
		bfLogging.WriteFmt("CThreadPool::start", "", "E {0}", Me)
	End Sub

	Public Sub [stop](bAbort As Boolean)
		bfLogging.WriteFmt("CThreadPool::stop", "", "B {0} abort={1}", Me, bAbort)

		If Not m_bRunning Then
			Return
		End If

		' One Set wakes every parked thread; with Join, a thread first runs any items still
		' queued, because it only waits once the queue is empty.
		m_vManualResetEventStop.Set()
		For i As Integer = 0 To m_iMin - 1
			m_vListCThread(i).stop(bAbort)
		Next
		m_bRunning = False
		SyncLock Me
			m_vListCThreadWait.Clear()
			m_vQueueCWorkItem.Clear()
		End SyncLock
		bfLogging.WriteFmt("CThreadPool::stop", "", "E {0} abort={1}", Me, bAbort)
	End Sub

	Public Overrides Function ToString() As String
		' th is the thread calling ToString, not a pool thread.
		Return String.Format("pool th={0} id={1} bRun/bSta/bX {2}/{3}/{4} nt/nw/nq={5}/{6}/{7}", Thread.CurrentThread.ManagedThreadId, m_id, m_bRunning, m_bSta, m_bExclusive, m_vListCThread.Count, m_vListCThreadWait.Count, m_vQueueCWorkItem.Count)
	End Function
End Class

Public Class CThread

	Public Enum E_STATUS
		IDLE
		PROCESSING
		RUNNING
		WAITING
	End Enum

	Friend m_dt As DateTime
	Friend m_vE_STATUS As E_STATUS
	Friend m_bSta As Boolean
	Friend m_id As String
	Friend m_vCThreadPool As CThreadPool
	Friend m_vManualResetEventWork As New ManualResetEvent(False)
	Friend m_vCWorkItem As CWorkItem
	Friend m_vThread As Thread

	Public Sub New(vCThreadPool As CThreadPool, bSta As Boolean)
		m_bSta = bSta
		m_vE_STATUS = CThread.E_STATUS.IDLE
		m_dt = DateTime.Now
		m_vCThreadPool = vCThreadPool
		m_id = System.Guid.NewGuid.ToString()
		bfLogging.WriteFmt("CThread::New", "", "{0}", Me)
	End Sub

	Public Sub start()

		bfLogging.WriteFmt("CThread::start", "", "B {0}", Me)
		' Each start makes a new Thread running the owning pool's process with this CThread as its
		' argument; the apartment state has to be set before Start.
		m_vThread = New Thread(New ParameterizedThreadStart(AddressOf m_vCThreadPool.process))
		m_vThread.SetApartmentState(If(m_bSta, ApartmentState.STA, ApartmentState.MTA))
		m_vThread.Start(Me)
		bfLogging.WriteFmt("CThread::start", "", "E {0} th={1}", Me, m_vThread.ManagedThreadId)
	End Sub

	Public Sub [stop](bAbort As Boolean)
		bfLogging.WriteFmt("CThread::stop", "", "B {0} abort={1}", Me, bAbort)

		If bAbort Then
			m_vThread.Abort()
		Else
			' Join returns only after process exits, which needs the pool's stop event set first,
			' as the pool's stop does.
			m_vThread.Join()
		End If
		m_vThread = Nothing
		m_vE_STATUS = CThread.E_STATUS.IDLE
		m_dt = DateTime.Now

		bfLogging.WriteFmt("CThread::stop", "", "E {0} abort={1}", Me, bAbort)
	End Sub

	Public Overrides Function ToString() As String
		Return String.Format("thread id={0} st/dt={1}/{2:yyyy/MM/dd-HH:mm:ss:fff} {3}", m_id, m_vE_STATUS, m_dt, m_vCThreadPool)
	End Function
End Class
