Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel

Namespace BBaseClass
    ''' <summary>
    ''' Classe base spgnata a fatto applicativo. Ogni classe rappresenta un record di una tabella. Ogni classe deve implementare la funzionalità di mapping su una colonna del record
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    <TypeConverter(GetType(BUtility.UIDesigner.BTypeConverter))>
    Public MustInherit Class BBaseObject
        Implements BInterface.IBClassBase

        ''' <summary>
        ''' Classe base spgnata a fatto applicativo. Ogni classe rappresenta un record di una tabella. Ogni classe deve implementare la funzionalità di mapping su una colonna del record
        ''' </summary>
        ''' <remarks></remarks>
        MustOverride Function MappingData(dr As DataRow) As Boolean

        ''' <summary>
        ''' Stringa contenente l'SQL di riferimento che deve essere usato nella ricerca per popolare l'oggeto
        ''' </summary>
        ''' <remarks></remarks>
        Private m_Tabella As String = ""

        ''' <summary>
        ''' Parameters for the stored procedure named in m_Tabella. Only the name and value of each
        ''' one reach the connection, in GetDrSP.
        ''' </summary>
        Private m_params() As IDbDataParameter = Nothing

        ''' <summary>
        ''' Specifica che il nome della tabella corrisponde solo ad un nome di una stored procedure.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_Command As CommandType = CommandType.Text

        ''' <summary>
        ''' True until a record has been mapped. The loading constructors store the inverse of the
        ''' load result here.
        ''' </summary>
        Protected m_IsNothing As Boolean = False


        ''' <summary>
        ''' The row the object was loaded from, kept so GetTable can rebuild an empty table with the
        ''' same columns.
        ''' </summary>
        Private Property Row As DataRow

        ''' <summary>
        ''' Costruttore standard
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(Optional PathFileLog As String = "")
            ' The field is set and then passed to ChangeConnection, so an override receives the
            ' same connection the object will use.
            cnn = Nothing
            ' ChangeConnection is Overridable. Called from the base constructor, it runs the
            ' derived override before the derived field initializers and constructor body.
            ChangeConnection(cnn)
            Me.m_Tabella = ""
            Me.m_Command = CommandType.Text
            Me.m_params = Nothing
            Me.m_IsNothing = True
            Me.Row = Nothing
            Me.PathFileLog = PathFileLog
        End Sub


        ''' <summary>
        ''' Costruttore standard
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(cnn As BData.BConnection, Optional PathFileLog As String = "")
            Me.cnn = cnn
            ' As in the parameterless constructor, a derived ChangeConnection runs here, before
            ' the derived class has initialised its own fields.
            ChangeConnection(cnn)
            Me.m_Tabella = ""
            Me.m_Command = CommandType.Text
            Me.m_params = Nothing
            Me.Row = Nothing
            Me.PathFileLog = PathFileLog
            Me.m_IsNothing = True
        End Sub

        ''' <summary>
        ''' Costruttore che inizializza l'oggetto usando il DataRow passato.
        ''' </summary>
        ''' <param name="dr">
        ''' DataRow su cui effettuare il mapping delle properties dell'oggetto
        ''' </param>
        ''' <remarks></remarks>
        Sub New(dr As DataRow, Connection As BData.BConnection, Optional PathFileLog As String = "")
            ' The connection is assigned before LoadDr, so a MappingData override can already use
            ' it.
            Me.cnn = Connection
            ChangeConnection(cnn)
            Me.m_Tabella = ""
            Me.m_Command = CommandType.Text
            Me.m_params = Nothing
            Me.Row = dr
            Me.PathFileLog = PathFileLog
            ' MappingData runs from inside this constructor. The derived field initializers and
            ' constructor body run afterwards and can overwrite what it set.
            Me.m_IsNothing = Not Me.LoadDr(dr)
        End Sub

        ''' <summary>
        ''' Costruttore che inizializza l'oggetto prelevandolo dal record con ID nella tabella specificata dal parametro ID
        ''' </summary>
        ''' <param name="ID">
        ''' Identificativo chiave dell'oggetto da inizializzare
        ''' </param>
        ''' <param name="Tabella">
        ''' Stringa contenente l'SQL di riferimento che deve essere usato nella ricerca per popolare l'oggeto
        ''' </param>
        ''' <remarks></remarks>
        Sub New(ID As Integer, Tabella As String, Connection As BData.BConnection, Optional PathFileLog As String = "")
            ' Tabella is inserted as text into the SELECT built by GetDr. It must name a table or
            ' view that has an ID column.
            Me.cnn = Connection
            ChangeConnection(cnn)
            Me.m_Tabella = Tabella
            Me.m_params = Nothing
            Me.m_Command = CommandType.Text
            Me.PathFileLog = PathFileLog
            ' InitializeObject also stores the loaded row in Row, which this constructor does not
            ' set directly.
            Me.m_IsNothing = Not Me.InitializeObject(ID)
        End Sub


        ''' <summary>
        ''' Costruttore che inizializza l'oggetto prelevandolo dal record con ID nella tabella specificata dal parametro ID
        ''' </summary>
        ''' <param name="SPName">
        ''' Identificativo chiave dell'oggetto da inizializzare
        ''' </param>
        ''' <param name="Connection">
        ''' Stringa contenente l'SQL di riferimento che deve essere usato nella ricerca per popolare l'oggeto
        ''' </param>
        ''' <remarks></remarks>
        Sub New(SPName As String, Connection As BData.BConnection, ParamArray Params As SqlClient.SqlParameter())
            ' Params comes from a ParamArray, so a call with no parameters passes an empty array,
            ' not Nothing. The loop in GetDrSP needs that.
            Me.cnn = Connection
            ChangeConnection(cnn)
            Me.m_Tabella = SPName
            Me.m_params = Params
            Me.m_Command = CommandType.StoredProcedure
            ' No parameter of this name exists in this constructor, so the property is assigned
            ' its own initial value.
            Me.PathFileLog = PathFileLog
            ' The -1 is ignored on the stored procedure path. The record is chosen only by Params.
            Me.m_IsNothing = Not Me.InitializeObject(-1)
        End Sub

        ''' <summary>
        ''' Costruttore che inizializza l'oggetto prelevandolo dal record con ID nella tabella specificata dal parametro ID
        ''' </summary>
        ''' <param name="SPName">
        ''' Identificativo chiave dell'oggetto da inizializzare
        ''' </param>
        ''' <param name="Connection">
        ''' Stringa contenente l'SQL di riferimento che deve essere usato nella ricerca per popolare l'oggeto
        ''' </param>
        ''' <remarks></remarks>
        Sub New(SPName As String, Connection As BData.BConnection, PathFileLog As String, ParamArray Params As SqlClient.SqlParameter())
            ' Same as the previous constructor, with the log path given explicitly before the
            ' ParamArray.
            Me.cnn = Connection
            ChangeConnection(cnn)
            Me.m_Tabella = SPName
            Me.m_params = Params
            Me.m_Command = CommandType.StoredProcedure
            Me.PathFileLog = PathFileLog
            Me.m_IsNothing = Not Me.InitializeObject(-1)
        End Sub


        ''' <summary>
        ''' True indica che il oggetto non è stato inizializzato con un record coerente.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnore>
        Public ReadOnly Property IsNothing As Boolean Implements BInterface.IBClassBase.IsNothing
            Get
                ' JsonIgnore keeps this flag out of ToJson output, together with Connection.
                Return Me.m_IsNothing
            End Get
        End Property

        ''' <summary>
        ''' Connessione dell'oggetto verso il database
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnore>
        Public ReadOnly Property Connection As BData.BConnection
            Get
                Return Me.cnn
            End Get
        End Property
        Private cnn As BData.BConnection = Nothing

        ''' <summary>
        ''' Path dove è presente il file Log
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property PathFileLog As String = ""

        ''' <summary>
        ''' -1 until a mapped record sets it. GetDr looks records up by this kind of value in the ID
        ''' column.
        ''' </summary>
        Private m_ID As Integer = -1

        Public Property ID As Integer Implements BInterface.IBClassBase.ID
            Get
                Return Me.m_ID
            End Get
            Set(value As Integer)
                Me.m_ID = value
            End Set
        End Property

        Private m_Descrizione As String = ""

        Public Property Descrizione As String Implements BInterface.IBClassBase.Descrizione
            Get
                Return Me.m_Descrizione
            End Get
            Set(value As String)
                Me.m_Descrizione = value
            End Set
        End Property

        ''' <summary>
        ''' Inizializza l'oggetto 
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InitializeObject(id As Integer) As Boolean

            ' Every failure is logged to PathFileLog and turned into False, so constructors never
            ' throw from loading.
            Try

                Dim dr As DataRow
                ' m_Command was set by the constructor and picks between the key lookup and the
                ' stored procedure call.
                If (Me.m_Command = CommandType.StoredProcedure) Then
                    dr = Me.GetDrSP()
                Else
                    dr = Me.GetDr(id)
                End If
                ' Row is overwritten even when no record is found, so a later GetTable then falls
                ' back to GetNewDataRow.
                Me.Row = dr
                If Not dr Is Nothing Then
                    Return Me.LoadDr(dr)
                Else
                    Return False
                End If

            Catch ex As Exception
                BLog.BLogTracer.WriteAllLog(BEnumerations.eSeverity.ERROR, "BBaseObject.InitializeObject()", ex.Source & " - " & ex.Message, Me.PathFileLog)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Funzione che, passato l'identificativo, restituisce il DataRow da cui inizializzare l'oggetto
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetDr(id As Integer) As DataRow

            ' The table name and key are formatted into the text. For example, "Clienti" and 5
            ' give "SELECT * FROM Clienti WHERE ID = 5".
            Dim sql As String = "SELECT * FROM {0} WHERE ID = {1}"

            Dim dt As BData.BDataTable = Nothing

            Try

                Dim strSQL As String = String.Format(sql, Me.m_Tabella, id)

                dt = Me.cnn.ApriDT(strSQL, True, 30, True)

                If (Not dt Is Nothing) Then
                    If (dt.Rows.Count > 0) Then
                        ' Only the first row is used. Any further rows the query returns are
                        ' ignored.
                        Return dt.Rows(0)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                BLog.BLogTracer.WriteAllLog(BEnumerations.eSeverity.ERROR, "BBaseObject.GetDr()", ex.Source & " - " & ex.Message, Me.PathFileLog)
                Return Nothing
            Finally
                ' The table is disposed here even on the success path, after the row to return has
                ' been taken from it.
                If Not dt Is Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Runs the stored procedure named in m_Tabella and returns its first row, or Nothing if
        ''' there is no row or an error occurs.
        ''' </summary>
        Private Function GetDrSP() As DataRow

            Dim dt As BData.BDataTable = Nothing

            Try

                Dim strSQL As String = Me.m_Tabella

                ' The connection holds its parameter list between commands. Clearing it first
                ' keeps parameters from an earlier call from reaching this procedure.
                Me.cnn.ClearParameter()
                For Each p As SqlClient.SqlParameter In Me.m_params
                    ' Only name and value are copied. Direction, type and size set on the
                    ' SqlParameter do not reach the command.
                    Me.cnn.AddParameter(p.ParameterName, p.Value)
                Next

                dt = Me.cnn.ApriDT(strSQL, CommandType.StoredProcedure, 30, True)

                If (Not dt Is Nothing) Then
                    If (dt.Rows.Count > 0) Then
                        Return dt.Rows(0)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                BLog.BLogTracer.WriteAllLog(BEnumerations.eSeverity.ERROR, "BBaseObject.GetDrSP()", ex.Source & " - " & ex.Message, Me.PathFileLog)
                Return Nothing
            Finally
                If Not dt Is Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If
            End Try
        End Function


        ''' <summary>
        ''' A Nothing row gives False without calling MappingData. An exception inside MappingData
        ''' is logged and also gives False.
        ''' </summary>
        Private Function LoadDr(dr As DataRow) As Boolean
            Try
                If (Not dr Is Nothing) Then
                    Return Me.MappingData(dr)
                Else
                    Return False
                End If
            Catch ex As Exception
                BLog.BLogTracer.WriteAllLog(BEnumerations.eSeverity.ERROR, "BBaseObject.LoadDr()", ex.Source & " - " & ex.Message, Me.PathFileLog)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Restituisce una tabella identica a quella da cui è stato inizializzato il DataRow contenuto dal proprietà ROW
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetTable() As BData.BDataTable

            ' With no loaded row, the derived class must supply a template row through
            ' GetNewDataRow. Otherwise this throws.
            If (Me.Row Is Nothing) Then
                Me.Row = Me.GetNewDataRow()
                If (Me.Row Is Nothing) Then Throw New Exception("Proprieta Row is nothing. Sovrascrivere il metodo GetNewDataRow")
            End If

            ' Clone copies the schema without any rows, so the caller gets an empty table with the
            ' same columns.
            Return Me.Row.Table.Clone()
        End Function

        ''' <summary>
        ''' Permette di caricare solo parte delle properties in base ad un certo criterio
        ''' </summary>
        ''' <param name="dr"></param>
        ''' <remarks></remarks>
        Public Overridable Function PartialMappingData(dr As DataRow) As Boolean
            ' Default accepts the row without mapping anything. Override it to load only a subset
            ' of properties.
            Return True
        End Function

        ''' <summary>
        ''' Permette di effettuare un aggiornamento parziale del database
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub PartialUpdate()

        End Sub

        ''' <summary>
        ''' Effettua il mapping inverso partendo da un DataRow
        ''' </summary>
        ''' <param name="Row"></param>
        ''' <remarks></remarks>
        Overridable Sub InverseMappingData(ByRef Row As DataRow)
            ' Any call to FillDataRow throws unless the derived class overrides this.
            Throw New Exception("Method Not Override. ")
        End Sub

        ''' <summary>
        ''' Restituisce un normale DataRow che rispecchia quello da cui è stato inizializzato la proprietà ROW.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Overridable Function GetNewDataRow() As DataRow
            ' The default gives no template row, which makes GetTable throw when Row is Nothing.
            Return Nothing
        End Function

        ''' <summary>
        ''' Permette di cambiare connessione
        ''' </summary>
        ''' <param name="CnnActual"></param>
        ''' <remarks></remarks>
        Overridable Sub ChangeConnection(CnnActual As BData.BConnection)
            ' Called by every constructor, so an override must cope with running before the
            ' derived class's fields are initialised.
            Me.cnn = CnnActual
        End Sub

        ''' <summary>
        ''' Effettua il riempimento della riga passata ottimizzandola qualora fosse necessario
        ''' </summary>
        ''' <param name="Row"></param>
        ''' <remarks></remarks>
        Public Sub FillDataRow(ByRef Row As DataRow)
            ' A Nothing row is skipped silently instead of reaching InverseMappingData.
            If Not Row Is Nothing Then
                Me.InverseMappingData(Row)
            End If

        End Sub

        ''' <summary>
        ''' Salva la classe in JSON
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToJson() As String
            ' Serializes the public properties not marked JsonIgnore: ID, Descrizione, PathFileLog
            ' and those of the derived class.
            Dim js As String = Json.JsonConvert.SerializeObject(Me)
            Return js
        End Function

    End Class

    ''' <summary>
    ''' Classes base implementata dai services che iniziano e che gestiscono la logica di interazione da fatto applicativo per i services
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BBaseService

        ''' <summary>
        ''' Evento scatenato al completamentodi un elaborazione
        ''' </summary>
        ''' <param name="Srv">Servizio definito da questa classe che ha scatenato l'evento</param>
        ''' <remarks></remarks>
        Public Event ElaborationStarted(Srv As BBaseService, d As TimeSpan)

        ''' <summary>
        ''' Evento scatenato al completamentodi un elaborazione
        ''' </summary>
        ''' <param name="Srv">Servizio definito da questa classe che ha scatenato l'evento</param>
        ''' <remarks></remarks>
        Public Event ElaborationFinished(Srv As BBaseService, d As TimeSpan)


        ''' <summary>
        ''' Stringa da validare per identificare errori di database in fase di inizializzazione
        ''' </summary>
        ''' <remarks></remarks>
        Private Const K_MSG_DBERROR As String = "CONNESSIONE FALLITA"

        ''' <summary>
        ''' Stringa da validare per identificare errori di database in fase di verifiche delle configurazioni
        ''' </summary>
        ''' <remarks></remarks>
        Private Const K_MSG_MBCONFIGERROR As String = "PARAMETRI DI CONFIGURAZIONE ERRATI"


        ''' <summary>
        ''' Timer usato per eliminare la schedulazione di tipo threading.timer solo per le fasi di debug
        ''' </summary>
        ''' <remarks></remarks>
        Private TmrDebug As Timers.Timer

        ''' <summary>
        ''' Timer di schedulazione. 
        ''' </summary>
        ''' <remarks></remarks>
        Private Tmr As Threading.Timer

        ''' <summary>
        ''' Oggetto che indica la procedura al verificarsi dell'evento onTimer
        ''' </summary>
        ''' <remarks></remarks>
        Private OnTime As Threading.TimerCallback

        ''' <summary>
        ''' Istanza dell'oggetto dove configurare le connessioni verso i database
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Property SetDB As BData.BSettingDatabase

        ''' <summary>
        ''' Oggetto che gestisce la connessione verso il database
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Cnn As BData.BConnection

        ''' <summary>
        ''' Nome del servizio
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ServiceName As String

        ''' <summary>
        ''' Release del servizio
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Release As String

        ''' <summary>
        ''' Configurazione da assegnare alle procedure di Log
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConfigLog As BLog.BLogTracerConfig

        ''' <summary>
        ''' Indica se l'applicazione va in debug
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Debug As Boolean = False


        ''' <summary>
        ''' Argomenti che eventualmente possono essere inseriti nell'esecuzione
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Args As List(Of String) = Nothing


        ''' <summary>
        ''' Nome del servizio completo di Release
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ServiceNameFull As String
            Get
                ' For example, ServiceName "Import" and Release "1.2" give "Import (1.2)".
                Return Me.ServiceName & " (" & Me.Release & ")"
            End Get
        End Property

        ''' <summary>
        ''' Funzione gestita da fatto applicativo che dice in quale certo momento 
        ''' bisogna far partire la particolare logica del servizio.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetTimer() As Integer

        ''' <summary>
        ''' Funzione gestita da fatto applicativo che definisce la logica di elaborazione
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Elaboration() As Boolean

        ''' <summary>
        ''' Funzione gestita che verifica le impostazioni del database
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Friend MustOverride Function CheckBConfig() As Boolean


        ''' <summary>
        ''' Costruttore
        ''' </summary>
        ''' <param name="ServiceName"></param>
        ''' <param name="Release"></param>
        ''' <param name="SetDB"></param>
        ''' <param name="Config"></param>
        ''' <remarks></remarks>
        Sub New(ByVal ServiceName As String, ByVal Release As String, ByVal SetDB As BData.BSettingDatabase, ByVal Config As BLog.BLogTracerConfig)
            ' The values are stored before the callback is built, because InitConnection and the
            ' log calls rely on SetDB and ConfigLog.
            Me.ServiceName = ServiceName
            Me.Release = Release
            Me.SetDB = SetDB
            Me.ConfigLog = Config
            ' Debug still holds its default False inside the constructor, so the callback is
            ' always created here.
            If (Not Me.Debug) Then
                Me.OnTime = New Threading.TimerCallback(AddressOf Me.Tmr_Elapsed)
            End If
        End Sub


        ''' <summary>
        ''' Fa partire il servizio notturno
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function StartService() As Boolean
            ' Passing Nothing leaves Args unchanged.
            Return StartService(Nothing)
        End Function


        ''' <summary>
        ''' Fa partire il servizio notturno
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function StartService(args As String()) As Boolean
            Try

                ' InitConnection opens and then closes the database. This only proves the
                ' connection works; Cnn stays available to Elaboration.
                If Not Me.InitConnection() Then
                    BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.ERROR, Me.ServiceNameFull, K_MSG_DBERROR, Me.ConfigLog, 0)
                    Return False
                End If

                ' When CheckBConfig returns False, no timer is created and the service does not
                ' run.
                If Me.CheckBConfig() Then
                    Me.m_Stopped = False
                    If (Not Me.Debug) Then
                        ' Due time and period are both GetTimer() milliseconds, so the first run
                        ' comes one interval after start.
                        Me.Tmr = New Threading.Timer(Me.OnTime, Nothing, Me.GetTimer(), Me.GetTimer())
                    Else
                        ' In Debug a Timers.Timer is used instead. It fires once for each Start,
                        ' and its handler starts it again after each elaboration, so a tick queued
                        ' while one runs cannot start another and runs never overlap.
                        Me.TmrDebug = New Timers.Timer() With {.AutoReset = False}
                        ' Interval must be greater than zero, or the assignment throws and
                        ' StartService returns False.
                        Me.TmrDebug.Interval = Me.GetTimer()
                        AddHandler Me.TmrDebug.Elapsed, AddressOf Me.TmrDebug_Elapsed
                        Me.TmrDebug.Enabled = True
                        Me.TmrDebug.Start()
                    End If
                    BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.INFORMATION, Me.ServiceNameFull, "IL SERVIZIO E' STATO STARTATO.", Me.ConfigLog, 0)
                Else
                    Return False
                End If

                If args IsNot Nothing Then
                    Me.Args = args.ToList()
                End If

                Return True
            Catch ex As Exception
                BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.ERROR, Me.ServiceNameFull, ex.Source & ":" & ex.Message, Me.ConfigLog, 0)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Ferma il servizio notturno
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub StopService()

            ' Debug must hold the same value as at StartService, because it decides which of the
            ' two timers is disposed. A run in progress sees m_Stopped and starts no new timer.
            Me.m_Stopped = True
            If (Not Me.Debug) Then
                If Not Me.Tmr Is Nothing Then
                    Me.Tmr.Dispose()
                    Me.Tmr = Nothing
                End If
            Else
                If Not Me.TmrDebug Is Nothing Then
                    Me.TmrDebug.Dispose()
                    Me.TmrDebug = Nothing
                End If
            End If

            BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.INFORMATION, Me.ServiceNameFull, "IL SERVIZIO E' STATO STOPPATO.", Me.ConfigLog, 0)

        End Sub

        ''' <summary>
        ''' Crea la connessione verso il database
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InitConnection() As Boolean
            Try

                ' The connection is created from the SetDB passed to the constructor.
                Me.Cnn = New BData.BConnection(Me.SetDB)

                If Not Me.Cnn Is Nothing Then Me.Cnn.ApriDatabase()
                Return True

            Catch ex As Exception
                BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.ERROR, Me.ServiceNameFull, ex.Source & ":" & ex.Message, Me.ConfigLog, 0)
                Return False
            Finally
                ' This runs on success as well, so the database is always left closed after the
                ' check.
                Me.Cnn.ChiudiDatabase()
            End Try
        End Function

        ''' <summary>
        ''' se il servizio è in Debug, questa procedura non viene eseguita, in caso contrario 
        ''' crea un timer sincrono che gestisce la schedulazione dell'attività del servizio
        ''' </summary>
        ''' <param name="State"></param>
        ''' <remarks></remarks>
        Private Sub Tmr_Elapsed(ByVal State As Object)
            ' The timer is disposed before Elaboration and rebuilt afterwards. The next run is
            ' therefore measured from the end of this one. For example, with 60000 ms and a 10 s
            ' run, starts fall 70 s apart.
            ' Only the callback that takes the timer goes on. A tick queued before the timer was
            ' disposed finds Tmr Nothing and leaves at once: it starts no elaboration, raises no
            ' ElaborationFinished and builds no second timer.
            Dim Corrente As Threading.Timer = Threading.Interlocked.Exchange(Me.Tmr, Nothing)
            If Corrente Is Nothing Then Return
            Try
                If (Not Corrente Is Nothing) Then
                    ' Disposing first stops periodic ticks from starting a second elaboration
                    ' while this one runs.
                    Corrente.Dispose()
                    ' The TimeSpan passed is the time of day, not an elapsed duration.
                    RaiseEvent ElaborationStarted(Me, Now.TimeOfDay)
                    Me.m_IsExecuting = True
                    Me.Elaboration()
                End If

            Catch ex As Exception
                BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.ERROR, Me.ServiceNameFull, ex.Source & ":" & ex.Message, Me.ConfigLog, 0)
            Finally
                Me.m_IsExecuting = False
                ' GetTimer is read again on every run, so a derived class can change the interval
                ' between elaborations.
                If Not Me.m_Stopped Then Me.Tmr = New Threading.Timer(Me.OnTime, Nothing, Me.GetTimer(), Me.GetTimer())
                RaiseEvent ElaborationFinished(Me, Now.TimeOfDay)
            End Try
        End Sub

        ''' <summary>
        ''' Se il servizio è in Debug, questa procedura viene eseguita e gestisce
        ''' due progettualità:
        ''' 1) Fornisce una sorta di timer sincrono per fornire la schedulazione del servizio.
        '''    La ragione di questo comportamento sta nel fatto che le procedure in stato di 
        '''    Debug, hanno un comportamento in qualche modo Bipolar. Se fanno qualcosa, lo 
        '''    stanno facendo test; pertanto va spezzata in maniera sincrona l'elaborazione
        '''    In caso di procedura Asyncrona, le richieste successive che troverano il 
        '''    servizio in esecuzione, lo andranno ad rifare per poi fermarsi.
        ''' 
        '''2) Schedula effetti
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub TmrDebug_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)

            Try

                ' Stopping the timer before Elaboration keeps the next Elapsed from firing until
                ' this run has finished.
                If Not Me.TmrDebug Is Nothing Then
                    Me.TmrDebug.Stop()
                    BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.DEBUG, Me.ServiceNameFull, "Start elaboration " + Now.TimeOfDay.ToString("hh\:mm\:ss"), Me.ConfigLog, 0)
                    Me.m_IsExecuting = True
                    RaiseEvent ElaborationStarted(Me, Now.TimeOfDay)
                    Me.Elaboration()
                End If
            Catch ex As Exception
                BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.ERROR, Me.ServiceNameFull, ex.Source & ":" & ex.Message, Me.ConfigLog, 0)
            Finally
                BLog.BLogTracer.WriteLog(BEnumerations.eSeverity.DEBUG, Me.ServiceNameFull, "Finished elaboration " + Now.TimeOfDay.ToString("hh\:mm\:ss"), Me.ConfigLog, 0)
                Me.m_IsExecuting = False
                RaiseEvent ElaborationFinished(Me, Now.TimeOfDay)
                ' The timer restarts only after ElaborationFinished, so the next run comes one
                ' full Interval after this one ends; a stopped service starts no new run.
                If Not Me.m_Stopped Then Me.TmrDebug.Start()
            End Try

        End Sub


        ''' <summary>
        ''' True only while Elaboration runs, and reset in both handlers' Finally blocks.
        ''' </summary>
        Private m_IsExecuting As Boolean

        ''' <summary>
        ''' Set by StopService, cleared by StartService.
        ''' </summary>
        Private m_Stopped As Boolean

        Public ReadOnly Property IsExecuting As Boolean
            Get
                Return Me.m_IsExecuting
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Classe generica che modella il file di impostazione
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    <TypeConverter(GetType(BUtility.UIDesigner.BTypeConverter))>
    Public MustInherit Class BBaseSetting

        ''' <summary>
        ''' Newtonsoft serializes only public members by default, so these private fields stay out
        ''' of the file whether or not they are marked.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnoreAttribute()>
        Private Filename As String = ""

        <Newtonsoft.Json.JsonIgnoreAttribute()>
        Private _Instance As Object = Nothing

        <Newtonsoft.Json.JsonIgnoreAttribute()>
        Private BAss As Reflection.Assembly = Nothing

        Private _BFile As EllaNix.BIO.BFile = Nothing

        <Newtonsoft.Json.JsonIgnoreAttribute()>
        Private _IsNothing As Boolean = True


        ''' <summary>
        ''' Permette di mappare le impostazioni obbligatorie nel caso non fossero indicate correttamente all'interno del file
        ''' </summary>
        ''' <remarks></remarks>
        MustOverride Sub MappingDataDefault()

        ''' <summary>
        ''' Mappa l'oggetto impostato da JSON alla specifica classe
        ''' </summary>
        ''' <param name="Obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        MustOverride Function ToObjType(Obj As JObject) As Object


        ''' <summary>
        ''' ass must be the assembly that defines the derived class, because SetValue resolves the
        ''' type by name inside it.
        ''' </summary>
        Sub New(Filename As String, ass As Reflection.Assembly)
            Me.BFile = New EllaNix.BIO.BFile(Filename)
            Me.BAss = ass
        End Sub

        ''' <summary>
        ''' File di impostazione
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnoreAttribute>
        Public Property BFile As EllaNix.BIO.BFile
            Get
                Return _BFile
            End Get
            Set(value As EllaNix.BIO.BFile)
                _BFile = value
            End Set
        End Property

        ''' <summary>
        ''' True se l'oggetto non è stato indizializzato correttamente.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnoreAttribute>
        Public ReadOnly Property IsNothing As Boolean
            Get
                Return _IsNothing
            End Get
        End Property

        ''' <summary>
        ''' Permette di aggiornare il file di configurazione selezionato con i valori delle properties
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Update() As Boolean

            ' Writes every public property not marked JsonIgnore, indented, replacing the whole
            ' file content.
            Me.BFile.ContentString = Json.JsonConvert.SerializeObject(Me, Json.Formatting.Indented)

            Return Me.BFile.WriteContentString()

        End Function

        ''' <summary>
        ''' Permette di inizializzare alcuni propertis dell'oggetto
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Load() As Boolean
            ' ReadBFile returns True on both branches, so IsNothing becomes False even when only
            ' defaults were applied.
            Me._IsNothing = Not Me.ReadBFile()
            Return True
        End Function

        ''' <summary>
        ''' A missing or unreadable file falls back to MappingDataDefault instead of failing.
        ''' </summary>
        Private Function ReadBFile() As Boolean

            If (Not Me.BFile Is Nothing) AndAlso (Not Me.BFile.IsNothing) AndAlso (Me.BFile.Exist) Then

                ' The content must be a JSON object. DeserializeObject without a type returns a
                ' JToken, and the conversion to JObject fails for arrays or plain values.
                Dim jsFileContent As JObject = Json.JsonConvert.DeserializeObject(BFile.ContentString)

                ' ToObjType builds an instance of the derived type, from which SetValue copies the
                ' marked properties.
                SetValue(ToObjType(jsFileContent))

            Else
                MappingDataDefault()
            End If

            Return True
        End Function


        ''' <summary>
        ''' Permette di valorizzare delle properties dell'oggeto in base a quelle dell'oggetto passato
        ''' </summary>
        ''' <param name="objs"></param>
        ''' <remarks></remarks>
        Private Sub SetValue(objs As Object)

            ' _Instance must be set before this runs, which Initzialize does. It is used so
            ' reflection sees the concrete derived type, not BBaseSetting.
            Dim Rfl As EllaNix.BReflections.BReflection = New EllaNix.BReflections.BReflection(Me._Instance.GetType.ToString(), Me.BAss)

            If (Not Rfl.IsNothing) Then

                For Each pInfo As System.Reflection.PropertyInfo In Rfl.Properties

                    ' A Nothing result means the property has no BFieldSetting attribute.
                    Dim bField As Boolean? = EllaNix.BReflections.BReflection.GetAttribute(pInfo, BAttributes.ModBAttributes.eBAttributes.BFieldSettingAttribute)

                    ' Only properties marked BFieldSetting(True) are copied. The rest keep their
                    ' current values.
                    If bField.HasValue AndAlso bField.Value Then
                        ' The property is looked up by name on the reflected type, so objs must be
                        ' of that same type.
                        Dim value = Rfl.GetProperty(pInfo.Name).GetValue(objs)
                        pInfo.SetValue(Me._Instance, value, Nothing)
                    End If

                Next

            End If

        End Sub

        ''' <summary>
        ''' Permette di inizializzare la classe indicata come setting 
        ''' </summary>
        ''' <param name="Obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Shared Function Initzialize(ByRef Obj As BBaseSetting) As BBaseSetting
            ' The object is its own instance, so SetValue reflects on and writes to the very
            ' object being returned.
            Obj._Instance = Obj
            If Obj.Load() Then
                Return Obj
            Else
                Return Nothing
            End If
        End Function

    End Class

End Namespace
