' Wraps a DataTable that loads itself from a query over an OLE DB, ODBC or SQL Server connection
' held by a BConnection, and writes its changes back through the same adapter. The constructors
' record the provider, timeout, read-only and schema options. _New then creates the matching
' adapter, reads the schema, has a command builder make insert, update and delete commands,
' brackets their column names, applies the timeout, enlists the commands in the connection's
' transaction and fills the table. A stored procedure instead gets a read-only select carrying the
' connection's parameters. Update adds an identity read-back to the insert, can swap in a caller's
' WHERE for one call, and rejects pending changes before turning known key and reference errors
' into the library's own exceptions.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports EllaNix.BEnumerations
Imports EllaNix.BExceptions


Namespace BData
Public Class BDataTable
   Inherits DataTable

   ''' <summary>
   ''' Chooses which of the three adapter and builder fields is used; every method switches on it,
   ''' and each constructor path creates only the adapter it names.
   ''' </summary>
   Private m_Provider As eDataProvider = eDataProvider.OLEDB_PROVIDER
   ''' <summary>
   ''' When True no write commands are built and Update throws BErrorReadOnlyDataTable.
   ''' </summary>
   Private m_ReadOnly As Boolean = False
   Private m_Message As Boolean = True
   ''' <summary>
   ''' The query as passed in; Reload parses TableName from it again, and it stays empty on the
   ''' stored-procedure path.
   ''' </summary>
   Private m_SqlCommand As String = ""
   ''' <summary>
   ''' Set only in _New; ImpostaComandi and the text-rewriting helpers record their errors on it.
   ''' </summary>
   Private m_Cnn As BConnection
   ''' <summary>
   ''' Pushed to every existing command by ImpostaTimeout.
   ''' </summary>
   Private m_Timeout As Int32 = 30
   ''' <summary>
   ''' Read only by _New during construction; Reload re-reads the schema whatever this says.
   ''' </summary>
   Private m_FillSchema As Boolean = True

   ''' <summary>
   ''' Declared WithEvents so the handlers at the end can forward each adapter's events.
   ''' </summary>
   Private WithEvents m_Dta As OleDbDataAdapter
   Private WithEvents m_DtaSQL As SqlDataAdapter
   Private WithEvents m_DtaOdbc As OdbcDataAdapter

   ''' <summary>
   ''' Builders made by ImpostaComandi and kept in fields once created.
   ''' </summary>
   Private CmdBSQL As SqlCommandBuilder
   Private CmdB As OleDb.OleDbCommandBuilder
   Private cmdBODBC As OdbcCommandBuilder

   ''' <summary>
   ''' Raised when an adapter is disposed, with the adapter as sender; it carries the same name as
   ''' the Disposed event DataTable inherits.
   ''' </summary>
   Public Event Disposed(ByVal sender As Object, ByVal e As EventArgs)
   Public Event FillError(ByVal sender As Object, ByVal e As System.Data.FillErrorEventArgs)
   Public Event RowUpdating(ByVal sender As Object, ByVal e As System.Data.Common.RowUpdatingEventArgs)
   Public Event RowUpdate(ByVal sender As Object, ByVal e As System.Data.Common.RowUpdatedEventArgs)
