Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.Common
Imports System.Data.OleDb
Namespace BData
    ''' <summary>
    ''' Keeps one ADO.NET connection for each supported provider (OLE DB, SQL Server client, ODBC),
    ''' and only the field matching Setting.Provider is used. Each public operation first calls
    ''' VerificaConnessione to open that connection if needed. It then binds the connection and any
    ''' active transaction to a bCommand, copies in the pending parameters and runs the command. A
    ''' Finally block then clears the pending parameters and closes the connection only if that same
    ''' call opened it. Errors are either rethrown or recorded in ExceptionList, depending on the
    ''' member.
    ''' </summary>
    Public Class BConnection

        Implements IDisposable
        ''' <summary>
        ''' Connection fields for each provider. ApriDatabase creates them, and ChiudiDatabase sets
        ''' them back to Nothing after closing. Changing Setting to another provider leaves the
        ''' previous provider's field untouched, because every member switches on the current
        ''' provider only.
        ''' </summary>
        Private m_Cnn As OleDbConnection
        Private m_CnnSQL As SqlConnection
        Private m_CnnODBC As OdbcConnection
        Private m_dta As OleDbDataAdapter
        Private m_dtaSQL As SqlDataAdapter
        Private m_dtaODBC As OdbcDataAdapter
        ''' <summary>
        ''' Transaction fields for each provider. BeginTrans sets them, and the private execute
        ''' helpers attach them to every command. Only EndTrans and Dispose set them back to
        ''' Nothing; CommitTrans and RollBackTrans leave them assigned.
        ''' </summary>
        Private m_Trans As OleDbTransaction
        Private m_TransSQL As SqlTransaction
        Private m_TransOdbc As OdbcTransaction
        Private m_Stato As ConnectionState
        ''' <summary>
        ''' Pending parameters, keyed by parameter name and kept in insertion order. LeggiParametri
        ''' copies them into the next command, and every execute or open path then drops them with
        ''' ClearParameter. They therefore apply to exactly one operation.
        ''' </summary>
        Private m_Param As Collection
        ''' <summary>
        ''' Set by BeginTrans to whether it had to open the connection. EndTrans reads it so that a
        ''' transaction closes the connection only when the transaction opened it.
        ''' </summary>
        Private ChiudiDBOnTrans As Boolean = False
        Private disposedValue As Boolean = False
        Private m_Setting As BSettingDatabase
        ''' <summary>
        ''' Created lazily on the first recorded error, so ExceptionList returns Nothing until
        ''' something has failed. Entries accumulate across calls until AddException is called with
        ''' ClearList = True.
        ''' </summary>
        Private m_Ex As List(Of Exception)

        'Costruttore senza parametri per le connessioni nell'applicazione centrale
        Public Sub New()
            ' m_Setting has no initializer, so this check always passes in a constructor. The
            ' instance gets default settings with the OLE DB provider.
            If m_Setting Is Nothing Then
                m_Setting = New BSettingDatabase("MS ACCESS", BEnumerations.eDataProvider.OLEDB_PROVIDER, "'", "#", "%", "_", "MM/dd/yyyy", "HH:mm")
            End If
        End Sub
        Public Sub New(ByVal NomeServer As String, ByVal NomeDB As String, ByVal Utente As String, ByVal Password As String)
            ' The provider and connection string for this instance come entirely from the
            ' BSettingDatabase built from these four values.
            If m_Setting Is Nothing Then
                m_Setting = New BSettingDatabase(NomeServer, NomeDB, Utente, Password)
            End If
        End Sub
        Public Sub New(ByVal objSet As BSettingDatabase)
            ' Rejecting Nothing here and in the Setting setter keeps m_Setting non-null for the
            ' life of the instance until Dispose. Almost every member dereferences
            ' m_Setting.Provider, so after Dispose those members raise NullReferenceException.
            If objSet Is Nothing Then
                Throw New BExceptions.BErrorSettingDB
            End If
            m_Setting = objSet

        End Sub
        ''' <summary>
        ''' Transactions are disposed before ChiudiDatabase closes the connection. ChiudiDatabase
        ''' still reads m_Setting.Provider, so m_Setting must be cleared only after it runs.
        ''' disposedValue makes a second Dispose call do nothing.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not m_Trans Is Nothing Then
                        m_Trans.Dispose()
                        m_Trans = Nothing
                    End If
                    If Not m_TransSQL Is Nothing Then
                        m_TransSQL.Dispose()
                        m_TransSQL = Nothing
                    End If
                    If Not m_TransOdbc Is Nothing Then
                        m_TransOdbc.Dispose()
                        m_TransOdbc = Nothing
                    End If
                    If Not m_Param Is Nothing Then
                        m_Param.Clear()
                        m_Param = Nothing
                    End If
                    ChiudiDatabase()
                End If
                m_Setting = Nothing
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#Region " Propietà e funzioni "

        'RESTITUISCE O IMPOSTA L'OGGETTO IMPOSTAZIONGI DELLA CONNESSIONE
        Public Property Setting() As BSettingDatabase
            Get
                Return m_Setting
            End Get
            Set(ByVal Value As BSettingDatabase)
                ' Replacing the settings does not close or reopen anything. The next
                ' VerificaConnessione works with the connection field of the new provider, and an
                ' already open connection of the old provider stays as it was.
                If Value Is Nothing Then
                    Throw New BExceptions.BErrorSettingDB
                End If

                m_Setting = Value
            End Set
        End Property

        'Restitui la connession a database
        Public ReadOnly Property Connection() As IDbConnection
            Get
                ' Returns Nothing before the first ApriDatabase and after ChiudiDatabase, because
                ' closing also clears the field. It also returns Nothing for a provider value
                ' outside the three handled cases.
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        Return m_Cnn
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        Return m_CnnODBC
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        Return m_CnnSQL
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property


        'Restituisce l'oggetto transizione
        <Obsolete("Proprieta non più supportata. Utilizzare la proprietà Transaction")>
        Public ReadOnly Property Transiction() As Object
            Get
                ' Same lookup as Transaction, but typed as Object. Callers must cast the result to
                ' the provider-specific type themselves.
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        Return m_Trans
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        Return m_TransOdbc
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        Return m_TransSQL
                    Case Else
                        Return Nothing
                End Select

            End Get
        End Property
        'Restituisce l'oggetto transizione
        Public ReadOnly Property Transaction() As IDbTransaction
            Get
                ' Non-Nothing only between BeginTrans and EndTrans for the current provider.
                ' InsertDT uses this value when no explicit SqlTransaction is passed.
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        Return m_Trans
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        Return m_TransOdbc
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        Return m_TransSQL
                    Case Else
                        Return Nothing
                End Select

            End Get
        End Property

        'Restituisce lo stato della connessione
        Public ReadOnly Property Stato() As ConnectionState
            Get
                ' A connection field that is still Nothing is reported as Closed. Callers can
                ' therefore query the state before anything has been opened, without a null check.
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        If Not m_Cnn Is Nothing Then
                            Return m_Cnn.State
                        Else
                            Return ConnectionState.Closed
                        End If
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        If Not m_CnnODBC Is Nothing Then
                            Return m_CnnODBC.State
                        Else
                            Return ConnectionState.Closed
                        End If
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        If Not m_CnnSQL Is Nothing Then
                            Return m_CnnSQL.State
                        Else
                            Return ConnectionState.Closed
                        End If
                    Case Else
                        Return ConnectionState.Closed
                End Select
            End Get
        End Property

        Public Property Parameters() As Collection
            Get
                ' Reading the property creates the collection on demand, so Parameters.Add works
                ' immediately. Each execute clears m_Param afterwards, however, so a reference
                ' kept from an earlier read is no longer the collection the next command will
                ' read.
                If m_Param Is Nothing Then
                    m_Param = New Collection
                End If

                Return m_Param
            End Get
            Set(ByVal Value As Collection)
                m_Param = Value
            End Set
        End Property


        ''' <summary>
        ''' May return Nothing when no error has been recorded yet. Check for Nothing before reading
        ''' Count.
        ''' </summary>
        Public ReadOnly Property ExceptionList As List(Of Exception)
            Get
                Return m_Ex
            End Get
        End Property

