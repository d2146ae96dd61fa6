Imports System.ComponentModel
Imports System.Threading
Imports EllaNix.BBaseClass
Imports EllaNix.BData
Imports EllaNix.BLog
Imports EllaNix.BThreading
Imports EllaNix.BUtility

Public Class ServiceTests

    ''' <summary>
    ''' Elaboration counts runs, sets InCorso when a run begins, and blocks on Prosegui, so a test
    ''' can hold a run in progress.
    ''' </summary>
    Public Class Servizio
        Inherits BBaseService
        ''' <summary>
        ''' Runs is incremented with Interlocked because Elaboration runs on timer threads.
        ''' </summary>
        Public Runs As Integer
        ''' <summary>
        ''' Records what IsExecuting reported from inside Elaboration.
        ''' </summary>
        Public EraInEsecuzione As Boolean
        Public ConfigOk As Boolean = True
        Public InCorso As New ManualResetEventSlim(False)
        ''' <summary>
        ''' Prosegui starts set, so runs pass straight through; resetting it holds the next run.
        ''' </summary>
        Public Prosegui As New ManualResetEventSlim(True)
        Public Sub New(s As BSettingDatabase, log As BLogTracerConfig)
            MyBase.New("Prova", "1.0", s, log)
        End Sub
        ''' <summary>
        ''' GetTimer returns this value. It starts at 40, and the test later sets it to 1.
        ''' </summary>
        Public Intervallo As Integer = 40
        Public Overrides Function GetTimer() As Integer
            Return Intervallo
        End Function
        Public Overrides Function Elaboration() As Boolean
            EraInEsecuzione = IsExecuting
            Interlocked.Increment(Runs)
            InCorso.Set()
            ' The 5-second timeout means a held run cannot hang the test forever.
            Prosegui.Wait(5000)
            Return True
        End Function
        Protected Overrides Function CheckBConfig() As Boolean
            Return ConfigOk
        End Function
    End Class

    ''' <summary>
    ''' Polls every 10 ms for up to 10 seconds, and the final evaluation of the condition decides
    ''' the result.
    ''' </summary>
    Private Function Attendi(condizione As Func(Of Boolean)) As Boolean
        Dim fine As Date = Now.AddSeconds(10)
        While Not condizione() AndAlso Now < fine
            Thread.Sleep(10)
        End While
        Return condizione()
    End Function

    ''' <summary>
    ''' Runs once with Debug off and once with it on. Only the "Start elaboration" debug line should
    ''' differ.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Sub ScheduledServiceRunsAndStops(debug As Boolean)
        Dim cartella As String = TempFile("")
        Dim srv As New Servizio(Setting(), New BLogTracerConfig With {.PathFileEvents = cartella, .PathFileErrors = cartella})
        srv.Debug = debug
        ' Both counters are fed by the service's events. Equal counts at the end mean every
        ' started elaboration also finished.
        Dim iniziate As Integer = 0, finite As Integer = 0
        AddHandler srv.ElaborationStarted, Sub(s, d) Interlocked.Increment(iniziate)
        AddHandler srv.ElaborationFinished, Sub(s, d) Interlocked.Increment(finite)

        Assert.True(srv.StartService())
        ' At least two finished runs show that the timer keeps scheduling.
        Assert.True(Attendi(Function() finite >= 2))
        Assert.True(srv.EraInEsecuzione)
        ' Stopped while an elaboration runs: no run follows it.
        srv.Prosegui.Reset()
        ' InCorso is reset after Prosegui, so the next Set marks a run that is being held.
        srv.InCorso.Reset()
        Assert.True(srv.InCorso.Wait(5000))
        Assert.True(srv.IsExecuting)
        srv.StopService()
        srv.Prosegui.Set()
        Assert.True(Attendi(Function() Not srv.IsExecuting))
        Dim eseguite As Integer = srv.Runs
        Thread.Sleep(300)
        Assert.Equal(eseguite, srv.Runs)
        Assert.Equal(iniziate, finite)

        ' Started again while the thread pool is busy, so ticks queue up: one elaboration runs, and
        ' the ticks that find it running leave without starting another or a second timer.
        srv.Intervallo = 1
        srv.Prosegui.Reset()
        Dim occupato As New ManualResetEventSlim(False)
        ' Fifty pool items blocked for up to 5 seconds keep the thread pool busy, so timer ticks
        ' queue up behind them.
        For i As Integer = 1 To 50
            ThreadPool.QueueUserWorkItem(Sub(x) occupato.Wait(5000))
        Next
        Assert.True(srv.StartService())
        Thread.Sleep(100)
        occupato.Set()
        Assert.True(Attendi(Function() srv.Runs > eseguite))
        Thread.Sleep(300)
        ' Exactly one more run happened despite the 1 ms interval.
        Assert.Equal(eseguite + 1, srv.Runs)
        srv.StopService()
        srv.Prosegui.Set()
        Assert.True(Attendi(Function() Not srv.IsExecuting))
        Thread.Sleep(300)
        Assert.Equal(iniziate, finite)

        ' EllaNixFramework_Events.log is the events file name used when the configuration sets
        ' only folders.
        Dim log As String = IO.File.ReadAllText(IO.Path.Combine(cartella, "EllaNixFramework_Events.log"))
        Assert.Contains("IL SERVIZIO E' STATO STARTATO.", log)
        Assert.Equal(debug, log.Contains("[DEBUG]:  Prova (1.0) - Start elaboration"))
        IO.Directory.Delete(cartella, True)
    End Sub

    <Fact>
    Sub ServiceRefusesToStart()
        Dim log As New BLogTracerConfig With {.WriteOnFile = False}
        Dim irraggiungibile As New BSettingDatabase("x", BEnumerations.eDataProvider.ODBC_PROVIDER) With {
            .ConnectionString = "DRIVER={MariaDB Unicode};SERVER=127.0.0.1;PORT=1;DATABASE=x;UID=x;PWD=x"}
        Assert.False(New Servizio(irraggiungibile, log).StartService())
        Dim srv As New Servizio(Setting(), log) With {.ConfigOk = False}
        Assert.False(srv.StartService())
    End Sub

    <Fact>
    Sub DesignerConverterExpandsWithEmptySummary()
        Dim impostazioni As New SettingTests.MySetting() With {.Server = "srv"}
        Dim conv As TypeConverter = TypeDescriptor.GetConverter(impostazioni)
        ' TypeDescriptor gives BTypeConverter both for the settings class and for
        ' DataTests.Cliente.
        Assert.IsType(Of UIDesigner.BTypeConverter)(conv)
        Assert.True(conv.GetPropertiesSupported())
        Assert.Contains("Server", conv.GetProperties(impostazioni).Cast(Of PropertyDescriptor).Select(Function(p) p.Name))
        ' ConvertToString gives an empty summary while the properties still expand.
        Assert.Equal("", conv.ConvertToString(impostazioni))
        Assert.IsType(Of UIDesigner.BTypeConverter)(TypeDescriptor.GetConverter(GetType(DataTests.Cliente)))
    End Sub

    ''' <summary>
    ''' Elaboration tracks how many tasks run at once, sleeps 30 ms, and can throw after marking
    ''' itself as run.
    ''' </summary>
    Public Class Compito
        Inherits BThreadWrapperBase
        ''' <summary>
        ''' InCorso and Massimo are Shared, so they count across every instance; InCorso is the
        ''' current number and Massimo the peak.
        ''' </summary>
        Public Shared InCorso As Integer
        Public Shared Massimo As Integer
        Public Eseguito As Boolean
        Public Fallisce As Boolean
        Protected Overrides Function Elaboration() As Boolean
            Dim n As Integer = Interlocked.Increment(InCorso)
            ' The lock keeps the read-compare-write of Massimo from losing a peak between threads.
            SyncLock GetType(Compito)
                Massimo = Math.Max(Massimo, n)
            End SyncLock
            Thread.Sleep(30)
            Interlocked.Decrement(InCorso)
            Eseguito = True
            ' Eseguito is set before the throw, so a failing task still counts as run but is not
            ' completed.
            If Fallisce Then Throw New Exception("errore voluto")
            Return True
        End Function
    End Class

    <Fact>
    Sub ThreadQueueRunsAllWithinLimit()
        ' 3 is the limit on how many tasks run at the same time.
        Dim coda As New BThreadQueue(3)
        Dim compiti As New List(Of Compito)
        For i As Integer = 1 To 12
            ' Task 5, at list index 4, is the one that throws.
            Dim c As New Compito With {.Nome = "T" & i, .Fallisce = (i = 5), .Priority = ThreadPriority.Normal}
            compiti.Add(c)
            coda.AddTask(c)
        Next
        Dim completata As Integer = 0
        AddHandler coda.AllTaskCompleted, Sub(a, b) Interlocked.Increment(completata)
        coda.Execute()
        Assert.True(Attendi(Function() completata > 0))
        Thread.Sleep(200)
        ' AllTaskCompleted fires exactly once, even though one task failed.
        Assert.Equal(1, completata)
        Assert.True(compiti.All(Function(c) c.Eseguito))
        Assert.False(compiti(4).IsCompleted)
        Assert.True(compiti(0).IsCompleted)
        ' The peak number of tasks running at once never exceeded the queue's limit of 3.
        Assert.InRange(Compito.Massimo, 1, 3)

        Dim q As New BSyncQueue()
        q.Enqueue("a")
        q.Enqueue("b")
        Assert.Equal(2, q.Count)
        ' BSyncQueue is first in, first out.
        Assert.Equal("a", q.Dequeue())
        Assert.Equal("b", q.Dequeue())

        Dim crono As New BCrono()
        crono.StartCrono()
        Thread.Sleep(50)
        crono.StopCrono()
        ' The 40 ms lower bound leaves room for timer imprecision in the 50 ms sleep.
        Assert.InRange(crono.Result.TotalMilliseconds, 40, 5000)
    End Sub
End Class