#Region "Open"
   ''' <summary>
   ''' Builds the adapter for m_Provider, prepares its write commands unless read-only, and fills
   ''' the table; the same order is repeated for each provider.
   ''' </summary>
   Private Sub _New(ByVal SqlCommand As String, cnn As BConnection)
      m_Cnn = cnn
      m_SqlCommand = SqlCommand
      ' Named before ImpostaComandi, whose identity read-back selects from TableName.
      TableName = GetTableName(SqlCommand)
      m_Message = cnn.Setting.Message
      Select Case m_Provider
         Case eDataProvider.OLEDB_PROVIDER
            m_Dta = New OleDbDataAdapter(SqlCommand, DirectCast(cnn.Connection, OleDbConnection))
            If Not cnn.Transaction Is Nothing Then m_Dta.SelectCommand.Transaction = DirectCast(cnn.Transaction, OleDbTransaction)

            ' Runs before ImpostaComandi because only the schema gives PrimaryKey and
            ' AutoIncrement here; without it there is no identity read-back and no negative key
            ' seeds.
            If FillSchema Then m_Dta.FillSchema(Me, SchemaType.Source)
            If Not m_ReadOnly Then ImpostaComandi()

            ' Runs after the write commands exist, so they get m_Timeout as well as the select
            ' command.
            ImpostaTimeout()

            ' Write commands must join the same transaction as the select, or they would run
            ' outside it on the shared connection.
            If Not cnn.Transaction Is Nothing And Not m_ReadOnly Then
               m_Dta.InsertCommand.Transaction = DirectCast(cnn.Transaction, OleDbTransaction)
               m_Dta.UpdateCommand.Transaction = DirectCast(cnn.Transaction, OleDbTransaction)
               m_Dta.DeleteCommand.Transaction = DirectCast(cnn.Transaction, OleDbTransaction)
            End If
            m_Dta.Fill(Me)

         Case eDataProvider.ODBC_PROVIDER
            m_DtaOdbc = New OdbcDataAdapter(SqlCommand, DirectCast(cnn.Connection, OdbcConnection))
            If Not cnn.Transaction Is Nothing Then m_DtaOdbc.SelectCommand.Transaction = DirectCast(cnn.Transaction, OdbcTransaction)

            If FillSchema Then m_DtaOdbc.FillSchema(Me, SchemaType.Source)
            If Not m_ReadOnly Then ImpostaComandi()

            ImpostaTimeout()

            If Not cnn.Transaction Is Nothing And Not m_ReadOnly Then
               m_DtaOdbc.InsertCommand.Transaction = DirectCast(cnn.Transaction, OdbcTransaction)
               m_DtaOdbc.UpdateCommand.Transaction = DirectCast(cnn.Transaction, OdbcTransaction)
               m_DtaOdbc.DeleteCommand.Transaction = DirectCast(cnn.Transaction, OdbcTransaction)
            End If
            m_DtaOdbc.Fill(Me)

         Case eDataProvider.SQL_OLEDB_PROVIDER
            m_DtaSQL = New SqlClient.SqlDataAdapter(SqlCommand, DirectCast(cnn.Connection, SqlClient.SqlConnection))
            If Not cnn.Transaction Is Nothing Then m_DtaSQL.SelectCommand.Transaction = DirectCast(cnn.Transaction, SqlClient.SqlTransaction)

            If FillSchema Then m_DtaSQL.FillSchema(Me, SchemaType.Source)
            If Not m_ReadOnly Then ImpostaComandi()

            ImpostaTimeout()

            If Not cnn.Transaction Is Nothing And Not m_ReadOnly Then
               m_DtaSQL.InsertCommand.Transaction = DirectCast(cnn.Transaction, SqlClient.SqlTransaction)
               m_DtaSQL.UpdateCommand.Transaction = DirectCast(cnn.Transaction, SqlClient.SqlTransaction)
               m_DtaSQL.DeleteCommand.Transaction = DirectCast(cnn.Transaction, SqlClient.SqlTransaction)
            End If
            m_DtaSQL.Fill(Me)
      End Select
      ' Reapplied after the adapter calls, leaving TableName as parsed from the query.
      TableName = GetTableName(SqlCommand)
   End Sub

   ''' <summary>
   ''' Creates a table with no adapter: DataAdapter returns Nothing and nothing is loaded.
   ''' </summary>
   Public Sub New()
   End Sub
   Public Sub New(ByVal SQLCommand As String, ByVal cnn As BConnection, Optional CommandTimeout As Integer = 30, Optional ExecuteFillSchema As Boolean = True)
      m_Provider = cnn.Setting.Provider
      ' Stored before any adapter exists; ImpostaTimeout finds none yet, and _New applies
      ' m_Timeout once the commands are built.
      Timeout = CommandTimeout
      m_FillSchema = ExecuteFillSchema
      _New(SQLCommand, cnn)
   End Sub
   ''' <summary>
   ''' Same as the constructor above; mReadOnly True skips building the write commands.
   ''' </summary>
   Public Sub New(ByVal SQLCommand As String, ByVal cnn As BConnection, ByVal mReadOnly As Boolean, Optional CommandTimeout As Integer = 30, Optional ExecuteFillSchema As Boolean = True)
      m_Provider = cnn.Setting.Provider
      m_ReadOnly = mReadOnly
      Timeout = CommandTimeout
      m_FillSchema = ExecuteFillSchema
      _New(SQLCommand, cnn)
   End Sub

   ''' <summary>
   ''' A stored procedure gets a read-only select with the connection's parameters; any other
   ''' command type goes through _New as a query.
   ''' </summary>
   Public Sub New(ByVal SqlCommand As String, ByVal cnn As BConnection, ByVal TipoComando As CommandType, Optional CommandTimeout As Integer = 30, Optional ExecuteFillSchema As Boolean = True)
      m_Provider = cnn.Setting.Provider
      m_Message = cnn.Setting.Message
      m_FillSchema = ExecuteFillSchema

      ' A stored procedure gets only a select command: no insert, update or delete commands are
      ' built on this path and TableName is not set, so the table is read-only.
      If TipoComando = CommandType.StoredProcedure Then
         m_ReadOnly = True
         ' cmd only supplies the provider-specific command object; the connection and command type
         ' are set again on the adapter's select command below.
         Dim cmd As New BCommand(m_Provider, SqlCommand, cnn.Connection)
         cmd.CommandType = CommandType.StoredProcedure
         Select Case m_Provider
            Case eDataProvider.OLEDB_PROVIDER
               m_Dta = New OleDb.OleDbDataAdapter(DirectCast(cmd.Command, OleDb.OleDbCommand))
               m_Dta.SelectCommand.Connection = DirectCast(cnn.Connection, OleDb.OleDbConnection)
               m_Dta.SelectCommand.CommandType = cmd.CommandType
               If Not cnn.Transaction Is Nothing Then
                  m_Dta.SelectCommand.Transaction = DirectCast(cnn.Transaction, OleDb.OleDbTransaction)
               End If
               ' Set after the adapter exists, so the setter pushes it to the select command; when
               ' it equals the current 30 the setter does nothing and the command keeps its own
               ' timeout.
               Timeout = CommandTimeout
               ' Parameters are attached before Fill, which runs the procedure.
               ImpostaParametri(m_Dta.SelectCommand, cnn)
               m_Dta.Fill(Me)
            Case eDataProvider.ODBC_PROVIDER
               m_DtaOdbc = New OdbcDataAdapter(DirectCast(cmd.Command, OdbcCommand))
               m_DtaOdbc.SelectCommand.Connection = DirectCast(cnn.Connection, OdbcConnection)
               m_DtaOdbc.SelectCommand.CommandType = cmd.CommandType
               If Not cnn.Transaction Is Nothing Then m_DtaOdbc.SelectCommand.Transaction = DirectCast(cnn.Transaction, OdbcTransaction)
               Timeout = CommandTimeout
               ImpostaParametri(m_DtaOdbc.SelectCommand, cnn)
               m_DtaOdbc.Fill(Me)
            Case eDataProvider.SQL_OLEDB_PROVIDER
               m_DtaSQL = New SqlDataAdapter(DirectCast(cmd.Command, SqlClient.SqlCommand))
               m_DtaSQL.SelectCommand.Connection = DirectCast(cnn.Connection, SqlConnection)
               m_DtaSQL.SelectCommand.CommandType = cmd.CommandType
               If Not cnn.Transaction Is Nothing Then m_DtaSQL.SelectCommand.Transaction = DirectCast(cnn.Transaction, SqlTransaction)
               Timeout = CommandTimeout
               ImpostaParametri(m_DtaSQL.SelectCommand, cnn)
               m_DtaSQL.Fill(Me)
         End Select
      Else
         ' Text and table-direct commands stay writable and are built like a query.
         Timeout = CommandTimeout
         _New(SqlCommand, cnn)
      End If
   End Sub

   ''' <summary>
   ''' The setter reapplies the timeout to existing commands only when the value changes.
   ''' </summary>
   Public Property Timeout() As Integer
      Get
         Return Me.m_Timeout
      End Get
      Set(ByVal value As Integer)
         If m_Timeout <> value Then
            m_Timeout = value
            ImpostaTimeout()
         End If
      End Set
   End Property


   ''' <summary>
   ''' Exposes the current provider's adapter through the common interface; Nothing for any other
   ''' provider value or before an adapter is built.
   ''' </summary>
   Public ReadOnly Property DataAdapter() As IDbDataAdapter
      Get
         Select Case m_Provider
            Case eDataProvider.OLEDB_PROVIDER
               Return Me.m_Dta
            Case eDataProvider.ODBC_PROVIDER
               Return Me.m_DtaOdbc
            Case eDataProvider.SQL_OLEDB_PROVIDER
               Return Me.m_DtaSQL
            Case Else
               Return Nothing
         End Select
      End Get
   End Property

   Public ReadOnly Property SolaLettura() As Boolean
      Get
         Return m_ReadOnly
      End Get
   End Property
   ''' <summary>
   ''' The query as passed in; empty for a stored procedure.
   ''' </summary>
   Public ReadOnly Property SqlCommand() As String
      Get
         Return m_SqlCommand
      End Get
   End Property

   ''' <summary>
   ''' Read by _New only, so changing it after construction has no effect.
   ''' </summary>
   Public Property FillSchema As Boolean
      Get
         Return m_FillSchema
      End Get
      Set(value As Boolean)
         m_FillSchema = value
      End Set
   End Property

#End Region

#Region "Funzioni"
   ''' <summary>
   ''' Writes pending row changes through the adapter and returns its count of rows written; x stays
   ''' 0 for a provider outside the three. sWhere, when given, replaces the update command's WHERE
   ''' for this call only.
   ''' </summary>
   Public Function Update(Optional ByVal sWhere As String = "") As Integer
      Dim x As Integer

      Try
         ' Thrown inside the Try, so it reaches the last Catch and pending changes are rejected
         ' before it passes on.
         If m_ReadOnly Then
            Throw New EllaNix.BExceptions.BErrorReadOnlyDataTable
         Else
            Select Case m_Provider
               Case eDataProvider.OLEDB_PROVIDER
                  ' Calls UpgradeInsertCommand again; it appends only when the text has no
                  ' ";SELECT " yet, so repeated updates do not stack read-backs.
                  m_Dta.InsertCommand.CommandText = UpgradeInsertCommand(m_Dta.InsertCommand.CommandText)
                  x = EseguiUpdate(m_Dta, m_Dta.UpdateCommand, sWhere)
               Case eDataProvider.ODBC_PROVIDER
                  m_DtaOdbc.InsertCommand.CommandText = UpgradeInsertCommand(m_DtaOdbc.InsertCommand.CommandText)
                  x = EseguiUpdate(m_DtaOdbc, m_DtaOdbc.UpdateCommand, sWhere)
               Case eDataProvider.SQL_OLEDB_PROVIDER
                  m_DtaSQL.InsertCommand.CommandText = UpgradeInsertCommand(m_DtaSQL.InsertCommand.CommandText)
                  x = EseguiUpdate(m_DtaSQL, m_DtaSQL.UpdateCommand, sWhere)
            End Select
            ' Marks every row Unchanged once the adapter has finished without an exception.
            AcceptChanges()
            Return x
         End If
      Catch Odb As System.Data.Odbc.OdbcException
         ' Every failure path rejects pending changes in memory; rows the adapter already wrote
         ' and accepted before the error keep their new values, as RejectChanges only undoes
         ' unaccepted changes.
         RejectChanges()
         ' Classified by the server's own error number: SQL Server's 547 and MariaDB's 1451 and 1452
         ' are a related-row error, 2627, 2601 and 1062 a duplicate key; other errors pass on.
         If Odb.Errors.Count > 0 Then
            Select Case Odb.Errors(0).NativeError
               Case 547, 1451, 1452
                  Throw New BErrorRelationRow
               Case 2627, 2601, 1062
                  Throw New BErrorPrimaryKeyDuplicate
            End Select
         End If
         Throw Odb
      Catch ole As System.Data.OleDb.OleDbException
         RejectChanges()
         ' SQL Server's numbers as above; Access gives its own in SQLState: 3200 and 3201 for a
         ' related row, 3022 for a duplicate key.
         If ole.Errors.Count > 0 Then
            If ole.Errors(0).NativeError = 547 OrElse ole.Errors(0).SQLState = "3200" OrElse ole.Errors(0).SQLState = "3201" Then Throw New BErrorRelationRow
            If ole.Errors(0).NativeError = 2627 OrElse ole.Errors(0).NativeError = 2601 OrElse ole.Errors(0).SQLState = "3022" Then Throw New BErrorPrimaryKeyDuplicate
         End If
         Throw ole
      Catch sqlE As System.Data.SqlClient.SqlException
         RejectChanges()
         ' SQL Server's error 547 (a reference constraint) is a related-row error, 2627 and 2601 a
         ' duplicate key; any other SqlException passes on as it is.
         Select Case sqlE.Number
            Case 547
               Throw New BErrorRelationRow
            Case 2627, 2601
               Throw New BErrorPrimaryKeyDuplicate
            Case Else
               Throw sqlE
         End Select
      Catch dbc As System.Data.DBConcurrencyException
         ' The adapter raises this when an update or delete affects no row, as when the builder's
         ' WHERE on original values no longer matches; it passes on unchanged after the rollback.
         RejectChanges()
         Throw dbc
      Catch ex As Exception
         RejectChanges()
         Throw ex
      End Try
   End Function

   ''' <summary>
   ''' Empties and refills the table with the adapter built at construction, so query and commands
   ''' stay the same; Cnn supplies only the message setting and error recording. Failures go to
   ''' Cnn.AddException and are not rethrown, so the table can be left empty.
   ''' </summary>
   Public Sub Reload(ByVal Cnn As BConnection)
      Try
         Rows.Clear()
         Select Case m_Provider
            Case eDataProvider.ODBC_PROVIDER
               m_DtaOdbc.FillSchema(Me, SchemaType.Source)
               m_DtaOdbc.Fill(Me)
            Case eDataProvider.OLEDB_PROVIDER
               m_Dta.FillSchema(Me, SchemaType.Source)
               m_Dta.Fill(Me)
            Case eDataProvider.SQL_OLEDB_PROVIDER
               m_DtaSQL.FillSchema(Me, SchemaType.Source)
               m_DtaSQL.Fill(Me)
         End Select
         TableName = GetTableName(m_SqlCommand)
         m_Message = Cnn.Setting.Message
      Catch ex As Exception
         Cnn.AddException(ex, False)
      End Try
   End Sub

   ''' <summary>
   ''' Pushes m_Timeout to each command the current adapter has; each is checked for Nothing because
   ''' the setter can run before any adapter exists and read-only tables have only a select command.
   ''' </summary>
   Private Sub ImpostaTimeout()
      Select Case m_Provider
         Case eDataProvider.ODBC_PROVIDER
            If Not m_DtaOdbc Is Nothing Then
               If Not m_DtaOdbc.SelectCommand Is Nothing Then
                  m_DtaOdbc.SelectCommand.CommandTimeout = m_Timeout
               End If
               If Not m_DtaOdbc.UpdateCommand Is Nothing Then
                  m_DtaOdbc.UpdateCommand.CommandTimeout = m_Timeout
               End If
               If Not m_DtaOdbc.InsertCommand Is Nothing Then
                  m_DtaOdbc.InsertCommand.CommandTimeout = m_Timeout
               End If
               If Not m_DtaOdbc.DeleteCommand Is Nothing Then
                  m_DtaOdbc.DeleteCommand.CommandTimeout = m_Timeout
               End If
            End If
         Case eDataProvider.OLEDB_PROVIDER
            If Not m_Dta Is Nothing Then
               If Not m_Dta.SelectCommand Is Nothing Then
                  m_Dta.SelectCommand.CommandTimeout = m_Timeout
               End If
               If Not m_Dta.UpdateCommand Is Nothing Then
                  m_Dta.UpdateCommand.CommandTimeout = m_Timeout
               End If
               If Not m_Dta.InsertCommand Is Nothing Then
                  m_Dta.InsertCommand.CommandTimeout = m_Timeout
               End If
               If Not m_Dta.DeleteCommand Is Nothing Then
                  m_Dta.DeleteCommand.CommandTimeout = m_Timeout
               End If
            End If
         Case eDataProvider.SQL_OLEDB_PROVIDER
            If Not m_DtaSQL Is Nothing Then
               If Not m_DtaSQL.SelectCommand Is Nothing Then
                  m_DtaSQL.SelectCommand.CommandTimeout = m_Timeout
               End If
               If Not m_DtaSQL.UpdateCommand Is Nothing Then
                  m_DtaSQL.UpdateCommand.CommandTimeout = m_Timeout
               End If
               If Not m_DtaSQL.InsertCommand Is Nothing Then
                  m_DtaSQL.InsertCommand.CommandTimeout = m_Timeout
               End If
               If Not m_DtaSQL.DeleteCommand Is Nothing Then
                  m_DtaSQL.DeleteCommand.CommandTimeout = m_Timeout
               End If
            End If
      End Select
   End Sub


#End Region

#Region "Funzioni Private"
   ''' <summary>
   ''' Takes the word after the first "FROM" up to the next space, upper-cased. For "SELECT Id, Nome
   ''' FROM Clienti WHERE Id=1" IndexOf gives 16; Mid is 1-based, so it starts at the space before
   ''' FROM, which Trim drops; Substring(4) removes "FROM" and the cut at the space leaves
   ''' "CLIENTI". Any earlier "FROM", even inside a column name, is taken first.
   ''' </summary>
   Private Function GetTableName(ByVal SqlCommand As String) As String
      Dim c As String = Trim(Mid(SqlCommand.ToUpper, SqlCommand.ToUpper.IndexOf("FROM")))
      c = Trim(c.Substring(4))
      Dim i As Integer = c.IndexOf(" ")
      If i > 0 Then
         c = c.Substring(0, i)
      End If
      Return c
   End Function
   ''' <summary>
   ''' Lets a command builder derive insert, update and delete commands from the select, stores
   ''' clones on the adapter, rewrites their text and sets up identity read-back. Returns False
   ''' after recording the error on m_Cnn; _New does not check the result.
   ''' </summary>
   Private Function ImpostaComandi() As Boolean
      Try
         Select Case m_Provider
            Case eDataProvider.ODBC_PROVIDER
               cmdBODBC = New OdbcCommandBuilder(m_DtaOdbc)
               ' Clones are stored, so the text edits below change the adapter's own command
               ' objects and not those the builder returned.
               m_DtaOdbc.InsertCommand = CType(cmdBODBC.GetInsertCommand, ICloneable).Clone
               m_DtaOdbc.UpdateCommand = CType(cmdBODBC.GetUpdateCommand, ICloneable).Clone
               m_DtaOdbc.DeleteCommand = CType(cmdBODBC.GetDeleteCommand, ICloneable).Clone
               With m_DtaOdbc
                  Dim s1 As String = .InsertCommand.CommandText
                  Dim s2 As String = .UpdateCommand.CommandText
                  Dim s3 As String = .DeleteCommand.CommandText
                  ' The three strings are edited ByRef and written back whatever CorreggiComandi
                  ' returns.
                  CorreggiComandi(s1, s2, s3)
                  .DeleteCommand.CommandText = s3
                  .UpdateCommand.CommandText = s2
                  .InsertCommand.CommandText = s1
                  ' After an insert, the first row returned by the appended identity SELECT is
                  ' copied into the new DataRow, replacing its temporary negative key with the
                  ' server's value.
                  .InsertCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord

               End With
            Case eDataProvider.OLEDB_PROVIDER
               CmdB = New OleDb.OleDbCommandBuilder(m_Dta)
               m_Dta.InsertCommand = CType(CmdB.GetInsertCommand, ICloneable).Clone
               m_Dta.UpdateCommand = CType(CmdB.GetUpdateCommand, ICloneable).Clone
               m_Dta.DeleteCommand = CType(CmdB.GetDeleteCommand, ICloneable).Clone
               With m_Dta
                  Dim s1 As String = .InsertCommand.CommandText
                  Dim s2 As String = .UpdateCommand.CommandText
                  Dim s3 As String = .DeleteCommand.CommandText
                  CorreggiComandi(s1, s2, s3)
                  .DeleteCommand.CommandText = s3
                  .UpdateCommand.CommandText = s2
                  .InsertCommand.CommandText = s1
                  .InsertCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord
               End With
            Case eDataProvider.SQL_OLEDB_PROVIDER
               CmdBSQL = New SqlCommandBuilder(m_DtaSQL)
               m_DtaSQL.InsertCommand = CType(CmdBSQL.GetInsertCommand, ICloneable).Clone
               m_DtaSQL.UpdateCommand = CType(CmdBSQL.GetUpdateCommand, ICloneable).Clone
               m_DtaSQL.DeleteCommand = CType(CmdBSQL.GetDeleteCommand, ICloneable).Clone
               With m_DtaSQL
                  Dim s1 As String = .InsertCommand.CommandText
                  Dim s2 As String = .UpdateCommand.CommandText
                  Dim s3 As String = .DeleteCommand.CommandText
                  CorreggiComandi(s1, s2, s3)
                  .DeleteCommand.CommandText = s3
                  .UpdateCommand.CommandText = s2
                  .InsertCommand.CommandText = s1
                  .InsertCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord
               End With
         End Select
         ' New rows number down from -1, so no local number meets one the server reads back.
         For Each x As DataColumn In PrimaryKey
            If x.AutoIncrement Then x.AutoIncrementSeed = -1 : x.AutoIncrementStep = -1
         Next
         Return True
      Catch ex As Exception
         m_Cnn.AddException(ex, False)
         Return False
      End Try
   End Function
   Private Sub DisposeCommandi()
      If Not CmdBSQL Is Nothing Then CmdBSQL.Dispose()
      CmdBSQL = Nothing
      If Not CmdB Is Nothing Then CmdB.Dispose()
      CmdB = Nothing
      If Not cmdBODBC Is Nothing Then cmdBODBC.Dispose()
      cmdBODBC = Nothing
   End Sub

   ''' <summary>
   ''' Wraps each column named in the builder's INSERT in square brackets in all three commands,
   ''' then appends the identity read-back to the insert.
   ''' </summary>
   Private Function CorreggiComandi(ByRef SqlInsert As String, ByRef SqlUpdate As String, ByRef SqlDelete As String) As Boolean
      Dim Campo As String
      ' Not after a letter, digit, underscore or "[": the start of a whole name.
      Const Intero As String = "(?<![\w\[])"
      Try
         'CorreggiComando
         Dim Start As Integer = SqlInsert.IndexOf("(") + 1
         ' The column list lies between the first "(" and two characters before "VALUES", which
         ' presumes the ") VALUES" form. For "INSERT INTO T (A, B) VALUES (?, ?)" Start is 15,
         ' VALUES is at 21 and Length is 4, giving "A, B".
         Dim Length As Integer = SqlInsert.IndexOf("VALUES") - Start - 2
         Dim Campi() As String = SqlInsert.Substring(Start, Length).Split(",")
         For i As Integer = 0 To Campi.Length - 1
            Campo = Campi(i).Replace("[", "").Replace("]", "").Trim
            If i = Campi.Length - 1 Then
               ' The last name is matched after a space and before anything but a word character
               ' or "]": " B)" becomes " [B])".
               SqlInsert = Regex.Replace(SqlInsert, " " & Regex.Escape(Campo) & "(?![\w\]])", " [" & Campo & "]")
            Else
               ' Other names are matched before their comma: "(A," becomes "([A],". A name already
               ' bracketed fails both patterns, so it is not wrapped twice.
               SqlInsert = Regex.Replace(SqlInsert, Intero & Regex.Escape(Campo) & ",", "[" & Campo & "],")
            End If
            ' In UPDATE and DELETE only occurrences followed by a space are bracketed. A name is
            ' matched whole, never as the end of a longer one.
            SqlUpdate = Regex.Replace(SqlUpdate, Intero & Regex.Escape(Campo) & " ", "[" & Campo & "] ")
            ' For "UPDATE T SET A = ? WHERE ((A = ?))" this gives "SET [A] = ?" and "(([A] = ?))";
            ' a name followed by ")" or "," rather than a space stays as it is.
            SqlDelete = Regex.Replace(SqlDelete, Intero & Regex.Escape(Campo) & " ", "[" & Campo & "] ")
         Next

         SqlInsert = UpgradeInsertCommand(SqlInsert)
         Return True
      Catch ex As Exception
         m_Cnn.AddException(ex, False)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Keeps the command up to its first WHERE, found case-insensitively, and appends the caller's
   ''' condition with any upper-case "WHERE" removed: "UPDATE T SET [A] = ? WHERE (([Id] = ?))" with
   ''' "WHERE Id = 5" becomes "UPDATE T SET [A] = ?  WHERE  Id = 5". With no WHERE, Substring fails;
   ''' the error is recorded and the command returned unchanged.
   ''' </summary>
   Private Function UpgradeUpdateCommand(ByVal sWhere As String, ByVal Command As String) As String
      Try
         If sWhere <> "" Then
            Return Command.Substring(0, Command.ToUpper.IndexOf("WHERE")) & " WHERE " & sWhere.Replace("WHERE", "")
         Else
            Return Command
         End If
      Catch ex As Exception
         m_Cnn.AddException(ex, False)
         Return Command
      End Try
   End Function
   ''' <summary>
   ''' Runs the adapter's Update. With sWhere the update command takes the caller's WHERE for this call
   ''' only; positional parameters (?) past those the new text uses belong to the builder's WHERE and
   ''' are left out meanwhile. A later call without sWhere uses the builder's row test again.
   ''' </summary>
   Private Function EseguiUpdate(ByVal Dta As Common.DbDataAdapter, ByVal Cmd As Common.DbCommand, ByVal sWhere As String) As Integer
      ' Without a command or a condition the adapter runs with its commands as built; inserts and
      ' deletes never change here.
      If Cmd Is Nothing OrElse sWhere = "" Then Return Dta.Update(Me)
      Dim Testo As String = Cmd.CommandText
      Dim Parametri(Cmd.Parameters.Count - 1) As Common.DbParameter
      Cmd.Parameters.CopyTo(Parametri, 0)
      Try
         Cmd.CommandText = UpgradeUpdateCommand(sWhere, Testo)
         If Cmd.CommandText.Contains("?") Then
            ' Split yields one piece more than there are "?" markers. With "SET [A] = ?, [B] = ?"
            ' and five builder parameters, two markers remain and the last three parameters are
            ' dropped; text without "?" keeps every parameter.
            While Cmd.Parameters.Count > Cmd.CommandText.Split("?"c).Length - 1
               Cmd.Parameters.RemoveAt(Cmd.Parameters.Count - 1)
            End While
         End If
         Return Dta.Update(Me)
      Finally
         ' Runs after success or failure: the original text and the same parameter objects, in
         ' their first order, go back on the command.
         Cmd.CommandText = Testo
         Cmd.Parameters.Clear()
         Cmd.Parameters.AddRange(Parametri)
      End Try
   End Function
   Private Function UpgradeInsertCommand(ByVal Command As String) As String
      'SELECT Tabella.Campi
      Dim c As String = ";SELECT {0} FROM {1} WHERE {2} = @@Identity"
      Dim SelFields As String = ""
      Dim Comando As String
      Dim Campo_KeyAutoIncrement As String = ""
      Try
         If Command.IndexOf(";SELECT ") = -1 Then
            'Cerco la PrimaryKey
            For Each x As DataColumn In PrimaryKey
               If x.AutoIncrement Then
                  Campo_KeyAutoIncrement = x.ColumnName
                  Exit For
               Else
                  Campo_KeyAutoIncrement = ""
               End If
            Next
            If Campo_KeyAutoIncrement <> "" Then
               'Costruisce i campi da inserire
               For Each x As DataColumn In Columns
                  SelFields = SelFields & ", " & x.ColumnName
               Next
               ' SelFields starts ", Id, Nome"; dropping the first character leaves " Id, Nome".
               SelFields = SelFields.Substring(1)
               ' For table CLIENTI with key Id the text ends ";SELECT  Id, Nome FROM CLIENTI WHERE
               ' Id = @@Identity"; TableName is the upper-cased name from GetTableName, and column
               ' names are not bracketed here.
               Comando = Command & String.Format(c, SelFields, TableName, Campo_KeyAutoIncrement)

            Else
               Comando = Command
            End If
         Else
            Comando = Command
         End If

         Return Comando
      Catch ex As Exception
         m_Cnn.AddException(ex, False)
         Return Command
      End Try
   End Function

   ''' <summary>
   ''' Replaces the command's parameters with those held by the connection, added in the
   ''' connection's order as the same objects, since each Param goes straight to Add; a connection
   ''' with no parameters leaves the command with none.
   ''' </summary>
   Private Sub ImpostaParametri(ByRef Cmd As IDbCommand, cnn As BConnection)
      Dim Param As Object
      Try
         Cmd.Parameters.Clear()
         If Not cnn.Parameters Is Nothing Then
            For Each Param In cnn.Parameters
               Cmd.Parameters.Add(Param)
            Next
         End If
      Catch ex As Exception
         ' Recorded and passed on: the procedure never runs with parameters missing.
         cnn.AddException(ex, False)
         Throw ex
      End Try
   End Sub

