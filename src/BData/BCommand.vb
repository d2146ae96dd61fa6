' Wraps one database command for a provider chosen at construction: ODBC, OLE DB or SqlClient.
' Only that provider's command object is created, and each member switches on the stored provider
' to reach the matching command and connection fields. The SQL text and command type are held here
' and copied onto the command, together with the connection, at the start of every Execute call,
' so they can change between runs. Parameters and the transaction go straight onto the live
' command and persist across executions until cleared.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports EllaNix.BEnumerations
Imports EllaNix.BExceptions

Namespace BData
Public Class bCommand
    Implements IDisposable

    ''' <summary>
    ''' Set only by the constructors, so the three command/connection pairs below are used one pair
    ''' at a time.
    ''' </summary>
    Private m_ProviderSQL As eDataProvider
    Private m_Cmd As OleDbCommand
    Private m_CmdSQL As SqlCommand
    Private m_CmdOdbc As OdbcCommand
    Private m_Cnn As OleDbConnection
    Private m_CnnSQL As SqlConnection
    Private m_CnnODBC As OdbcConnection
    Private m_SqlCommand As String = ""
    Private m_CommandType As CommandType = CommandType.Text
    ''' <summary>
    ''' Matches the 30-second default CommandTimeout of the ADO.NET command classes, so a new
    ''' command and this field agree until Timeout is set.
    ''' </summary>
    Private m_Timeout As Integer = 30

    ''' <summary>
    ''' Creates the command for the current provider only. For any other provider value, such as
    ''' ORACLE_PROVIDER, all three command fields stay Nothing. The constructors that take SQL text
    ''' set m_SqlCommand before calling this, so the command starts with that text.
    ''' </summary>
    Private Sub _New()
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                m_CmdOdbc = New OdbcCommand(m_SqlCommand)
            Case eDataProvider.OLEDB_PROVIDER
                m_Cmd = New OleDbCommand(m_SqlCommand)
            Case eDataProvider.SQL_OLEDB_PROVIDER
                m_CmdSQL = New SqlCommand(m_SqlCommand)
        End Select
    End Sub

    Public Sub New(ProviderSQL As eDataProvider)
        m_ProviderSQL = ProviderSQL
        _New()
    End Sub

    Public Sub New(ProviderSQL As eDataProvider, SQLCommand As String)
        m_SqlCommand = SQLCommand
        m_ProviderSQL = ProviderSQL
        _New()
    End Sub

    ''' <summary>
    ''' The connection is cast with CType, so a connection of another provider type raises
    ''' InvalidCastException here. The Connection setter raises BErrorProviderDB for the same
    ''' mismatch instead.
    ''' </summary>
    Public Sub New(ProviderSQL As eDataProvider, SQLCommand As String, Connection As IDbConnection)
        m_SqlCommand = SQLCommand
        m_ProviderSQL = ProviderSQL
        _New()
        Select Case ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                m_CnnODBC = CType(Connection, OdbcConnection)
            Case eDataProvider.OLEDB_PROVIDER
                m_Cnn = CType(Connection, OleDbConnection)
            Case eDataProvider.SQL_OLEDB_PROVIDER
                m_CnnSQL = CType(Connection, SqlConnection)
        End Select
    End Sub

    ''' <summary>
    ''' Clears and disposes the provider's command. Connections are not closed or disposed here, so
    ''' their lifetime stays with the caller.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Cmd IsNot Nothing Then
            m_Cmd.Parameters.Clear()
            m_Cmd.Dispose()
            m_Cmd = Nothing
        End If
        If m_CmdSQL IsNot Nothing Then
            m_CmdSQL.Parameters.Clear()
            m_CmdSQL.Dispose()
            m_CmdSQL = Nothing
        End If
        If m_CmdOdbc IsNot Nothing Then
            m_CmdOdbc.Parameters.Clear()
            m_CmdOdbc.Dispose()
            m_CmdOdbc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The stored connection is attached to the command only at execution time, and for ODBC also
    ''' when a transaction is set. Replacing it between calls therefore redirects the next Execute.
    ''' For ORACLE_PROVIDER the setter does nothing.
    ''' </summary>
    Public Property Connection As IDbConnection
        Set(Value As IDbConnection)
            Select Case m_ProviderSQL
                Case eDataProvider.ODBC_PROVIDER
                    If TypeOf Value Is OdbcConnection Then
                        m_CnnODBC = CType(Value, OdbcConnection)
                    Else
                        Throw New BErrorProviderDB()
                    End If
                Case eDataProvider.OLEDB_PROVIDER
                    If TypeOf Value Is OleDbConnection Then
                        m_Cnn = CType(Value, OleDbConnection)
                    Else
                        Throw New BErrorProviderDB()
                    End If
                Case eDataProvider.SQL_OLEDB_PROVIDER
                    If TypeOf Value Is SqlConnection Then
                        m_CnnSQL = CType(Value, SqlConnection)
                    Else
                        Throw New BErrorProviderDB()
                    End If
                Case eDataProvider.ORACLE_PROVIDER
            End Select
        End Set

        Get
            Dim objRet As IDbConnection

            ' Returns Nothing for a provider value without a connection field.
            Select Case m_ProviderSQL
                Case eDataProvider.ODBC_PROVIDER
                    objRet = m_CnnODBC
                Case eDataProvider.OLEDB_PROVIDER
                    objRet = m_Cnn
                Case eDataProvider.SQL_OLEDB_PROVIDER
                    objRet = m_CnnSQL
                Case Else
                    objRet = Nothing
            End Select

            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Works only for the three providers that _New builds a command for. The transaction's type
    ''' must match the provider, or BErrorProviderDB is thrown.
    ''' </summary>
    Public Property Transiction As IDbTransaction
        Set(Value As IDbTransaction)
            Select Case m_ProviderSQL
                Case eDataProvider.ODBC_PROVIDER
                    If TypeOf Value Is OdbcTransaction Then
                        ' Joined to the connection first: Mono's OdbcCommand drops its transaction
                        ' when the execute call later assigns a different connection.
                        m_CmdOdbc.Connection = m_CnnODBC
                        m_CmdOdbc.Transaction = CType(Value, OdbcTransaction)
                    Else
                        Throw New BErrorProviderDB()
                    End If
                Case eDataProvider.OLEDB_PROVIDER
                    If TypeOf Value Is OleDbTransaction Then
                        ' For OLE DB and SqlClient only the command's Transaction is set; the
                        ' connection is attached later by the Execute call.
                        m_Cmd.Transaction = CType(Value, OleDbTransaction)
                    Else
                        Throw New BErrorProviderDB()
                    End If
                Case eDataProvider.SQL_OLEDB_PROVIDER
                    If TypeOf Value Is SqlTransaction Then
                        m_CmdSQL.Transaction = CType(Value, SqlTransaction)
                    Else
                        Throw New BErrorProviderDB()
                    End If
            End Select
        End Set

        Get
            Dim objRet As IDbTransaction

            Select Case m_ProviderSQL
                Case eDataProvider.ODBC_PROVIDER
                    objRet = m_CmdOdbc.Transaction
                Case eDataProvider.OLEDB_PROVIDER
                    objRet = m_Cmd.Transaction
                Case eDataProvider.SQL_OLEDB_PROVIDER
                    objRet = m_CmdSQL.Transaction
                Case Else
                    objRet = Nothing
            End Select

            Return objRet
        End Get
    End Property

    Public Property SQLCommand As String
        Set(Value As String)
            m_SqlCommand = Value
        End Set
        Get
            Return m_SqlCommand
        End Get
    End Property

    Public Property CommandType As CommandType
        Set(Value As CommandType)
            ' TableDirect is replaced by Text for every provider but OLEDB_PROVIDER.
            If Value = System.Data.CommandType.TableDirect And m_ProviderSQL <> eDataProvider.OLEDB_PROVIDER Then
                m_CommandType = System.Data.CommandType.Text
            Else
                m_CommandType = Value
            End If
        End Set
        Get
            Return m_CommandType
        End Get
    End Property

    Public Property Timeout As Integer
        Set(Value As Integer)
            ' Pushed to the command only when the value changes, so setting 30 on a new instance
            ' leaves the command at its own default.
            If m_Timeout <> Value Then
                m_Timeout = Value
                ImpostaTimeout()
            End If
        End Set
        Get
            Return m_Timeout
        End Get
    End Property

    ''' <summary>
    ''' Returns the command's live collection, so items added through it sit alongside those added
    ''' with AddParameter.
    ''' </summary>
    Public ReadOnly Property Parameters As IDataParameterCollection
        Get
            Dim objRet As IDataParameterCollection

            Select Case m_ProviderSQL
                Case eDataProvider.ODBC_PROVIDER
                    objRet = m_CmdOdbc.Parameters
                Case eDataProvider.OLEDB_PROVIDER
                    objRet = m_Cmd.Parameters
                Case eDataProvider.SQL_OLEDB_PROVIDER
                    objRet = m_CmdSQL.Parameters
                Case Else
                    objRet = Nothing
            End Select

            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Exposes the underlying provider command for operations this class does not wrap. Its
    ''' CommandText, CommandType and Connection are overwritten on the next Execute call.
    ''' </summary>
    Public ReadOnly Property Command As IDbCommand
        Get
            Dim objRet As IDbCommand

            Select Case m_ProviderSQL
                Case eDataProvider.ODBC_PROVIDER
                    objRet = m_CmdOdbc
                Case eDataProvider.OLEDB_PROVIDER
                    objRet = m_Cmd
                Case eDataProvider.SQL_OLEDB_PROVIDER
                    objRet = m_CmdSQL
                Case Else
                    objRet = Nothing
            End Select

            Return objRet
        End Get
    End Property


    ''' <summary>
    ''' Returns the provider's affected-row count for INSERT, UPDATE and DELETE; for other
    ''' statements ADO.NET providers return -1.
    ''' </summary>
    Public Function ExecuteNonQuery() As Integer
        Dim objCmd As IDbCommand = Nothing
        Dim NewConnection As Boolean = False
        Dim returnValue As Integer

        ' Every Execute method starts the same way: pick the provider command, attach the stored
        ' connection, then copy the text and type. This is why settings made after construction
        ' take effect here.
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                objCmd = m_CmdOdbc
                objCmd.Connection = m_CnnODBC
            Case eDataProvider.OLEDB_PROVIDER
                objCmd = m_Cmd
                objCmd.Connection = m_Cnn
            Case eDataProvider.SQL_OLEDB_PROVIDER
                objCmd = m_CmdSQL
                objCmd.Connection = m_CnnSQL
        End Select

        objCmd.CommandText = m_SqlCommand
        objCmd.CommandType = m_CommandType

        ' Opens the connection in any state other than Open. A connection must already be set,
        ' either by the constructor or by the Connection property.
        If objCmd.Connection.State <> ConnectionState.Open Then
            objCmd.Connection.Open()
            NewConnection = False
        End If

        returnValue = objCmd.ExecuteNonQuery()
        If NewConnection Then
            objCmd.Connection.Close()
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Wraps the provider's data reader in a BDataReader built for the same provider. The returned
    ''' reader still reads through the command's connection.
    ''' </summary>
    Public Function ExecuteReader() As BDataReader
        Dim DataRet As New BDataReader(m_ProviderSQL)
        Dim objCmd As IDbCommand = Nothing
        Dim NewConnection As Boolean = False

        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                objCmd = m_CmdOdbc
                objCmd.Connection = m_CnnODBC
            Case eDataProvider.OLEDB_PROVIDER
                objCmd = m_Cmd
                objCmd.Connection = m_Cnn
            Case eDataProvider.SQL_OLEDB_PROVIDER
                objCmd = m_CmdSQL
                objCmd.Connection = m_CnnSQL
        End Select

        objCmd.CommandText = m_SqlCommand
        objCmd.CommandType = m_CommandType

        If objCmd.Connection.State <> ConnectionState.Open Then
            objCmd.Connection.Open()
            NewConnection = False
        End If

        DataRet.DataReader = objCmd.ExecuteReader()

        If NewConnection Then
            objCmd.Connection.Close()
        End If

        Return DataRet
    End Function

    ''' <summary>
    ''' Passes CommandBehavior through unchanged; with CloseConnection, closing the returned reader
    ''' also closes the connection.
    ''' </summary>
    Public Function ExecuteReader(TipoComando As CommandBehavior) As BDataReader
        Dim DataRet As New BDataReader(m_ProviderSQL)
        Dim objCmd As IDbCommand = Nothing
        Dim NewConnection As Boolean = False

        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                objCmd = m_CmdOdbc
                objCmd.Connection = m_CnnODBC
            Case eDataProvider.OLEDB_PROVIDER
                objCmd = m_Cmd
                objCmd.Connection = m_Cnn
            Case eDataProvider.SQL_OLEDB_PROVIDER
                objCmd = m_CmdSQL
                objCmd.Connection = m_CnnSQL
        End Select

        objCmd.CommandText = m_SqlCommand
        objCmd.CommandType = m_CommandType

        If objCmd.Connection.State <> ConnectionState.Open Then
            objCmd.Connection.Open()
            NewConnection = False
        End If

        DataRet.DataReader = objCmd.ExecuteReader(TipoComando)

        If NewConnection Then
            objCmd.Connection.Close()
        End If

        Return DataRet
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there are no rows. A database
    ''' NULL comes back as DBNull.Value.
    ''' </summary>
    Public Function ExecuteScalar() As Object
        Dim objCmd As IDbCommand = Nothing
        Dim NewConnection As Boolean = False
        Dim returnValue As Object

        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                objCmd = m_CmdOdbc
                objCmd.Connection = m_CnnODBC
            Case eDataProvider.OLEDB_PROVIDER
                objCmd = m_Cmd
                objCmd.Connection = m_Cnn
            Case eDataProvider.SQL_OLEDB_PROVIDER
                objCmd = m_CmdSQL
                objCmd.Connection = m_CnnSQL
        End Select

        objCmd.CommandText = m_SqlCommand
        objCmd.CommandType = m_CommandType

        If objCmd.Connection.State <> ConnectionState.Open Then
            objCmd.Connection.Open()
            NewConnection = False
        End If

        returnValue = objCmd.ExecuteScalar()

        If NewConnection Then
            objCmd.Connection.Close()
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The parameter is added first, then looked up by name to set its value. With ODBC and OLE DB
    ''' in Text mode, placeholders are positional "?" marks, so AddParameter calls must follow the
    ''' placeholder order.
    ''' </summary>
    Public Sub AddParameter(ParamName As String, ParamValue As Object)
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                m_CmdOdbc.Parameters.Add(New OdbcParameter() With {.ParameterName = ParamName})
                m_CmdOdbc.Parameters(ParamName).Value = ParamValue
            Case eDataProvider.OLEDB_PROVIDER
                m_Cmd.Parameters.Add(New OleDbParameter() With {.ParameterName = ParamName})
                m_Cmd.Parameters(ParamName).Value = ParamValue
            Case eDataProvider.SQL_OLEDB_PROVIDER
                m_CmdSQL.Parameters.Add(New SqlParameter() With {.ParameterName = ParamName})
                m_CmdSQL.Parameters(ParamName).Value = ParamValue
        End Select
    End Sub

    ''' <summary>
    ''' The parameter must be the current provider's parameter type; any other type raises
    ''' InvalidCastException from CType.
    ''' </summary>
    Public Sub AddParameter(Param As IDbDataParameter)
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                m_CmdOdbc.Parameters.Add(CType(Param, OdbcParameter))
            Case eDataProvider.OLEDB_PROVIDER
                m_Cmd.Parameters.Add(CType(Param, OleDbParameter))
            Case eDataProvider.SQL_OLEDB_PROVIDER
                m_CmdSQL.Parameters.Add(CType(Param, SqlParameter))
        End Select
    End Sub

    ''' <summary>
    ''' Adds in array order, which is the order positional placeholders consume.
    ''' </summary>
    Public Sub AddParameter(ParamArray Params As IDbDataParameter())
        For Each MyParam In Params
            AddParameter(MyParam)
        Next
    End Sub

    ''' <summary>
    ''' Parameters otherwise persist across Execute calls, so clear them before reusing the instance
    ''' for a different statement.
    ''' </summary>
    Public Sub ClearParameter()
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                m_CmdOdbc.Parameters.Clear()
            Case eDataProvider.OLEDB_PROVIDER
                m_Cmd.Parameters.Clear()
            Case eDataProvider.SQL_OLEDB_PROVIDER
                m_CmdSQL.Parameters.Clear()
        End Select
    End Sub

    ''' <summary>
    ''' Value goes to the collection's Remove(Object), which takes the parameter object itself, not
    ''' its name.
    ''' </summary>
    Public Sub RemoveParameter(Value As Object)
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                m_CmdOdbc.Parameters.Remove(Value)
            Case eDataProvider.OLEDB_PROVIDER
                m_Cmd.Parameters.Remove(Value)
            Case eDataProvider.SQL_OLEDB_PROVIDER
                m_CmdSQL.Parameters.Remove(Value)
        End Select
    End Sub

    ''' <summary>
    ''' Writes only to the provider's command and skips it if it does not exist. For ORACLE_PROVIDER
    ''' the new timeout is kept only in m_Timeout.
    ''' </summary>
    Private Sub ImpostaTimeout()
        Select Case m_ProviderSQL
            Case eDataProvider.ODBC_PROVIDER
                If m_CmdOdbc IsNot Nothing Then m_CmdOdbc.CommandTimeout = m_Timeout
            Case eDataProvider.OLEDB_PROVIDER
                If m_Cmd IsNot Nothing Then m_Cmd.CommandTimeout = m_Timeout
            Case eDataProvider.SQL_OLEDB_PROVIDER
                If m_CmdSQL IsNot Nothing Then m_CmdSQL.CommandTimeout = m_Timeout
        End Select

    End Sub
End Class
End Namespace