#End Region


#Region " Apertura e chiusura database "

        ''' <summary>
        ''' A new connection object is created whenever the current one is missing or in any state
        ''' other than Open, so a Broken connection is replaced rather than reopened. An Open
        ''' connection is left as it is, and an unknown provider does nothing.
        ''' </summary>
        Public Sub ApriDatabase()

            Select Case m_Setting.Provider
                Case BEnumerations.eDataProvider.ODBC_PROVIDER
                    'DSN standard ODBC 
                    If m_CnnODBC Is Nothing OrElse m_CnnODBC.State <> ConnectionState.Open Then
                        m_CnnODBC = New OdbcConnection(m_Setting.ConnectionString)
                        m_CnnODBC.Open()
                    End If
                Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                    'Modifica la connessione al database per i provider OLEDB
                    If m_Cnn Is Nothing OrElse m_Cnn.State <> ConnectionState.Open Then
                        m_Cnn = New OleDbConnection(m_Setting.ConnectionString)
                        m_Cnn.Open()
                    End If
                Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                    If m_CnnSQL Is Nothing OrElse m_CnnSQL.State <> ConnectionState.Open Then
                        m_CnnSQL = New SqlConnection(m_Setting.ConnectionString)
                        m_CnnSQL.Open()
                    End If
            End Select

        End Sub

        'Chiude l'aperura della conessione al database
        Public Sub ChiudiDatabase()

            ' Only a connection whose State is Open is closed and cleared. A connection in any
            ' other state keeps its field, and ApriDatabase later replaces it. Only the current
            ' provider's field is touched, and transactions are not disposed here.
            Select Case m_Setting.Provider
                Case BEnumerations.eDataProvider.ODBC_PROVIDER
                    If Not m_CnnODBC Is Nothing Then
                        If m_CnnODBC.State = ConnectionState.Open Then
                            m_CnnODBC.Close()
                            m_CnnODBC = Nothing
                        End If
                    End If
                Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                    'Modifica la connessione al database per i provider OLEDB
                    If Not m_Cnn Is Nothing Then
                        If m_Cnn.State = ConnectionState.Open Then
                            m_Cnn.Close()
                            m_Cnn = Nothing
                        End If
                    End If
                Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                    If Not m_CnnSQL Is Nothing Then

                        If m_CnnSQL.State = ConnectionState.Open Then
                            m_CnnSQL.Close()
                            m_CnnSQL = Nothing
                        End If
                    End If
            End Select

        End Sub

        'Crea una copia di connessione
        Public Function Clone() As BConnection
            ' The parameterless constructor first builds default OLE DB settings, which are
            ' immediately replaced by a clone of this instance's settings. The copy starts with no
            ' open connection, transaction, parameters or recorded errors.
            Dim MyClone As New BConnection
            MyClone.Setting = Me.Setting.Clone

            Return MyClone
        End Function

#End Region

#Region " Esegui sql senza restituire record set "
        'Private funzione per il mattone della 
        'funzione Execute
        Private Function _ExecuteNonQuery(ByVal mbcmd As bCommand, ByVal SqlCommand As String) As Integer
            ' Shared core of both ExecuteNonQuery overloads. chiudi records whether this call
            ' opened the connection, so the Finally block closes it only in that case. Inside
            ' BeginTrans the connection is already open, so chiudi stays False and the
            ' transaction's connection survives the statement.
            Dim chiudi As Boolean = False
            Dim RigheAggiornate As Integer
            Try
                ' If opening throws, chiudi keeps its False value. The Finally block then skips
                ' ChiudiDatabase and only clears the pending parameters.
                chiudi = VerificaConnessione()

                ' The connection is assigned again here because the caller built the bCommand
                ' before VerificaConnessione ran. At that point the field could still be Nothing,
                ' or an object that ApriDatabase has since replaced with a new one.
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbcmd.Connection = m_Cnn
                        If Not m_Trans Is Nothing Then
                            mbcmd.Transiction = m_Trans
                        End If
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbcmd.Connection = m_CnnODBC
                        If Not m_TransOdbc Is Nothing Then
                            mbcmd.Transiction = m_TransOdbc
                        End If
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbcmd.Connection = m_CnnSQL
                        If Not m_TransSQL Is Nothing Then
                            mbcmd.Transiction = m_TransSQL
                        End If
                End Select

                'Leggo i parametri della connessione cercandoli nella propietà 
                'paramters, prima di eseguire lo script SQL
                mbcmd.ClearParameter()
                LeggiParametri(mbcmd)

                ' The count returned is whatever bCommand.ExecuteNonQuery reports for the
                ' statement, and it is passed back unchanged to the public overloads.
                RigheAggiornate = mbcmd.ExecuteNonQuery()

            Catch ex As Exception
                Throw ex
            Finally
                ' Runs on success and failure alike, so parameters added before a failed call are
                ' gone and must be added again before retrying.
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If

            End Try
            Return RigheAggiornate
        End Function

        'Esegue lo script che non restituisce valore
        Public Function ExecuteNonQuery(ByVal SQLCommand As String, Optional ByVal CommandTimeout As Integer = 30) As Integer
            ' Builds the command with the provider's current connection field, which may still be
            ' Nothing; _ExecuteNonQuery rebinds it after opening. With an unrecognised provider
            ' mbCMD stays Nothing and the next line throws, and that exception is rethrown. The
            ' Finally block disposes the command on every path.
            Dim mbCMD As bCommand = Nothing

            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.Timeout = CommandTimeout
                Return _ExecuteNonQuery(mbCMD, SQLCommand)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try

        End Function

        'Esegue lo script che non restituisce valore con il tipo di comando indicato
        Public Function ExecuteNonQuery(ByVal SQLCommand As String, ByVal TipoComando As CommandType, Optional ByVal CommandTimeout As Integer = 30) As Integer
            ' Same flow as the previous overload, plus a command type. With
            ' CommandType.StoredProcedure, SQLCommand is taken as a procedure name and the pending
            ' parameters become its arguments.
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.Timeout = CommandTimeout
                mbCMD.CommandType = TipoComando

                Return _ExecuteNonQuery(mbCMD, SQLCommand)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function
#End Region


#Region " Execute restituendo un DataReader "

        ''' <summary>
        ''' Shared core of the Execute overloads, returning an open reader. A connection opened by
        ''' this call must outlive the method, so CommandBehavior.CloseConnection is added and
        ''' ownership passes to the reader. For example, Default (0) Or CloseConnection (32) gives
        ''' 32. The caller must close the reader to release that connection. An already open
        ''' connection is not closed when the reader closes.
        ''' </summary>
        Private Function _Execute(ByRef mbCmd As bCommand, ByVal SqlCommand As String, ByVal TipoComando As CommandBehavior) As BDataReader
            Dim chiudi As Boolean = False

            Try
                'Apro la connessione se necessario
                chiudi = VerificaConnessione()

                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCmd.Connection = m_Cnn
                        If Not m_Trans Is Nothing Then
                            mbCmd.Transiction = m_Trans
                        End If
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCmd.Connection = m_CnnODBC
                        If Not m_TransOdbc Is Nothing Then
                            mbCmd.Transiction = m_TransOdbc
                        End If
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCmd.Connection = m_CnnSQL
                        If Not m_TransSQL Is Nothing Then
                            mbCmd.Transiction = m_TransSQL
                        End If
                End Select

                'Leggo i parametri della connessione cercandoli nella propietà 
                'paramters, prima di eseguire lo script SQL
                LeggiParametri(mbCmd)

                ' A connection opened here stays open for the reader, which closes it on Close.
                If chiudi Then TipoComando = TipoComando Or CommandBehavior.CloseConnection
                Dim Reader As BDataReader = mbCmd.ExecuteReader(TipoComando)
                ' Clearing chiudi once the reader exists stops the Finally block from closing the
                ' connection under it. If ExecuteReader throws, chiudi is still True and the
                ' connection opened here is closed.
                chiudi = False
                Return Reader

            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If

            End Try

        End Function

        'Funzione richiamata dall'overloaded function execute che gestice una query 
        'di selezione senza transazioni
        Public Function Execute(ByVal SQLCommand As String, Optional ByVal CommandTimeout As Integer = 30) As BDataReader
            ' Uses CommandBehavior.Default, so only a connection opened by this call gets
            ' CloseConnection added in _Execute.
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.Timeout = CommandTimeout
                Return _Execute(mbCMD, SQLCommand, CommandBehavior.Default)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function

        'Funzione richiamata dall'overloaded function execute che gestice una query 
        'di selezione senza transazioni
        Public Function Execute(ByVal SQLCommand As String, ByVal ComportamentoComando As CommandBehavior, Optional ByVal CommandTimeout As Integer = 30) As BDataReader
            ' The caller's behavior flags, for example SingleRow or SequentialAccess, are kept,
            ' and _Execute combines them with CloseConnection when it opened the connection
            ' itself.
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select
                mbCMD.Timeout = CommandTimeout
                Return _Execute(mbCMD, SQLCommand, ComportamentoComando)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sets the command type before the timeout. Both must be on the bCommand before _Execute
        ''' runs it.
        ''' </summary>
        Public Function Execute(ByVal SQLCommand As String, ByVal TipoComando As CommandType, Optional ByVal CommandTimeout As Integer = 30) As BDataReader
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.CommandType = TipoComando
                mbCMD.Timeout = CommandTimeout
                Return _Execute(mbCMD, SQLCommand, CommandBehavior.Default)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Full overload: command type, behavior flags and timeout are all applied to the bCommand
        ''' before _Execute opens the connection and runs it.
        ''' </summary>
        Public Function Execute(ByVal SQLCommand As String, ByVal TipoComando As CommandType, ByVal ComportamentoComando As CommandBehavior, Optional ByVal CommandTimeout As Integer = 30) As BDataReader
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select
                '10/01/2009 - Deve rimanere fuori dal case x evitare sull'oggetto bCommand sull'overloaded function
                mbCMD.Timeout = CommandTimeout
                mbCMD.CommandType = TipoComando
                Return _Execute(mbCMD, SQLCommand, ComportamentoComando)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try

        End Function
