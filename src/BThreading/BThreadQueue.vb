Namespace BThreading

''' <summary>Conserva una coda di Thread in attesa di essere eseguita</summary> 
Public Class BThreadQueue

    Private m_Tasks As New BSyncQueue
    Private m_StopRequested As Boolean
    Private NumTaskInExec As Integer
    Private m_StartTime As Date

    ''' <summary>Event to describe when whole workload completes</summary> 
    Public Event AllTaskCompleted(StartTime As Date, FinishTime As Date)

    ''' <summary>
    ''' The default constructor keeps the limit at 1, so tasks run one after another.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>Definisce il nr di Task che possono essere eseguiti in 
    '''contemporanea (default 1 al fine di sequenzializzare l'esecuzione).</summary> 
    Sub New(NumberOfTaskExecuting As Integer)
        m_NumberOfTaskExecuting = NumberOfTaskExecuting
    End Sub

    Dim m_NumberOfTaskExecuting As Integer = 1

    Public Property NumberOfTaskExecuting() As Integer
        Get
            Return m_NumberOfTaskExecuting
        End Get
        Set(ByVal Value As Integer)
            m_NumberOfTaskExecuting = Value
        End Set
    End Property

    ''' <summary>Restituisce quanti task sono in coda.</summary> 
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Tasks.Count
        End Get
    End Property

    ''' <summary>Mette il task in coda.</summary> 
    Sub AddTask(Task As BThreadWrapperBase)
        m_Tasks.Enqueue(Task)
    End Sub

    ''' <summary>Attiva la computazione di tutti i task. 
    ''' Comincia ad eseguire il primo task nella coda al massimo secondo quanto 
    ''' definito da NumberOfTaskExecuting simontaneamente. 
    ''' Ogni volta che un task termija, viene attivato il primo della coda ... 
    ''' e così via fino ad esaurimento coda. 
    ''' Può sembrare un modo complicato per attivare una computazione in parallelo,
    ''' tuttavia permette una maggiore flessibilità.</summary> 
    Sub Execute()
        Try
            ' The start time and running count are reset on every call. AllTaskCompleted reports
            ' this start time, not when each task began.
            m_StartTime = Now

            NumTaskInExec = 0

            ' An empty queue still raises AllTaskCompleted, at once and on the caller's thread.
            If m_Tasks.Count = 0 Then
                RaiseEvent AllTaskCompleted(m_StartTime, Now)
            Else
                Dim MBThread As BThreadWrapperBase

                ' Execute blocks until every task has been dequeued and started, polling every 10
                ' ms while the running count is at the limit. It returns before the last tasks
                ' finish.
                While m_Tasks.Count
                    If NumTaskInExec < m_NumberOfTaskExecuting Then
                        SyncLock m_Tasks
                            MBThread = m_Tasks.Dequeue()
                            'Nella prima versione c'erano problemi con la sincronizzazione e , tra
                            'l'altro, problemi con il controllo della proprietà Elaboration. 
                            'In questa prima versione del codice ho tolto qualunque controllo che 
                            'obblighi ad interrogare la proprietà Elaboration ... oltretutto l'utilizzo
                            'della sola proprietà non basta per controllare una computazione.
                            'Al limite in una versione successiva si può pensate ad un sistema analogo 
                            'di event ... ma dava troppi problemi.

                            AddHandler MBThread.Completed, AddressOf Finish

                            AddHandler MBThread.Failed, AddressOf Failed

                            NumTaskInExec += 1
                        End SyncLock
                        ' Handlers and the count are set before StartThread, so a task that ends
                        ' at once is still counted down and reported.
                        MBThread.StartThread()
                    Else
                        System.Threading.Thread.Sleep(10)
                    End If
                End While
            End If
        Catch ex As Exception
            ' A task that cannot be taken or started is the caller's to know of.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' This runs on the finished task's thread. The completion event fires from whichever task
    ''' leaves the queue and the running count both at zero.
    ''' </summary>
    Private Sub Finish(ds As Date, df As Date, MBThread As BThreadWrapperBase)
        Dim AllCompleted As Boolean
        Try

            Console.WriteLine(String.Format("Fine thread {0} in ", MBThread.Nome) & DateDiff(DateInterval.Second, ds, df))
            ' The count and the queue are read under the lock Execute takes, so exactly one task
            ' sees both at zero.
            SyncLock m_Tasks
                NumTaskInExec -= 1
                AllCompleted = m_Tasks.Count = 0 And NumTaskInExec = 0
            End SyncLock

            If AllCompleted Then RaiseEvent AllTaskCompleted(m_StartTime, Now)
        Catch ex As Exception
            ' The task is already counted down; only the error is reported.
            Console.WriteLine("Si è verificato il seguente errore: " & ex.Message)
        Finally
            ' Handlers are detached after either outcome, even if the bookkeeping above threw.
            RemoveHandler MBThread.Completed, AddressOf Finish
            RemoveHandler MBThread.Failed, AddressOf Failed
        End Try

    End Sub

    ''' <summary>
    ''' A failed task counts as finished, so one failure does not stop the rest, and
    ''' AllTaskCompleted still fires.
    ''' </summary>
    Private Sub Failed(exThrown As System.Exception, MBThread As BThreadWrapperBase)
        Dim AllCompleted As Boolean

        Try
            'I check to see if the Queue is empty not considering the last terminated thread 
            SyncLock m_Tasks
                NumTaskInExec -= 1
                AllCompleted = m_Tasks.Count = 0 And NumTaskInExec = 0
            End SyncLock

            If AllCompleted Then RaiseEvent AllTaskCompleted(m_StartTime, Now)

            ' The error is only written to the console. Nothing reaches the caller of Execute.
            Console.WriteLine("Si è verificato il seguente errore: " & exThrown.Message)
        Catch ex As Exception

        Finally
            RemoveHandler MBThread.Completed, AddressOf Finish
            RemoveHandler MBThread.Failed, AddressOf Failed
        End Try
    End Sub


End Class
End Namespace
