' Background thread that drains a shared WorkItem queue by invoking each item's delegate with its
' object, then sleeps a second and checks again until shut down. The constructor starts the thread
' at once, and WakeUp and ShutDown interrupt its sleep so that new work or the stop flag is
' noticed sooner.
Imports System.Threading
Class WorkThread
  Private m_WorkProcess As Thread = Nothing
  Private m_KeepRunning As Boolean = True
  Private m_Busy As Boolean = False
  Private m_LastOperation As Date = Date.Now
  Private m_WorkQueue As Queue(Of WorkItem)
  Public ReadOnly Property Busy As Boolean
    Get
      Return m_Busy
    End Get
  End Property
  Public ReadOnly Property LastOperation As Date
    Get
      Return m_LastOperation
    End Get
  End Property

  Public Sub New(ByRef WorkQueue As Queue(Of WorkItem))
    m_WorkQueue = WorkQueue
    m_WorkProcess = New Thread(AddressOf Worker)
    m_WorkProcess.Start()
  End Sub
  Public Sub WakeUp()
    If m_WorkProcess.ThreadState = ThreadState.WaitSleepJoin Then m_WorkProcess.Interrupt()
    m_Busy = True
  End Sub
  Public Sub ShutDown()
    m_KeepRunning = False
    If m_WorkProcess.ThreadState = ThreadState.WaitSleepJoin Then m_WorkProcess.Interrupt()
    m_WorkProcess.Join()
    m_WorkProcess = Nothing
  End Sub
  Private Sub Worker()
    Dim CurrentWork As WorkItem = Nothing
    While m_KeepRunning
      ' An exception from a work item is swallowed and ends the current pass, and the remaining
      ' items wait until after the next sleep.
      Try
        While m_WorkQueue.Count > 0
          CurrentWork = Nothing
          ' Dequeue locks the queue object itself, so code that enqueues onto this shared queue
          ' should lock the same object.
          SyncLock m_WorkQueue
            CurrentWork = m_WorkQueue.Dequeue
          End SyncLock

          If Not CurrentWork Is Nothing Then
            m_LastOperation = Date.Now
            m_Busy = True
            CurrentWork.Delegate.Invoke(CurrentWork.WorkObject)
          End If
        End While
      Catch
      End Try
      Try
        m_Busy = False
        ' An Interrupt from WakeUp or ShutDown breaks this sleep with an exception, which the
        ' empty Catch absorbs.
        Thread.Sleep(1000)
      Catch
      End Try
    End While
  End Sub
End Class
