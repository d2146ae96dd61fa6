' Wraps the ADO.NET OLE DB, SQL Server and ODBC data readers and data adapters behind two types.
' Each instance picks its concrete object from an eDataProvider value fixed when the instance is
' created. BDataReader holds one reader per provider and forwards each member to the reader that
' matches its provider, so the caller must assign that reader through DataReader before reading.
' BDataSet is itself a DataSet: its constructor builds a stored-procedure command on a
' BConnection, copies that connection's parameters onto it and fills itself at once, and Reload
' later refills it through the same adapter.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports EllaNix.BData
Imports System.Data.OleDb
Imports System.Configuration
Imports EllaNix.BEnumerations

Namespace BData
#Region "BDataReader"
  ''' <summary>
  ''' Of the three typed reader fields, only the one picked by m_ProviderSQL is used. Every member
  ''' except DataReader dereferences that field, so it must be assigned first.
  ''' </summary>
  Public NotInheritable Class BDataReader
    Private m_Dtr As OleDb.OleDbDataReader
    Private m_DtrSQL As SqlClient.SqlDataReader
    Private m_DtrODBC As Odbc.OdbcDataReader

    ''' <summary>
    ''' Fixed in the constructor; ORACLE_PROVIDER falls to Case Else in every member.
    ''' </summary>
    Private m_ProviderSQL As eDataProvider

    Public Sub New(ProviderSQL As eDataProvider)
      m_ProviderSQL = ProviderSQL
    End Sub

    ''' <summary>
    ''' The setter converts the value to the field type of the current provider, so a reader from
    ''' another provider throws InvalidCastException. For an unhandled provider the setter drops the
    ''' value and the getter returns Nothing.
    ''' </summary>
    Public Property DataReader As Data.IDataReader
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL
          Case Else
            Return Nothing
        End Select
      End Get
      Set(value As Data.IDataReader)
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            m_DtrODBC = value
          Case eDataProvider.OLEDB_PROVIDER
            m_Dtr = value
          Case eDataProvider.SQL_OLEDB_PROVIDER
            m_DtrSQL = value
        End Select
      End Set
    End Property

    ''' <summary>
    ''' Typed Object, so an unhandled provider yields Nothing rather than a number.
    ''' </summary>
    Public ReadOnly Property Depth As Object
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr.Depth
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC.Depth
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL.Depth
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    Public ReadOnly Property FieldCount As Integer
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC.FieldCount
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr.FieldCount
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL.FieldCount
          ' Nothing converts to 0 in an Integer, so an unhandled provider reads as a reader with
          ' no columns.
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    Public ReadOnly Property HasRows As Boolean
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC.HasRows
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr.HasRows
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL.HasRows

          ' Nothing becomes False in a Boolean, so an unhandled provider reports no rows.
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC.IsClosed
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr.IsClosed
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL.IsClosed
          ' An unhandled provider gets False here, so it looks like an open reader.
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    Public ReadOnly Property RecordsAffected As Integer
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC.RecordsAffected
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr.RecordsAffected
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL.RecordsAffected
          ' Gives 0 for an unhandled provider.
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Forwards to the active reader's ordinal indexer; a SQL NULL comes back as DBNull, not
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As Object
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC(index)
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr(index)
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL(index)
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    ''' <summary>
    ''' The name lookup and its case rules are those of the active provider's reader.
    ''' </summary>
    Default Public ReadOnly Property Item(name As String) As Object
      Get
        Select Case m_ProviderSQL
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtrODBC(name)
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dtr(name)
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtrSQL(name)
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Does nothing for an unhandled provider.
    ''' </summary>
    Public Sub Close()
      Select Case m_ProviderSQL
        Case eDataProvider.ODBC_PROVIDER
          m_DtrODBC.Close()
        Case eDataProvider.OLEDB_PROVIDER
          m_Dtr.Close()
        Case eDataProvider.SQL_OLEDB_PROVIDER
          m_DtrSQL.Close()
      End Select
    End Sub

    Public Function NextResult() As Boolean
      Select Case m_ProviderSQL
        Case eDataProvider.ODBC_PROVIDER
          Return m_DtrODBC.NextResult
        Case eDataProvider.OLEDB_PROVIDER
          Return m_Dtr.NextResult
        Case eDataProvider.SQL_OLEDB_PROVIDER
          Return m_DtrSQL.NextResult
        ' False here looks the same as having no further result set.
        Case Else
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' Item is valid only after this has returned True, and it must be called again for each
    ''' following row.
    ''' </summary>
    Public Function Read() As Boolean
      Select Case m_ProviderSQL
        Case eDataProvider.ODBC_PROVIDER
          Return m_DtrODBC.Read
        Case eDataProvider.OLEDB_PROVIDER
          Return m_Dtr.Read
        Case eDataProvider.SQL_OLEDB_PROVIDER
          Return m_DtrSQL.Read
        Case Else
          Return Nothing
      End Select
    End Function

  End Class
#End Region

#Region "DataSet"
  ''' <summary>
  ''' Only the adapter field that matches m_Provider is ever set. The parameterless constructor sets
  ''' none, so DataAdapter returns Nothing and Reload records an exception.
  ''' </summary>
  Public Class BDataSet
    Inherits Data.DataSet
    Public Event Disposed(sender As Object, e As EventArgs)
    Public Event FillError(sender As Object, e As FillErrorEventArgs)

    Private WithEvents m_Dta As Data.OleDb.OleDbDataAdapter
    Private WithEvents m_DtaSQL As Data.SqlClient.SqlDataAdapter
    Private WithEvents m_DtaOdbc As Data.Odbc.OdbcDataAdapter
    Private m_Provider As eDataProvider = eDataProvider.OLEDB_PROVIDER
    Private m_Message As Boolean = True
    Private m_SqlCommand As String = ""
    Private m_Cnn As BData.BConnection
    ''' <summary>
    ''' Pushed onto every command of the active adapter by ImpostaTimeout whenever Timeout changes.
    ''' </summary>
    Private m_Timeout As Integer = 30

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the stored procedure at once, and Fill adds one table per result set (Table, Table1 and
    ''' so on). Exceptions from Fill or ImpostaParametri are not caught here and reach the caller.
    ''' An ORACLE_PROVIDER connection creates no adapter, so the set stays empty.
    ''' </summary>
    Public Sub New(SPName As String,
                   cnn As BData.BConnection,
                   Optional CommandTimeout As Integer = 30)
      With Me
        m_Provider = cnn.Setting.Provider
        m_Message = cnn.Setting.Message
        m_Timeout = CommandTimeout
        m_SqlCommand = SPName
        ' The adapter's SelectCommand gets its connection and command type explicitly below, so
        ' they do not rest on how this object builds its command.
        Dim Cmd As New bCommand(m_Provider, SPName, cnn.Connection)
        Cmd.Timeout = CommandTimeout
        Cmd.CommandType = CommandType.StoredProcedure
        Select Case .m_Provider
          Case eDataProvider.OLEDB_PROVIDER
            Me.m_Dta = New Data.OleDb.OleDbDataAdapter(Cmd.Command)
            Me.m_Dta.SelectCommand.Connection = cnn.Connection
            Me.m_Dta.SelectCommand.CommandType = Cmd.CommandType
            ' Parameters must be in place before Fill, which executes the procedure immediately.
            ImpostaParametri(Me.m_Dta.SelectCommand, cnn)
            Me.m_Dta.Fill(Me)
          Case eDataProvider.ODBC_PROVIDER
            Me.m_DtaOdbc = New Data.Odbc.OdbcDataAdapter(Cmd.Command)
            Me.m_DtaOdbc.SelectCommand.Connection = cnn.Connection
            Me.m_DtaOdbc.SelectCommand.CommandType = Cmd.CommandType
            ImpostaParametri(Me.m_DtaOdbc.SelectCommand, cnn)
            Me.m_DtaOdbc.Fill(Me)
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Me.m_DtaSQL = New Data.SqlClient.SqlDataAdapter(Cmd.Command)
            Me.m_DtaSQL.SelectCommand.Connection = cnn.Connection
            Me.m_DtaSQL.SelectCommand.CommandType = Cmd.CommandType
            ImpostaParametri(Me.m_DtaSQL.SelectCommand, cnn)
            Me.m_DtaSQL.Fill(Me)
        End Select
      End With
    End Sub

    Public Property Timeout As Integer
      Get
        Return m_Timeout
      End Get
      Set(value As Integer)
        ' Only a changed value reaches the commands: after New(..., 60), setting Timeout to 60
        ' skips ImpostaTimeout.
        If m_Timeout <> value Then
          m_Timeout = value
          Me.ImpostaTimeout()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Exposed as the interface so callers get one type whatever the provider.
    ''' </summary>
    Public ReadOnly Property DataAdapter As Data.IDbDataAdapter
      Get
        Select Case m_Provider
          Case eDataProvider.OLEDB_PROVIDER
            Return m_Dta
          Case eDataProvider.ODBC_PROVIDER
            Return m_DtaOdbc
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Return m_DtaSQL
          Case Else
            Return Nothing
        End Select
      End Get
    End Property
    Public ReadOnly Property SqlCommand As String
      Get
        Return m_SqlCommand
      End Get
    End Property

    ''' <summary>
    ''' Tables are cleared first so the refill does not merge rows into the old tables. The adapter
    ''' keeps the connection and parameters set at construction, and Cnn only supplies settings and
    ''' the exception log. Any exception is recorded and swallowed without restoring the cleared
    ''' tables, and m_Message is refreshed only after a successful fill.
    ''' </summary>
    Public Sub Reload(Cnn As BData.BConnection)
      Try
        Me.Tables.Clear()
        Select Case m_Provider
          Case eDataProvider.ODBC_PROVIDER
            Me.m_DtaOdbc.Fill(Me)
          Case eDataProvider.OLEDB_PROVIDER
            Me.m_Dta.Fill(Me)
          Case eDataProvider.SQL_OLEDB_PROVIDER
            Me.m_DtaSQL.Fill(Me)
        End Select
        m_Message = Cnn.Setting.Message
      Catch ex As Exception
        Cnn.AddException(ex, False)
      End Try
    End Sub
    ''' <summary>
    ''' Sets m_Timeout on each command the active adapter currently holds. A command attached later
    ''' keeps its own timeout until Timeout changes again.
    ''' </summary>
    Private Sub ImpostaTimeout()
      Select Case m_Provider
        Case eDataProvider.ODBC_PROVIDER
          If Not m_DtaOdbc Is Nothing Then
            If Not m_DtaOdbc.SelectCommand Is Nothing Then m_DtaOdbc.SelectCommand.CommandTimeout = m_Timeout
            If Not m_DtaOdbc.UpdateCommand Is Nothing Then m_DtaOdbc.UpdateCommand.CommandTimeout = m_Timeout
            If Not m_DtaOdbc.InsertCommand Is Nothing Then m_DtaOdbc.InsertCommand.CommandTimeout = m_Timeout
            If Not m_DtaOdbc.DeleteCommand Is Nothing Then m_DtaOdbc.DeleteCommand.CommandTimeout = m_Timeout
          End If
        Case eDataProvider.OLEDB_PROVIDER
          If Not m_Dta Is Nothing Then
            If Not m_Dta.SelectCommand Is Nothing Then m_Dta.SelectCommand.CommandTimeout = m_Timeout
            If Not m_Dta.UpdateCommand Is Nothing Then m_Dta.UpdateCommand.CommandTimeout = m_Timeout
            If Not m_Dta.InsertCommand Is Nothing Then m_Dta.InsertCommand.CommandTimeout = m_Timeout
            If Not m_Dta.DeleteCommand Is Nothing Then m_Dta.DeleteCommand.CommandTimeout = m_Timeout
          End If
        Case eDataProvider.SQL_OLEDB_PROVIDER
          If Not m_DtaSQL Is Nothing Then
            If Not m_DtaSQL.SelectCommand Is Nothing Then m_DtaSQL.SelectCommand.CommandTimeout = m_Timeout
            If Not m_DtaSQL.UpdateCommand Is Nothing Then m_DtaSQL.UpdateCommand.CommandTimeout = m_Timeout
            If Not m_DtaSQL.InsertCommand Is Nothing Then m_DtaSQL.InsertCommand.CommandTimeout = m_Timeout
            If Not m_DtaSQL.DeleteCommand Is Nothing Then m_DtaSQL.DeleteCommand.CommandTimeout = m_Timeout
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Clearing first means a repeat call does not add the same parameters twice. If cnn.Parameters
    ''' is Nothing, the command ends with no parameters. A parameter object already held by another
    ''' command's collection makes Add throw, which lands in the Catch below.
    ''' </summary>
    Private Sub ImpostaParametri(ByRef Cmd As Data.IDbCommand, cnn As BData.BConnection)
      Dim parameter As Object
      Try
        Cmd.Parameters.Clear()
        If Not cnn.Parameters Is Nothing Then
          For Each parameter In cnn.Parameters
            Cmd.Parameters.Add(parameter)
          Next
        End If
      Catch ex As Exception
        ' Recorded and passed on: the procedure never runs with parameters missing.
        cnn.AddException(ex, False)
        Throw ex
      End Try
    End Sub

#Region "Event"
    ''' <summary>
    ''' Re-raised so subscribers handle fill errors the same way whatever adapter is active; a
    ''' handler that sets e.Continue lets Fill go on past the failing row.
    ''' </summary>
    Private Sub m_DtaOdbc_FillError(sender As Object, e As FillErrorEventArgs) Handles m_DtaOdbc.FillError
      RaiseEvent FillError(sender, e)
    End Sub

    ''' <summary>
    ''' The sender stays the adapter, not this DataSet.
    ''' </summary>
    Private Sub m_DtaOdbc_Disposed(sender As Object, e As EventArgs) Handles m_DtaOdbc.Disposed
      RaiseEvent Disposed(sender, e)
    End Sub

    Private Sub m_Dta_Disposed(sender As Object, e As EventArgs) Handles m_Dta.Disposed
      RaiseEvent Disposed(sender, e)
    End Sub

    Private Sub m_Dta_FillError(sender As Object, e As FillErrorEventArgs) Handles m_Dta.FillError
      RaiseEvent FillError(sender, e)
    End Sub

    Private Sub m_DtaSQL_FillError(sender As Object, e As FillErrorEventArgs) Handles m_DtaSQL.FillError
      RaiseEvent FillError(sender, e)
    End Sub
    Private Sub m_DtaSQL_Disposed(sender As Object, e As EventArgs) Handles m_DtaSQL.Disposed
      RaiseEvent Disposed(sender, e)
    End Sub
#End Region
  End Class
#End Region
End Namespace
