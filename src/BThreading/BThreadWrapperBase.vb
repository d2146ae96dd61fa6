Namespace BThreading

''' <summary>Classe base astratta che consente di eseguire un thread in modo asincrono e dare notifiche</summary>
Public MustInherit Class BThreadWrapperBase
    ''' <summary>descrive  quando un Task completa</summary> 
    ''' <param name="TimeStart"></param> 
    ''' <param name="TimeFinish"></param> 
    Public Event Completed(TimeStart As Date, TimeFinish As Date, MBThread As BThreadWrapperBase)

    ''' <summary>descrive quando un Task và in errore</summary> 
    ''' <param name="ex"></param> 
    Public Event Failed(ex As Exception, MBThread As BThreadWrapperBase)

    ''' <summary> solo all'inizio mi interessarà capire se il thread andrà in errore</summary> 
    Private m_Completed As Boolean = False

    ''' <summary>è il wrapper al thread...verrà usato per interrogare le strutture dei vari threads</summary> 
    Private m_thread As New Threading.Thread(AddressOf RunThread)

    Private m_Nome As String
    ''' <summary>
    ''' Left unset, this is ThreadPriority.Normal, a new thread's own priority, and StartThread
    ''' applies it.
    ''' </summary>
    Private m_Priority As System.Threading.ThreadPriority = Threading.ThreadPriority.Normal
    Private m_IsBackground As Boolean = False
    Private m_SleepTimeout As Integer = 100


    ''' <summary>è la funzione che andrà implementata...è ciò che andrà eseguito in modo asincrono</summary> 
    ''' <returns>non è True se c'è un errore e allora alzo un evento</returns> 
    Protected MustOverride Function Elaboration() As Boolean
    Public ReadOnly Property IsCompleted() As Boolean
        Get
            Return m_Completed
        End Get
    End Property

    ''' <summary>è il wrapper al thread...verrà usato per interrogare le strutture dei vari threads...
    '''se è Nothing (vuol dire che è fallito il thread e allora in questo caso Exception)</summary> 
    Public ReadOnly Property MBThread() As Threading.Thread
        Get
            Return m_thread
        End Get
    End Property

    Public Property Nome() As String
        Get
            Return m_Nome
        End Get
        Set(Value As String)
            m_Nome = Value
        End Set
    End Property

    Public Property Priority() As Threading.ThreadPriority
        Get
            Return m_Priority
        End Get
        Set(Value As Threading.ThreadPriority)
            m_Priority = Value
        End Set
    End Property


    Public Property IsBackground() As Boolean
        Get
            Return m_IsBackground
        End Get
        Set(Value As Boolean)
            m_IsBackground = Value
        End Set
    End Property

    ''' <summary>Definisce il time out massimo di sleep</summary> 
    Public Property SleepTimeout() As Integer
        Get
            Return m_SleepTimeout
        End Get
        Set(Value As Integer)
            m_SleepTimeout = Value
        End Set
    End Property

    ''' <summary>Alza un evento se c'é stato un errore</summary> 
    Private Sub RunThread()

        Dim Ds As Date

        Dim ErrorMessage As String = "Task {0} fallito!!"

        Try
            Ds = Now
            ' This is reset at start, so IsCompleted reads True only after a successful
            ' Elaboration.
            m_Completed = False

            ' A False result becomes an exception, so both a False result and a thrown error reach
            ' subscribers only through Failed.
            If Elaboration() Then
                m_Completed = True
                ' Both events are raised on the worker thread, so subscribers run there and not on
                ' the thread that called StartThread.
                RaiseEvent Completed(Ds, Now, Me)
            Else
                Throw New Exception(String.Format(ErrorMessage, m_Nome))
            End If
        Catch ex As Exception
            RaiseEvent Failed(ex, Me)
        End Try
    End Sub

    ''' <summary>Copnsente di partire con il thread</summary> 
    Overridable Sub StartThread()
        Try
            'Set thread variables 
            If Not (m_thread Is Nothing) Then
                ' Name, background flag and priority are copied just before Start. Changes made
                ' after StartThread do not reach the thread.
                m_thread.Name = m_Nome
                m_thread.IsBackground = m_IsBackground
                m_thread.Priority = m_Priority
                ' The thread is created once with the object and can start only once. A second
                ' StartThread throws, and that is reported through Failed.
                m_thread.Start()
            Else
                Throw New Exception("Errore anomalo!! Thread non inizializzato!!")
            End If
        Catch ex As Exception
            ' Start failures raise Failed on the caller's thread instead of on the worker.
            RaiseEvent Failed(ex, Me)
        End Try
    End Sub

End Class
End Namespace
