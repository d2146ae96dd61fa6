' Runs sp_help for one database object when constructed and turns its result sets into owner,
' type, creation date, column, index and primary-key lists, keeping the raw DataSet in DS. The
' constructor fills everything through InitClass, and IsNothing is True when that call throws,
' returns no DataSet or returns fewer than five tables. IsAPrimaryKey, FindBColumn and HasIdentity
' afterwards only search the lists built there.
Namespace BUtility.SQL
''' <summary>
''' Restituisce tutte le info relative a un oggetto del database(campi struttura ecc)
''' </summary>
Public Class BSQLHelp

    ''' <summary>
    ''' Read only inside InitClass, which only the constructor calls, so assigning another procedure
    ''' name after construction changes nothing.
    ''' </summary>
    Public K_SP As String = "sp_help"

#Region "Parametri"
    Private Property Cnn() As BData.BConnection
        Get
            Return _Cnn
        End Get
        Set(ByVal Value As BData.BConnection)
            _Cnn = Value
        End Set
    End Property
    Public ReadOnly Property IsNothing() As Boolean
        Get
            Return _IsNothing
        End Get
    End Property

    Public ReadOnly Property ObjName() As String
        Get
            Return _ObjName
        End Get
    End Property

    Public Property Owner() As String
        Get
            Return _Owner
        End Get
        Set(ByVal Value As String)
            _Owner = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal Value As String)
            _Type = Value
        End Set
    End Property

    Public Property DataCreazione() As Date?
        Get
            Return _DataCreazione
        End Get
        Set(ByVal Value As Date?)
            _DataCreazione = Value
        End Set
    End Property

    Public Property Columns() As List(Of BSQLHelpColumn)
        Get
            Return _Columns
        End Get
        Set(ByVal Value As List(Of BSQLHelpColumn))
            _Columns = Value
        End Set
    End Property

    Public Property Indeces() As List(Of BSQLHelpIndex)
        Get
            Return _Indeces
        End Get
        Set(ByVal Value As List(Of BSQLHelpIndex))
            _Indeces = Value
        End Set
    End Property

    Public Property PrimaryKey() As List(Of BSQLPrimaryKey)
        Get
            Return _PrimaryKey
        End Get
        Set(ByVal Value As List(Of BSQLPrimaryKey))
            _PrimaryKey = Value
        End Set
    End Property

    Public Property DS() As BData.BDataSet
        Get
            Return _DS
        End Get
        Set(ByVal Value As BData.BDataSet)
            _DS = Value
        End Set
    End Property

    Private _Cnn As BData.BConnection
    Private _IsNothing As Boolean
    Private _ObjName As String = ""
    Private _Owner As String
    Private _Type As String
    Private _DataCreazione As Date?
    Private _Columns As List(Of BSQLHelpColumn)
    Private _Indeces As List(Of BSQLHelpIndex)
    Private _PrimaryKey As List(Of BSQLPrimaryKey)
    Private _DS As BData.BDataSet

#End Region

    Public Sub New(ByVal BCnn As BData.BConnection, ByVal ObjName As String)
        Cnn = BCnn
        _ObjName = ObjName
        ' InitClass runs once here; the object is still built on failure, so callers check
        ' IsNothing before using the lists.
        _IsNothing = Not InitClass()
    End Sub

    Private Function InitClass() As Boolean
        Try

            ' The lists are created before the procedure runs, so Columns, Indeces and PrimaryKey
            ' are empty rather than Nothing even when the call later fails.
            If Columns Is Nothing Then Columns = New List(Of BSQLHelpColumn)
            If Indeces Is Nothing Then Indeces = New List(Of BSQLHelpIndex)
            If PrimaryKey Is Nothing Then PrimaryKey = New List(Of BSQLPrimaryKey)

            Columns.Clear()
            DS = Cnn.ApriDS(K_SP, New SqlClient.SqlParameter("objname", _ObjName))

            ' Tables 0 to 2 are read unconditionally below, so more than four tables are required;
            ' tables 5 and 6 are each checked again before use.
            If Not DS Is Nothing AndAlso DS.Tables.Count > 4 Then

                If DS.Tables(0).Rows.Count > 0 Then
                    With DS.Tables(0).Rows(0)
                        ' Appending an empty string turns a DBNull owner or type into an empty
                        ' string.
                        Owner = .Item("Owner") & ""
                        Type = .Item("Type") & ""
                        DataCreazione = CType(.Item("Created_datetime"), Date?)
                    End With
                End If

                If DS.Tables(1).Rows.Count > 0 Then

                    For Each row As DataRow In DS.Tables(1).Rows
                        Dim drIdentity As DataRow = Nothing
                        ' Table 2 is searched for a row naming this column as identity; single
                        ' quotes are doubled so a name like col'a becomes 'col''a' in the filter.
                        Dim IdentityRows As DataRow() = DS.Tables(2).Select("identity = '" & CStr(row.Item("Column_Name")).Replace("'", "''") & "'")

                        ' drIdentity stays Nothing for columns without a matching identity row.
                        If Not IdentityRows Is Nothing AndAlso IdentityRows.Length > 0 Then
                            drIdentity = IdentityRows(0)
                        End If

                        Columns.Add(New BSQLHelpColumn(row, drIdentity))
                    Next

                End If

                If DS.Tables.Count > 5 AndAlso DS.Tables(5).Rows.Count > 0 Then

                    For Each row As DataRow In DS.Tables(5).Rows
                        Indeces.Add(New BSQLHelpIndex(row))
                    Next

                End If

                If DS.Tables.Count > 6 AndAlso DS.Tables(6).Rows.Count > 0 Then

                    For Each row As DataRow In DS.Tables(6).Rows
                        ' Only constraint rows whose type contains PRIMARY KEY in any case are
                        ' kept, so a type such as primary key (clustered) matches.
                        If row.Item("Constraint_type").ToString.ToUpper.Contains("PRIMARY KEY") Then
                            PrimaryKey.Add(New BSQLPrimaryKey(row))
                        End If
                    Next

                End If

            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The name match is exact and case-sensitive, unlike FindBColumn.
    ''' </summary>
    Public Function IsAPrimaryKey(ByVal Campo As String) As Boolean
        For Each k As BSQLPrimaryKey In PrimaryKey

            ' Campo counts as a key if it is one of the names in any primary key entry's constraint_keys.
            If k.Keys.Any(Function(c) c.Nome = Campo) Then
                Return True
            End If

        Next
        Return False
    End Function

    Public Function FindBColumn(ByVal Nome As String) As BSQLHelpColumn
        If Columns Is Nothing Then Return Nothing

        For Each c As BSQLHelpColumn In Columns

            ' Compares upper-cased names, so id and ID both match, and returns the first column
            ' found.
            If c.Column_Name.ToUpper = Nome.ToUpper Then
                Return c
            End If

        Next

        Return Nothing
    End Function

    Public Function HasIdentity() As Boolean
        If Columns Is Nothing Then Return False

        For Each c As BSQLHelpColumn In Columns
            ' Returns True as soon as any column has its Identity flag set; an empty list gives
            ' False.
            If c.Identity = True Then Return True
        Next

        Return False
    End Function

End Class
End Namespace