#End Region

#Region " ExecuteScalar "

        'Funzione per gestire la ExecuteScalar
        Private Function _ExecuteScalar(ByRef mbCmd As bCommand) As Object
            ' Shared core of the ExecuteScalar overloads, following the same open, bind, copy
            ' parameters and run pattern as _ExecuteNonQuery. The value is fully read before the
            ' Finally block runs, so closing a connection opened here does not affect the returned
            ' result.
            Dim chiudi As Boolean = False

            Try
                'Apro la connessione se necessario
                chiudi = VerificaConnessione()

                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCmd.Connection = m_Cnn
                        If Not m_Trans Is Nothing Then
                            mbCmd.Transiction = m_Trans
                        End If
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCmd.Connection = m_CnnODBC
                        If Not m_TransOdbc Is Nothing Then
                            mbCmd.Transiction = m_TransOdbc
                        End If
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCmd.Connection = m_CnnSQL
                        If Not m_TransSQL Is Nothing Then
                            mbCmd.Transiction = m_TransSQL
                        End If
                End Select

                'Leggo i parametri della connessione cercandoli nella propietà 
                'paramters, prima di eseguire lo script SQL
                LeggiParametri(mbCmd)

                ' Returns whatever bCommand.ExecuteScalar yields. DammiCampoTbl relies on this
                ' value and treats only Nothing as "no value".
                Return mbCmd.ExecuteScalar

            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        'Funzione richiamata dall'overloaded function execute che gestice una query 
        'di selezione senza transazioni
        Public Function ExecuteScalar(ByVal SQLCommand As String, Optional ByVal CommandTimeout As Integer = 30) As Object
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider

                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.Timeout = CommandTimeout

                Return _ExecuteScalar(mbCMD)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function
        Public Function ExecuteScalar(ByVal SQLCommand As String, ByVal ComportamentoComando As CommandBehavior, Optional ByVal CommandTimeout As Integer = 30) As Object
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select
                mbCMD.Timeout = CommandTimeout
                Return _ExecuteScalar(mbCMD)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Same as the one-argument overload, with a command type such as StoredProcedure applied
        ''' to the bCommand before it runs.
        ''' </summary>
        Public Function ExecuteScalar(ByVal SQLCommand As String, ByVal TipoComando As CommandType, Optional ByVal CommandTimeout As Integer = 30) As Object
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.CommandType = TipoComando
                mbCMD.Timeout = CommandTimeout
                Return _ExecuteScalar(mbCMD)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Sets command type and timeout on the bCommand, then runs it through _ExecuteScalar.
        ''' </summary>
        Public Function ExecuteScalar(ByVal SQLCommand As String, ByVal TipoComando As CommandType, ByVal ComportamentoComando As CommandBehavior, Optional ByVal CommandTimeout As Integer = 30) As Object
            Dim mbCMD As bCommand = Nothing
            Try
                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_Cnn)
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnODBC)
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        mbCMD = New bCommand(m_Setting.Provider, SQLCommand, m_CnnSQL)
                End Select

                mbCMD.CommandType = TipoComando
                mbCMD.Timeout = CommandTimeout
                Return _ExecuteScalar(mbCMD)
            Catch ex As Exception
                Throw ex
            Finally
                If Not mbCMD Is Nothing Then
                    mbCMD.Dispose()
                    mbCMD = Nothing
                End If
            End Try

        End Function
#End Region

#Region " DIVERSO "

#Region " ApriDT DataTable "
        ''' <summary>
        ''' The connection is opened before BDataTable is constructed and closed afterwards only if
        ''' opened here. The constructor therefore receives this object with its connection open and
        ''' its pending parameters still set. The Finally block runs after the table has been built,
        ''' so clearing parameters there cannot affect it.
        ''' </summary>
        Public Function ApriDT _
        (ByVal SqlCommand As String, _
        Optional ByVal CommandTimeout As Integer = 30, _
        Optional ByVal ExecuteFillSchema As Boolean = True) As BDataTable
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                Return New BDataTable(SqlCommand, Me, CommandTimeout, ExecuteFillSchema)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Only StoredProcedure goes to the BDataTable constructor that takes a command type; every
        ''' other type falls back to the plain overload. In that nested call VerificaConnessione
        ''' returns False because the connection is already open, so only this outer call closes it.
        ''' </summary>
        Public Function ApriDT _
        (ByVal SqlCommand As String, _
        ByVal TipoComando As CommandType, _
        Optional ByVal CommandTimeout As Integer = 30, _
        Optional ByVal ExecuteFillSchema As Boolean = True) As BDataTable
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                If TipoComando = CommandType.StoredProcedure Then
                    Return New BDataTable(SqlCommand, Me, CommandType.StoredProcedure, CommandTimeout, ExecuteFillSchema)
                Else
                    Return ApriDT(SqlCommand, CommandTimeout, ExecuteFillSchema)
                End If
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Identical to the overload below except for argument order and defaults. ApriDT("SELECT
        ''' ...", True) resolves here and fills the schema by default, while ApriDT(True, "SELECT
        ''' ...") resolves below and does not.
        ''' </summary>
        Public Function ApriDT(ByVal SqlCommand As String, ByVal vReadOnly As Boolean, Optional ByVal CommandTimeout As Integer = 30, Optional ByVal ExecuteFillSchema As Boolean = True) As BDataTable
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                Return New BDataTable(SqlCommand, Me, vReadOnly, CommandTimeout, ExecuteFillSchema)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' ExecuteFillSchema defaults to False here, unlike the overload above where it defaults to
        ''' True, even though both build the same BDataTable.
        ''' </summary>
        Public Function ApriDT _
            (ByVal vReadOnly As Boolean, ByVal SqlCommand As String, _
            Optional ByVal ExecuteFillSchema As Boolean = False, _
            Optional ByVal CommandTimeout As Integer = 30) As BDataTable
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                Return New BDataTable(SqlCommand, Me, vReadOnly, CommandTimeout, ExecuteFillSchema)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Replaces any pending parameters with Params and always runs SqlCommand as a stored
        ''' procedure, with a 30 timeout and schema fill. AddParameter copies only each parameter's
        ''' name and value into a new provider-specific parameter. A parameter that cannot be added,
        ''' such as a duplicate name, is recorded in ExceptionList and not thrown.
        ''' </summary>
        Public Function ApriDT _
        (ByVal SqlCommand As String, _
        ByVal ParamArray Params() As IDbDataParameter) As BDataTable

            Dim chiudi As Boolean = False

            Try
                chiudi = VerificaConnessione()
                ClearParameter()
                AddParameter(Params)
                Return New BDataTable(SqlCommand, Me, CommandType.StoredProcedure, 30, True)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Same as the previous overload except that the caller supplies the timeout.
        ''' </summary>
        Public Function ApriDT _
        (ByVal SqlCommand As String, _
        ByVal CommandTimeout As Integer, ByVal ParamArray Params() As IDbDataParameter) As BDataTable

            Dim chiudi As Boolean = False

            Try
                chiudi = VerificaConnessione()
                ClearParameter()
                AddParameter(Params)
                Return New BDataTable(SqlCommand, Me, CommandType.StoredProcedure, CommandTimeout, True)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try

        End Function

#End Region

#Region " ApriDS DataSet "

        'Crea un DataSet partendo da una stored procedure
        'che ne il prende il nome
        Public Function ApriDS(ByVal SPName As String, _
        Optional ByVal CommandTimeout As Integer = 30) As BDataSet
            ' Builds the data set from the procedure name, using whatever parameters were added
            ' before the call. They are cleared afterwards whether or not construction succeeds.
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                Return New BDataSet(SPName, Me, CommandTimeout)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Only ParameterName and Value are taken from each SqlParameter, so direction, type and
        ''' size are lost. AddParameter builds the new parameter for the configured provider, which
        ''' may be OLE DB or ODBC even though the inputs are SqlParameter objects. The timeout is
        ''' fixed at 30.
        ''' </summary>
        Public Function ApriDS(ByVal SPName As String, _
        ByVal ParamArray Params As SqlClient.SqlParameter()) As BDataSet
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                ClearParameter()
                For Each sp As SqlParameter In Params
                    AddParameter(sp.ParameterName, sp.Value)
                Next
                Return New BDataSet(SPName, Me, 30)
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function
#End Region

#Region "Apertura Tabella DataViwe "
        ''' <summary>
        ''' The table is opened read-only, and the view also disables delete, insert and edit,
        ''' whatever the table would allow.
        ''' </summary>
        Public Function ApriDV(ByVal SqlCommand As String, Optional ByVal CommandTimeout As Integer = 30) As DataView
            Dim dtb As BDataTable = Nothing
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                'apro la dataTable in sola lettura
                dtb = New BDataTable(SqlCommand, Me, True, CommandTimeout, True)
                Return New DataView(dtb) With {.AllowDelete = False, .AllowNew = False, .AllowEdit = False}
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If Not dtb Is Nothing Then
                    dtb.Dispose()
                    dtb = Nothing
                End If
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' The view's permissions follow vReadOnly: True turns off all three operations, and False
        ''' turns all three on.
        ''' </summary>
        Public Function ApriDV(ByVal SqlCommand As String, ByVal vReadOnly As Boolean, Optional ByVal CommandTimeout As Integer = 30) As DataView
            Dim dtb As BDataTable = Nothing
            Dim chiudi As Boolean = False
            Try
                chiudi = VerificaConnessione()
                dtb = New BDataTable(SqlCommand, Me, vReadOnly, CommandTimeout, True)
                Return New DataView(dtb) With {.AllowDelete = Not vReadOnly, .AllowNew = Not vReadOnly, .AllowEdit = Not vReadOnly}
            Catch ex As Exception
                Throw ex
            Finally
                ClearParameter()
                If Not dtb Is Nothing Then
                    dtb.Dispose()
                    dtb = Nothing
                End If
                If chiudi Then
                    ChiudiDatabase()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads no data. The view's permissions mirror the table's SolaLettura flag, so a
        ''' read-only table gives a view that refuses delete, insert and edit.
        ''' </summary>
        Public Function ApriDV(ByVal mbDt As BDataTable) As DataView
            Return New DataView(mbDt) With {.AllowDelete = Not mbDt.SolaLettura, .AllowNew = Not mbDt.SolaLettura, .AllowEdit = Not mbDt.SolaLettura}
        End Function

#End Region


#Region " DATA TABLE DA FILE "
        'Restituisce una data table riempita con i dati di un file
        Public Function ApriDT(ByVal PathFile As String, ByVal Separatore As String) As BDataTable
            ' Loads delimited text from a path. The first line supplies the column names and every
            ' later line becomes a row of string values. Each Separatore is first replaced by "|"
            ' and the line is then split on "|". A literal "|" in the data therefore also splits:
            ' with ";" the line "a;b|c" gives three fields. A missing file returns an empty table
            ' with no columns. An empty Separatore makes String.Replace throw.
            Dim vFile As IO.StreamReader
            Dim Riga As Array
            Dim vSep As Char = "|"c
            Dim vDT As New BDataTable
            Dim vCol As DataColumn
            Dim vNewRow As DataRow
            Dim i As Integer

            Try
                If IO.File.Exists(PathFile) Then
                    vFile = New IO.StreamReader(PathFile)

                    If vFile.Peek() <> -1 Then
                        'imposto lo schema della datatable copiando gli intelstazione
                        Riga = vFile.ReadLine().Replace(Separatore, vSep).Split(vSep)
                        'imposto lo schema della datatable in funzione della 
                        'prima riga
                        For i = 0 To Riga.Length - 1
                            ' Header names become column names, so two identical headers make
                            ' Columns.Add throw a DuplicateNameException.
                            vCol = New DataColumn(Riga(i))
                            vDT.Columns.Add(vCol)
                            vCol = Nothing
                        Next

                    End If

                    ' Peek returns -1 at end of stream. A trailing empty line still yields one row
                    ' whose first column holds an empty string.
                    Do While vFile.Peek <> -1
                        Riga = vFile.ReadLine().Replace(Separatore, vSep).Split(vSep)
                        vNewRow = vDT.NewRow
                        ' Fields fill columns by position. A line with fewer fields leaves the
                        ' remaining columns DBNull, and a line with more fields than headers
                        ' throws when Columns(i) is out of range.
                        For i = 0 To Riga.Length - 1
                            vNewRow(vDT.Columns(i)) = Riga(i)
                        Next
                        vDT.Rows.Add(vNewRow)
                    Loop
                    vFile.Close()
                End If

                Return vDT

            Catch exGen As Exception
                Throw exGen
            Finally
                ' Return has already evaluated vDT, so clearing the local variable here does not
                ' change the table handed back to the caller.
                vDT = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Parses fixed-width records described by Codifica, which is indexed 1 to Count. The
        ''' columns come from Codifica's field names, not from the file. Each field is cut at a
        ''' zero-based PosizioneCampo for LungCampo characters and converted by type. The fields are
        ''' then joined with Sep and split back into the row, and empty values become DBNull. Any
        ''' failure is rethrown with the current line number in the message.
        ''' </summary>
        Public Function ApriDT(ByVal PathFile As String, _
            ByVal Codifica As BCodificaTracciato) As Object

            Dim vFile As IO.StreamReader = Nothing
            Dim Riga() As Object
            Dim RigaTMP As String
            Dim vDT As New BDataTable
            Dim vCol As DataColumn
            Dim vNewRow As DataRow
            Dim i As Integer
            Dim RigaCorrente As Integer
            Dim vCampo As String
            Dim LineaTXT As String

            Try
                'inizializzo la cosa....
                ' Separator used only to join and split the fields read; the caller's layout stays
                ' as it is.
                Dim Sep As String = Codifica.SeparatoreCampo
                ' Sep only joins and splits the extracted fields inside this method. A value that
                ' itself contains Sep would be split into extra entries and shift the following
                ' columns.
                If Sep = "" Then
                    Sep = "■"
                End If

                For i = 1 To Codifica.Count
                    vCol = New DataColumn(Codifica(i).NomeCampo)
                    vDT.Columns.Add(vCol)
                    vCol = Nothing
                Next

                'Apertura file
                If IO.File.Exists(PathFile) Then
                    vFile = New IO.StreamReader(PathFile)
                    RigaCorrente = 0
                    Do While vFile.Peek <> -1

                        LineaTXT = vFile.ReadLine()
                        RigaTMP = ""
                        RigaCorrente += 1

                        ' Empty lines are skipped only when ClearEmptyRow is True. RigaCorrente
                        ' still counts them, so error messages report the physical line number.
                        If LineaTXT <> "" Or Codifica.ClearEmptyRow = False Then
                            For i = 1 To Codifica.Count
                                'estraggo il campo
                                If Len(LineaTXT) <= Codifica(i).PosizioneCampo Then
                                    vCampo = ""
                                Else
                                    If Codifica(i).PosizioneCampo + Codifica(i).LungCampo > Len(LineaTXT) Then
                                        vCampo = LineaTXT.Substring(Codifica(i).PosizioneCampo)
                                    Else
                                        vCampo = LineaTXT.Substring(Codifica(i).PosizioneCampo, Codifica(i).LungCampo)
                                    End If

                                    With Codifica(i)
                                        Select Case .TipoDatoCampo
                                            Case BEnumerations.eTipoDatoCodificaTracciato.TESTO
                                                vCampo = vCampo.Trim

                                            Case BEnumerations.eTipoDatoCodificaTracciato.DATA

                                                ' Blank dates and all-zero dates such as "00000000"
                                                ' (Val gives 0) become "" and later DBNull. Any
                                                ' other value is converted by Codifica's
                                                ' CodificaData.
                                                If Trim(vCampo) = "" Or Val(vCampo) = 0 Then
                                                    vCampo = ""
                                                Else
                                                    vCampo = .CodificaData(vCampo)
                                                End If
                                            Case BEnumerations.eTipoDatoCodificaTracciato.NUMERICO

                                                Select Case .FormatoCampo
                                                    Case BEnumerations.eFormatoCampoCodificaTracciato.ZERI_INIZIALI
                                                        ' Leading zeros are dropped by going through Double,
                                                        ' and the result is turned back into a string with
                                                        ' the current culture: "000123" becomes "123". A
                                                        ' blank field, or one whose first character has code
                                                        ' 0, becomes "0".
                                                        If vCampo.Trim = "" Or Asc(vCampo) = 0 Then
                                                            vCampo = "0"
                                                        Else
                                                            vCampo = CDbl(vCampo)
                                                        End If
                                                    Case BEnumerations.eFormatoCampoCodificaTracciato.ZERI_INIZIALI_VIRGOLA_VIRTUALE
                                                        If vCampo.Trim = "" Then
                                                            vCampo = "0"
                                                        Else
                                                            ' Inserts a comma before the last NumeroDecimali
                                                            ' digits, then converts. With NumeroDecimali 2,
                                                            ' "0012345" becomes "00123,45" and then 123.45. CDbl
                                                            ' uses the current culture, so the comma is read as
                                                            ' the decimal mark only where the culture uses one.
                                                            ' A non-blank field shorter than NumeroDecimali
                                                            ' makes Substring throw, which is reported with its
                                                            ' line number.
                                                            vCampo = vCampo.Substring(0, vCampo.Length - .NumeroDecimali) & "," & vCampo.Substring(vCampo.Length - .NumeroDecimali)
                                                            vCampo = CDbl(vCampo)
                                                        End If

                                                End Select

                                        End Select

                                    End With
                                End If

                                If i = 1 Then
                                    RigaTMP = vCampo
                                Else
                                    RigaTMP = RigaTMP & Sep & vCampo
                                End If

                            Next
                            ' StringSplitOptions.None keeps empty entries, so the Nth value still
                            ' lines up with the Nth column defined from Codifica.
                            Riga = RigaTMP.Split(New String() {Sep}, StringSplitOptions.None)
                            vNewRow = vDT.NewRow
                            For i = 0 To Riga.Length - 1

                                ' Empty strings, which come from blank, past-the-end or zero-date
                                ' fields, are stored as DBNull rather than "".
                                If Riga(i) = "" Then
                                    vNewRow(i) = DBNull.Value
                                Else
                                    vNewRow(i) = Riga(i)
                                End If

                            Next
                            vDT.Rows.Add(vNewRow)
                        End If
                    Loop

                End If

                Return vDT

            Catch exGen As Exception
                ' The new message has the form "Errore riga N:" followed by the original message,
                ' where N is the count of lines read so far.
                Throw New Exception("Errore riga " & RigaCorrente & ":" & exGen.Message)
            Finally
                vDT = Nothing
                ' The reader is closed here on success and on failure alike.
                If Not vFile Is Nothing Then
                    vFile.Close()
                    vFile.Dispose()
                    vFile = Nothing
                End If
            End Try
        End Function

        'Restituisce una data table riempita con i dati di un file
        Public Function ApriDT(ByVal f As BIO.BFile, ByVal Separatore As String, ByVal OnlyHeader As Boolean) As BDataTable
            ' Same parsing rules as the path-based delimited reader, but the source is the byte
            ' array in f.Content, read with Encoding.Default. That is the system ANSI code page on
            ' .NET Framework and UTF-8 on .NET Core and later. Content equal to Nothing returns an
            ' empty table.
            Dim vFile As IO.StreamReader
            Dim Riga As Array
            Dim vSep As Char = "|"c
            Dim vDT As New BDataTable
            Dim vCol As DataColumn
            Dim vNewRow As DataRow
            Dim i As Integer


            Try
                If Not f.Content Is Nothing Then

                    Dim ms As New IO.MemoryStream(f.Content)

                    vFile = New IO.StreamReader(ms, System.Text.Encoding.Default)

                    If vFile.Peek() <> -1 Then
                        'imposto lo schema della datatable copiando gli intelstazione
                        Riga = vFile.ReadLine().Replace(Separatore, vSep).Split(vSep)
                        'imposto lo schema della datatable in funzione della 
                        'prima riga
                        For i = 0 To Riga.Length - 1
                            vCol = New DataColumn(Riga(i))
                            vDT.Columns.Add(vCol)
                            vCol = Nothing
                        Next

                    End If

                    ' Checked after the header has been read, so OnlyHeader returns only the
                    ' column schema. For empty content it returns a table with no columns.
                    If OnlyHeader Then
                        Return vDT
                    End If

                    Do While vFile.Peek <> -1
                        Riga = vFile.ReadLine().Replace(Separatore, vSep).Split(vSep)
                        vNewRow = vDT.NewRow
                        For i = 0 To Riga.Length - 1
                            vNewRow(vDT.Columns(i)) = Riga(i)
                        Next
                        vDT.Rows.Add(vNewRow)
                    Loop

                End If

                Return vDT

            Catch exGen As Exception
                Throw exGen
            Finally
                vDT = Nothing
            End Try
        End Function

        'Restituisce una data table riempita con i dati di un file
        Public Function ApriDT(ByVal f As BIO.BFile, ByVal Separatore As String, ByVal OnlyHeader As Boolean, ByVal Decodifica As Text.Encoding) As BDataTable
            ' Same as the previous overload, except that the caller chooses how the bytes in
            ' f.Content are decoded into text.
            Dim vFile As IO.StreamReader
            Dim Riga As Array
            Dim vSep As Char = "|"c
            Dim vDT As New BDataTable
            Dim vCol As DataColumn
            Dim vNewRow As DataRow
            Dim i As Integer


            Try
                If Not f.Content Is Nothing Then

                    Dim ms As New IO.MemoryStream(f.Content)

                    vFile = New IO.StreamReader(ms, Decodifica)

                    If vFile.Peek() <> -1 Then
                        'imposto lo schema della datatable copiando gli intelstazione
                        Riga = vFile.ReadLine().Replace(Separatore, vSep).Split(vSep)
                        'imposto lo schema della datatable in funzione della 
                        'prima riga
                        For i = 0 To Riga.Length - 1
                            vCol = New DataColumn(Riga(i))
                            vDT.Columns.Add(vCol)
                            vCol = Nothing
                        Next

                    End If

                    If OnlyHeader Then
                        Return vDT
                    End If

                    Do While vFile.Peek <> -1
                        Riga = vFile.ReadLine().Replace(Separatore, vSep).Split(vSep)
                        vNewRow = vDT.NewRow
                        For i = 0 To Riga.Length - 1
                            vNewRow(vDT.Columns(i)) = Riga(i)
                        Next
                        vDT.Rows.Add(vNewRow)
                    Loop

                End If

                Return vDT

            Catch exGen As Exception
                Throw exGen
            Finally
                vDT = Nothing
            End Try
        End Function

#End Region

#Region "Insert DataTable"
        'inserisce i record della tabella
        'sul server remoto utilizzando un bulk insert
        Public Function InsertDT(ByVal dt As BDataTable, ByVal NomeTblDestination As String, ByVal ParamArray ColsBind() As BColumnBind) As Boolean
            ' SqlBulkCopy opens its own connection from Setting.ConnectionString. It is
            ' independent of this object's open connection and of any transaction started with
            ' BeginTrans. The connection string must therefore be valid for the SQL Server client
            ' whatever the configured provider.
            Dim _bulk As SqlBulkCopy = Nothing
            Try
                _bulk = New SqlBulkCopy(Setting.ConnectionString)
                _bulk.DestinationTableName = NomeTblDestination
                For Each c As BColumnBind In ColsBind
                    ' Columns are mapped by name from each BColumnBind. With no bindings,
                    ' SqlBulkCopy maps source to destination columns by ordinal position.
                    _bulk.ColumnMappings.Add(c.ColumnSource, c.ColumnDestination)
                Next
                ' Only rows whose RowState is Added are sent. Rows that are Unchanged, for example
                ' after AcceptChanges, are skipped.
                _bulk.WriteToServer(dt, DataRowState.Added)
                Return True

            Catch ex As Exception
                ' ExceptionList is read-only, so the list is created through m_Ex. The failure is
                ' then recorded and reported as False instead of thrown.
                If ExceptionList Is Nothing Then
                    m_Ex = New List(Of Exception)
                End If
                ExceptionList.Add(ex)
                Return False
            Finally
                If Not _bulk Is Nothing Then
                    _bulk.Close()
                    _bulk = Nothing
                End If
            End Try
        End Function


        ''' <summary>
        ''' Runs the bulk copy on this object's current connection, which must already be open
        ''' because nothing here opens it. It uses the caller's transaction, or the one started by
        ''' BeginTrans when Transaction is Nothing. The connection must be a SqlConnection and the
        ''' transaction must belong to it; otherwise the failure is recorded in ExceptionList and
        ''' False is returned.
        ''' </summary>
        Public Function InsertDT(ByVal dt As BDataTable, ByVal NomeTblDestination As String, Transaction As SqlTransaction, ByVal ParamArray ColsBind() As BColumnBind) As Boolean
            Dim _bulk As SqlBulkCopy = Nothing
            Dim t As SqlTransaction = Nothing
            Try
                If Transaction Is Nothing Then
                    t = Me.Transaction
                Else
                    t = Transaction
                End If

                _bulk = New SqlBulkCopy(Me.Connection, SqlBulkCopyOptions.Default, t)
                _bulk.DestinationTableName = NomeTblDestination
                For Each c As BColumnBind In ColsBind
                    _bulk.ColumnMappings.Add(c.ColumnSource, c.ColumnDestination)
                Next
                _bulk.WriteToServer(dt, DataRowState.Added)
                Return True
            Catch ex As Exception
                If ExceptionList Is Nothing Then
                    m_Ex = New List(Of Exception)
                End If
                ExceptionList.Add(ex)
                Return False
            Finally
                If Not _bulk Is Nothing Then
                    _bulk.Close()
                    _bulk = Nothing
                End If
            End Try

        End Function

#End Region

#Region " WRITE DATATABLE NEL FILE "

        'Legge il contenuto di una datatable e lo scrive su un file
        Public Function ScriviFile(ByVal mbDt As BDataTable, _
        ByVal PathFile As String, ByVal Separatore As String) As Exception

            ' Writes one line per row with no header line, overwriting any existing file because
            ' of FileMode.Create. Concatenating with "" turns DBNull into an empty field. Values
            ' are written as they are, so a value containing Separatore reads back as extra
            ' fields. Returns Nothing on success, or the exception, which is also recorded in
            ' ExceptionList.
            Dim Colonna As Integer
            Dim Riga As Integer
            Dim Campo As String
            Dim RigaTmp As String
            Dim vFile As IO.TextWriter = Nothing

            Try
                'Apre un file dal percorso specificato del parametro 
                'PathFile
                vFile = New IO.StreamWriter _
                    (IO.File.Open(PathFile, IO.FileMode.Create, IO.FileAccess.Write), _
                    System.Text.Encoding.Default)

                If Not vFile Is Nothing Then
                    With mbDt

                        For Riga = 0 To .Rows.Count - 1
                            RigaTmp = ""
                            For Colonna = 0 To .Columns.Count - 1
                                Campo = .Rows(Riga).Item(Colonna) & ""
                                If Colonna = 0 Then
                                    RigaTmp = Campo
                                Else
                                    RigaTmp = RigaTmp & Separatore & Campo
                                End If
                            Next
                            vFile.WriteLine(RigaTmp)
                        Next
                    End With

                End If
                Return Nothing

            Catch ex As Exception
                Call AddException(ex, False)
                Return ex
            Finally
                If Not vFile Is Nothing Then
                    vFile.Close()
                    vFile = Nothing
                End If
            End Try

        End Function


        ''' <summary>
        ''' Writes one fixed-width line per row. Each line starts with PrefissoRigo, and column c is
        ''' formatted by Codifica(c + 1), so Codifica needs at least as many entries as the table
        ''' has columns. Every field gets its PrefissoCampo, and SeparatoreCampo goes only between
        ''' fields. Failures are recorded and returned, not thrown.
        ''' </summary>
        Public Function ScriviFile _
                (ByVal mbDt As BDataTable, _
                ByVal PathFile As String, _
                ByVal Codifica As BCodificaTracciato) As Exception

            Dim Colonna As Integer
            Dim Riga As Integer
            Dim Campo As String
            Dim CampoNew As String = ""
            Dim RigaTmp As String
            Dim vFile As IO.TextWriter = Nothing
            Dim Par1, Par2 As String

            Try
                'Apre un file dal percorso specificato del parametro 
                'PathFile
                vFile = New IO.StreamWriter _
                    (IO.File.Open(PathFile, IO.FileMode.Create, IO.FileAccess.Write), _
                    System.Text.Encoding.Default)

                If Not vFile Is Nothing Then
                    With mbDt

                        For Riga = 0 To .Rows.Count - 1
                            'imposto la stringa del protocollo
                            RigaTmp = Codifica.PrefissoRigo
                            For Colonna = 0 To .Columns.Count - 1
                                'estraggo il campo dalla dataTable
                                Campo = .Rows(Riga).Item(Colonna) & ""
                                With Codifica(Colonna + 1)
                                    'verifico il campo 
                                    'convertendolo nella codifica richiesta

                                    Select Case .TipoDatoCampo
                                        Case BEnumerations.eTipoDatoCodificaTracciato.TESTO
                                            ' Text longer than LungCampo is cut first, so the
                                            ' padding below never gets a negative count. With
                                            ' LungCampo 5 and "abc", the formats give "  abc",
                                            ' "abc  " and "00abc".
                                            If .LungCampo < Campo.Length Then
                                                Campo = Campo.Substring(0, .LungCampo)
                                            End If

                                            Select Case .FormatoCampo

                                                Case BEnumerations.eFormatoCampoCodificaTracciato.SPAZI_INIZIALI
                                                    CampoNew = Space(.LungCampo - Campo.Length) & Campo

                                                Case BEnumerations.eFormatoCampoCodificaTracciato.SPAZI_FINALI
                                                    CampoNew = Campo & Space(.LungCampo - Campo.Length)

                                                Case BEnumerations.eFormatoCampoCodificaTracciato.ZERI_INIZIALI
                                                    CampoNew = StrDup(.LungCampo - Campo.Length, "0") & Campo

                                                Case Else
                                                    CampoNew = Campo
                                            End Select
                                        Case BEnumerations.eTipoDatoCodificaTracciato.NUMERICO
                                            'arrotonda il campo
                                            Campo = Math.Round(CDbl(Campo), .NumeroDecimali)
                                            Select Case .FormatoCampo
                                                Case BEnumerations.eFormatoCampoCodificaTracciato.ZERI_INIZIALI
                                                    CampoNew = StrDup(.LungCampo - Campo.Length, "0") & Campo

                                                Case BEnumerations.eFormatoCampoCodificaTracciato.ZERI_INIZIALI_VIRGOLA_VIRTUALE
                                                    ' Normalising "." to "," accepts either decimal
                                                    ' mark. Take 12.5 with NumeroDecimali 2 and
                                                    ' LungCampo 8: the decimals "5" become "50" and the
                                                    ' integer part "12" becomes "000012", giving
                                                    ' "00001250". The whole number 7 gives "00000700".
                                                    Campo = Campo.Replace(".", ",")
                                                    If Campo.IndexOf(",") > 0 Then
                                                        Par1 = Campo.Substring(Campo.LastIndexOf(",") + 1)
                                                        Par1 = Par1 & StrDup(.NumeroDecimali - Par1.Length, "0")

                                                        Par2 = Campo.Substring(0, Campo.IndexOf(","))
                                                    Else
                                                        Par1 = StrDup(.NumeroDecimali, "0")
                                                        Par2 = Campo
                                                    End If
                                                    Par2 = StrDup(.LungCampo - Par2.Length - .NumeroDecimali, "0") & Par2
                                                    CampoNew = Par2 & Par1
                                                Case Else
                                                    CampoNew = Campo
                                            End Select

                                        Case BEnumerations.eTipoDatoCodificaTracciato.DATA
                                            ' Dates are parsed with CDate under the current
                                            ' culture and written with the layout's FormatoDataOra
                                            ' pattern. An empty cell makes CDate throw.
                                            CampoNew = Format(CDate(Campo), .FormatoDataOra)

                                    End Select

                                    If Colonna = 0 Then
                                        'Aggiungo un separatore di campo 
                                        'solo al secondo campo
                                        RigaTmp = RigaTmp & .PrefissoCampo & CampoNew
                                    Else
                                        RigaTmp = RigaTmp & Codifica.SeparatoreCampo & .PrefissoCampo & CampoNew
                                    End If

                                End With
                            Next
                            vFile.WriteLine(RigaTmp)
                        Next
                    End With

                End If
                Return Nothing
            Catch ex As Exception
                Call AddException(ex, False)
                Return ex
            Finally
                If Not vFile Is Nothing Then
                    vFile.Close()
                    vFile = Nothing
                End If
            End Try

        End Function
#End Region

#Region " DammiCampo da Tabella "

        Public Function DammiCampoTbl _
            (ByVal Campo As String, _
            ByVal Tbl As String, _
            Optional ByVal Condizione As String = "") As Object
            ' Builds "SELECT Campo FROM Tbl WHERE Condizione" by inserting the three strings
            ' verbatim, so each must already be valid SQL for the provider. With an empty
            ' Condizione the WHERE clause is left out. Pending parameters still reach
            ' ExecuteScalar, so Condizione can refer to them. Errors are recorded and Nothing is
            ' returned.
            Const sql_c As String = "SELECT {0} FROM {1} {2}"
            Const sql_w As String = "WHERE {0}"
            Dim sql As String = ""
            Dim SqlWhere As String = ""

            Try
                If Not Condizione = "" Then
                    SqlWhere = String.Format(sql_w, Condizione)
                End If
                sql = String.Format(sql_c, Campo, Tbl, SqlWhere)

                Return Me.ExecuteScalar(sql)

            Catch ex As Exception
                'Errore
                AddException(ex, False)
                Return Nothing
            End Try

        End Function

        Public Function DammiCampoTbl _
            (ByVal Campo As String, _
            ByVal Tbl As String, _
            Optional ByVal Condizione As String = "", Optional ByVal NothingValue As String = "") As String

            ' Only a Nothing result maps to NothingValue. Any other result, DBNull included, goes
            ' through ToString.
            Dim mbo As Object = DammiCampoTbl(Campo, Tbl, Condizione)

            If mbo Is Nothing Then
                Return NothingValue
            Else
                Return mbo.ToString
            End If

        End Function

        Public Function DammiCampoTbl _
            (ByVal Campo As String, _
            ByVal Tbl As String, _
            Optional ByVal Condizione As String = "", Optional ByVal NothingValue As Integer = -1) As Integer

            ' Nothing, including a failed query, returns NothingValue (default -1). Anything else
            ' goes through CInt, which rounds to even, so 2.5 gives 2. A DBNull or non-numeric
            ' result throws here, because this overload has no error handling of its own.
            Dim mbo As Object = DammiCampoTbl(Campo, Tbl, Condizione)

            If mbo Is Nothing Then
                Return NothingValue
            Else
                Return CInt(mbo)
            End If

        End Function

#End Region


#Region " BeginTrans, EndTrans, CommtTrans, rollbackTrans "

        'Inizia una nuova transizione
        Public Sub BeginTrans()

            ' Opens the connection if needed and remembers whether it did. An existing transaction
            ' is reused, not nested. Calling BeginTrans again before EndTrans finds the connection
            ' open and sets ChiudiDBOnTrans to False, so EndTrans then leaves the connection open.
            ' The expected order is BeginTrans, commands, CommitTrans or RollBackTrans, then
            ' EndTrans.
            ChiudiDBOnTrans = VerificaConnessione()

            Select Case m_Setting.Provider
                Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                    If m_Trans Is Nothing Then
                        m_Trans = m_Cnn.BeginTransaction()
                    End If
                Case BEnumerations.eDataProvider.ODBC_PROVIDER
                    If m_TransOdbc Is Nothing Then
                        m_TransOdbc = m_CnnODBC.BeginTransaction()
                    End If
                Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                    If m_TransSQL Is Nothing Then
                        m_TransSQL = m_CnnSQL.BeginTransaction()
                    End If
            End Select


        End Sub

        'Effettua il commint della Transazione
        Public Sub CommitTrans()
            ' Commits but keeps the transaction object. Until EndTrans clears it, later commands
            ' are still bound to it and a new BeginTrans does not start another transaction.
            Select Case m_Setting.Provider
                Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                    If Not m_Trans Is Nothing Then
                        m_Trans.Commit()
                    End If
                Case BEnumerations.eDataProvider.ODBC_PROVIDER
                    If Not m_TransOdbc Is Nothing Then
                        m_TransOdbc.Commit()
                    End If
                Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                    If Not m_TransSQL Is Nothing Then
                        m_TransSQL.Commit()
                    End If
            End Select
        End Sub


        'Annulla tutte le operazioni
        Public Sub RollBackTrans()
            ' Rolls back but, like CommitTrans, leaves the field assigned; only EndTrans disposes
            ' and clears it.
            Select Case m_Setting.Provider
                Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                    If Not m_Trans Is Nothing Then
                        m_Trans.Rollback()
                    End If
                Case BEnumerations.eDataProvider.ODBC_PROVIDER
                    If Not m_TransOdbc Is Nothing Then
                        m_TransOdbc.Rollback()
                    End If
                Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                    If Not m_TransSQL Is Nothing Then
                        m_TransSQL.Rollback()
                    End If
            End Select
        End Sub

        'Chiude le transazioni
        Public Sub EndTrans()
            ' The connection is closed first, and only if BeginTrans opened it. Transactions of
            ' all three providers are then disposed and cleared. For SqlConnection, closing rolls
            ' back a transaction that was neither committed nor rolled back. ChiudiDBOnTrans keeps
            ' its value until the next BeginTrans.
            If ChiudiDBOnTrans Then
                Call ChiudiDatabase()
            End If
            If Not m_TransOdbc Is Nothing Then
                m_TransOdbc.Dispose()
                m_TransOdbc = Nothing
            End If

            If Not m_Trans Is Nothing Then
                m_Trans.Dispose()
                m_Trans = Nothing
            End If
            If Not m_TransSQL Is Nothing Then
                m_TransSQL.Dispose()
                m_TransSQL = Nothing
            End If
        End Sub


#End Region

#Region " GESTIONE PARAMETRI "

        'Aggiunge un nuovo parametro
        'Parametri di tipo   -ParamName: Nome
        '                    -ParamValue:
        Public Function AddParameter(ByVal ParamName As String, ByVal ParamValue As Object) As Boolean
            ' Wraps the value in a parameter type matching the current provider and stores it
            ' under ParamName. A second call with the same name makes Collection.Add throw, so the
            ' call records the error and returns False. OLE DB and ODBC bind parameters by
            ' position, so the order of calls must match the order of the placeholders in the SQL.
            Dim OleDbParam As OleDbParameter
            Dim SqlParam As SqlParameter
            Dim OdbcParam As OdbcParameter
            Try
                If m_Param Is Nothing Then
                    m_Param = New Collection
                End If

                Select Case m_Setting.Provider
                    Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                        OleDbParam = New OleDbParameter(ParamName, ParamValue)
                        m_Param.Add(OleDbParam, ParamName)
                        OleDbParam = Nothing
                    Case BEnumerations.eDataProvider.ODBC_PROVIDER
                        OdbcParam = New OdbcParameter(ParamName, ParamValue)
                        m_Param.Add(OdbcParam, ParamName)
                        OdbcParam = Nothing
                    Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                        SqlParam = New SqlParameter(ParamName, ParamValue)
                        m_Param.Add(SqlParam, ParamName)
                        SqlParam = Nothing
                End Select

                Return True
            Catch ex As Exception
                AddException(ex, False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only the name and value are copied. Direction, type, size and precision of Param are not
        ''' kept, and the result of the inner call is discarded.
        ''' </summary>
        Public Sub AddParameter(ByVal Param As IDbDataParameter)
            AddParameter(Param.ParameterName, Param.Value)
        End Sub

        ''' <summary>
        ''' Each entry is added in array order, which LeggiParametri preserves. A failing entry is
        ''' recorded in ExceptionList and the loop continues with the next one.
        ''' </summary>
        Public Sub AddParameter(ByVal ParamArray Params() As IDbDataParameter)
            For Each p As IDbDataParameter In Params
                AddParameter(p)
            Next
        End Sub

        'Prova a rimuovere il parametro senza 
        'generare errori
        Public Function RemoveParameter(ByVal ParamName As Object) As Boolean
            ' A String argument removes by key and a numeric one by 1-based position. A missing
            ' key makes Collection.Remove throw, so the call records the error and returns False.
            ' With no pending parameters at all it returns True.
            Try
                If Not m_Param Is Nothing Then
                    m_Param.Remove(ParamName)
                End If
                Return True
            Catch ex As Exception
                AddException(ex, False)
                Return False
            End Try
        End Function

        'Pulisce tutti i parametri della connessione
        Public Sub ClearParameter()
            ' Drops the reference instead of clearing the collection. A collection the caller
            ' handed over through Parameters is therefore left intact, and the next AddParameter
            ' starts a new one.
            m_Param = Nothing
        End Sub


        ''' <summary>
        ''' Empties the command's parameters, then adds each stored parameter object in insertion
        ''' order, which is the order positional providers rely on. A failure is recorded in
        ''' ExceptionList and also rethrown, so the calling execute fails.
        ''' </summary>
        Private Sub LeggiParametri(ByRef mbCmd As bCommand)
            Dim obj As Object
            Try
                mbCmd.ClearParameter()

                If Not m_Param Is Nothing Then
                    For Each obj In m_Param
                        mbCmd.AddParameter(obj)
                    Next
                End If

            Catch ex As Exception
                AddException(ex, False)
                Throw ex
            End Try
        End Sub

#End Region

#Region " FUNZIONI DI UTILITì "

        'Verifica che la connessione del provider corrente sia aperta,
        'altrimenti la apre e restituisce True
        Private Function VerificaConnessione() As Boolean
            ' Returns True only when it had to open the connection. Each caller uses that result
            ' to close the connection afterwards, so a connection opened elsewhere, for example by
            ' BeginTrans, stays open. An unknown provider returns False without opening anything.
            Select Case m_Setting.Provider
                Case BEnumerations.eDataProvider.ODBC_PROVIDER
                    If m_CnnODBC Is Nothing OrElse m_CnnODBC.State <> ConnectionState.Open Then
                        ApriDatabase()
                        Return True
                    End If
                Case BEnumerations.eDataProvider.OLEDB_PROVIDER
                    If m_Cnn Is Nothing OrElse m_Cnn.State <> ConnectionState.Open Then
                        ApriDatabase()
                        Return True
                    End If
                Case BEnumerations.eDataProvider.SQL_OLEDB_PROVIDER
                    If m_CnnSQL Is Nothing OrElse m_CnnSQL.State <> ConnectionState.Open Then
                        ApriDatabase()
                        Return True
                    End If
            End Select
            Return False
        End Function

        'FUNZIONE PER LA GESTIONE EX LISTEND DELLE
        'EXCEPTION
        Friend Function AddException(ByVal exIntercept As Exception, Optional ByVal ClearList As Boolean = False) As Boolean
            ' Appends the exception, first emptying the list when ClearList is True so that only
            ' the latest error remains. It returns False only if the list operations themselves
            ' fail.
            Try
                If m_Ex Is Nothing Then
                    m_Ex = New List(Of Exception)
                End If
                If ClearList Then
                    m_Ex.Clear()
                End If
                m_Ex.Add(exIntercept)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

#End Region


    End Class
End Namespace