#End Region

#Region "Private Events Native"
   ''' <summary>
   ''' Each handler raises the matching table event with the adapter as sender, so callers subscribe
   ''' once whatever the provider; the args keep their provider-specific type under the base type.
   ''' </summary>
   Private Sub m_Dta_RowUpdating(ByVal sender As Object, ByVal e As System.Data.OleDb.OleDbRowUpdatingEventArgs) Handles m_Dta.RowUpdating
      RaiseEvent RowUpdating(sender, e)
   End Sub

   Private Sub m_DtaOdbc_FillError(ByVal sender As Object, e As FillErrorEventArgs) Handles m_DtaOdbc.FillError
      RaiseEvent FillError(sender, e)
   End Sub
   Private Sub m_DtaOdbc_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DtaOdbc.Disposed
      RaiseEvent Disposed(sender, e)
   End Sub
   Private Sub m_DtaOdbc_RowUpdated(ByVal sender As Object, ByVal e As System.Data.Odbc.OdbcRowUpdatedEventArgs) Handles m_DtaOdbc.RowUpdated
      RaiseEvent RowUpdate(sender, e)
   End Sub
   Private Sub m_DtaOdbc_RowUpdating(ByVal sender As Object, ByVal e As System.Data.Odbc.OdbcRowUpdatingEventArgs) Handles m_DtaOdbc.RowUpdating
      RaiseEvent RowUpdating(sender, e)
   End Sub

   Private Sub m_Dta_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Dta.Disposed
      RaiseEvent Disposed(sender, e)
   End Sub

   Private Sub m_Dta_FillError(ByVal sender As Object, ByVal e As System.Data.FillErrorEventArgs) Handles m_Dta.FillError
      RaiseEvent FillError(sender, e)
   End Sub

   Private Sub m_Dta_RowUpdated(ByVal sender As Object, ByVal e As System.Data.OleDb.OleDbRowUpdatedEventArgs) Handles m_Dta.RowUpdated
      RaiseEvent RowUpdate(sender, e)
   End Sub

   Private Sub m_DtaSQL_FillError(ByVal sender As Object, ByVal e As System.Data.FillErrorEventArgs) Handles m_DtaSQL.FillError
      RaiseEvent FillError(sender, e)
   End Sub

   Private Sub m_DtaSQL_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DtaSQL.Disposed
      RaiseEvent Disposed(sender, e)
   End Sub

   Private Sub m_DtaSQL_RowUpdated(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlRowUpdatedEventArgs) Handles m_DtaSQL.RowUpdated
      RaiseEvent RowUpdate(sender, e)
   End Sub

   Private Sub m_DtaSQL_RowUpdating(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlRowUpdatingEventArgs) Handles m_DtaSQL.RowUpdating
      RaiseEvent RowUpdating(sender, e)
   End Sub

#End Region

End Class
End Namespace
