Imports EllaNix.BBaseClass
Imports EllaNix.BData
Imports EllaNix.BEnumerations
Imports EllaNix.BExceptions

''' <summary>
''' Integration tests that drive BConnection, BDataTable, BDataSet and BBaseObject against a live
''' database reached through the ODBC provider. Each test first builds its own seeded table, and
''' sometimes a procedure, so tests never share rows. The tests check connection state, parameters
''' bound by position to '?', editing and saving through data adapters, stored procedure calls,
''' transactions, single-value lookups and record objects mapped from rows. Call order matters
''' throughout: parameters are added before the command that uses them, and each Update sends only
''' the rows changed since the previous one.
''' </summary>
Public Class DataTests

    ''' <summary>Each test gets its own table (and procedure) so the tests can run side by side.</summary>
    Private Function NewTable(name As String) As String
        ' Seeds IDs 1 to 3 with Importo 10.5, 20 and 30; the counts and filters asserted below are
        ' all worked from these three rows.
        Sql("DROP TABLE IF EXISTS " & name & "; CREATE TABLE " & name & " (ID INT AUTO_INCREMENT PRIMARY KEY, Descrizione VARCHAR(50), Importo DECIMAL(10,2)); " &
            "INSERT INTO " & name & " (Descrizione, Importo) VALUES ('Primo', 10.5), ('Secondo', 20), ('Terzo', 30);")
        Return name
    End Function

    <Fact>
    Sub SettingsAndConnection()
        ' Building a connection with no settings raises BErrorSettingDB at construction, not later
        ' when it is opened.
        Assert.Throws(Of BErrorSettingDB)(Function() New BConnection(Nothing))

        Dim s As BSettingDatabase = Setting()
        ' Clone gives copia the same connection string and the ODBC provider, so s can be changed
        ' below without touching copia.
        Dim copia As BSettingDatabase = s.Clone()
        Assert.Equal(s.ConnectionString, copia.ConnectionString)
        Assert.Equal(eDataProvider.ODBC_PROVIDER, copia.Provider)
        s.NomeServer = "srv"
        ' The string is rebuilt from the current fields, so the new NomeServer appears in it at
        ' once; user and password come out empty here.
        Assert.Equal("DATA SOURCE=srv; INITIAL CATALOG=ellanix; USER ID =; PASSWORD=", s.ConnectionString)

        Dim cnn As New BConnection(Setting())
        ' A new connection starts Closed, and Stato follows each ApriDatabase and ChiudiDatabase
        ' call.
        Assert.Equal(ConnectionState.Closed, cnn.Stato)
        cnn.ApriDatabase()
        Assert.Equal(ConnectionState.Open, cnn.Stato)
        cnn.ChiudiDatabase()
        Assert.Equal(ConnectionState.Closed, cnn.Stato)
        Using clone As BConnection = cnn.Clone()
            ' ExecuteScalar runs here even though the clone has not been opened explicitly.
            Assert.Equal(1, CInt(clone.ExecuteScalar("SELECT 1")))
            ' A caller writes the SQL Server profile's one-character wildcard and a time in F_Ora into SQL.
            Dim profilo As New BSettingDatabase("srv", "db", "u", "p")
            ' 'R' plus C_LikeSing plus 'ssi' has to match the five-letter name, so the wildcard
            ' stands for exactly one character on this server; the time formatted with copia's
            ' F_Ora has to compare equal to a TIME of 14:30.
            Assert.Equal(1, CInt(clone.ExecuteScalar("SELECT COUNT(*) FROM (SELECT 'Rossi' AS N, CAST('14:30' AS TIME) AS T) x WHERE N LIKE 'R" &
                                                     profilo.C_LikeSing & "ssi' AND T = '" & #2:30:00 PM#.ToString(copia.F_Ora) & "'")))
            ' A connection closed under the object is opened again.
            clone.ApriDatabase()
            ' The inner IDbConnection is closed directly, so the wrapper is not told; the next
            ' ApriDatabase has to see the real state and open it again.
            clone.Connection.Close()
            clone.ApriDatabase()
            Assert.Equal(ConnectionState.Open, clone.Stato)
        End Using
        cnn.ApriDatabase()
        Dim aperta As IDbConnection = cnn.Connection
        ' Dispose closes the connection object that was handed out above and clears Setting.
        cnn.Dispose()
        Assert.Equal(ConnectionState.Closed, aperta.State)
        Assert.Null(cnn.Setting)
    End Sub

    <Fact>
    Sub RunSqlWithParameters()
        Dim t As String = NewTable("SqlClienti")
        Sql("DROP PROCEDURE IF EXISTS ContaClienti; CREATE PROCEDURE ContaClienti(IN pMin DECIMAL(10,2)) SELECT COUNT(*) FROM SqlClienti WHERE Importo >= pMin;")
        Dim cnn As New BConnection(Setting())

        cnn.AddParameter("d", "Quarto")
        cnn.AddParameter("i", 40)
        ' ODBC '?' markers are positional, so d and i fill the two markers in the order they were
        ' added.
        Assert.Equal(1, cnn.ExecuteNonQuery("INSERT INTO " & t & " (Descrizione, Importo) VALUES (?, ?)"))
        ' Three seeded rows plus the one just inserted give 4; COUNT comes back as a Long.
        Assert.Equal(4L, CLng(cnn.ExecuteScalar("SELECT COUNT(*) FROM " & t)))

        cnn.AddParameter("a", 1)
        cnn.AddParameter("b", 2)
        ' RemoveParameter returns True because "a" was present. Only b (value 2) then fills the
        ' single marker, which selects the second seeded row; this also relies on d and i being
        ' gone after the insert.
        Assert.True(cnn.RemoveParameter("a"))
        Assert.Equal("Secondo", cnn.ExecuteScalar("SELECT Descrizione FROM " & t & " WHERE ID = ?"))

        cnn.AddParameter("min", 20)
        ' Importo >= 20 matches 20, 30 and the inserted 40, giving 3.
        Assert.Equal(3L, CLng(cnn.ExecuteScalar("{CALL ContaClienti(?)}", CommandType.StoredProcedure)))
        cnn.AddParameter("x", 1)
        cnn.ClearParameter()
        Assert.Equal(0, cnn.Parameters.Count)

        ' Opened by Execute itself: the reader stays readable.
        Dim conta As BDataReader = cnn.Execute("SELECT COUNT(*) FROM " & t)
        Assert.True(conta.Read())
        ' Four rows: three seeded plus the insert.
        Assert.Equal(4L, CLng(conta(0)))
        conta.Close()

        cnn.ApriDatabase()
        cnn.AddParameter("min", 20)
        ' With min 20 the rows are IDs 2, 3 and 4 in ID order, which gives the three names
        ' asserted below.
        Dim dr As BDataReader = cnn.Execute("SELECT ID, Descrizione FROM " & t & " WHERE Importo >= ? ORDER BY ID")
        Assert.True(dr.HasRows)
        Assert.Equal(2, dr.FieldCount)
        Dim nomi As New List(Of String)
        While dr.Read()
            nomi.Add(dr("Descrizione"))
        End While
        ' The reader is closed before ChiudiDatabase so the connection is not shut under an open
        ' reader.
        dr.Close()
        cnn.ChiudiDatabase()
        Assert.Equal({"Secondo", "Terzo", "Quarto"}, nomi)
    End Sub

    <Fact>
    Sub OpenTableAndSaveEdits()
        Dim t As String = NewTable("ModificheClienti")
        Dim cnn As New BConnection(Setting())

        ' True opens the table read-only: rows can still be edited locally, but Update raises
        ' BErrorReadOnlyDataTable.
        Dim ro As BDataTable = cnn.ApriDT("SELECT * FROM " & t, True)
        Assert.Equal(3, ro.Rows.Count)
        ro.Rows(0)("Descrizione") = "X"
        Assert.Throws(Of BErrorReadOnlyDataTable)(Sub() ro.Update())

        cnn.ApriDatabase()
        Dim dt As BDataTable = cnn.ApriDT("SELECT * FROM " & t, False)
        ' Another connection takes ID 4, so the table's own counter and the server's differ.
        Sql("INSERT INTO " & t & " (Descrizione, Importo) VALUES ('Altro', 1)")
        Dim nuova As DataRow = dt.NewRow()
        nuova("Descrizione") = "Nuovo"
        nuova("Importo") = 5
        dt.Rows.Add(nuova)
        ' The server gives the first new row 5: a local number of the second must never be 5.
        Dim seconda As DataRow = dt.NewRow()
        seconda("Descrizione") = "Nuovo 2"
        dt.Rows.Add(seconda)
        ' Update returns the number of rows it sent. The IDs come back from the server: 5 and 6,
        ' because the other connection already took 4.
        Assert.Equal(2, dt.Update())
        Assert.Equal(5, CInt(nuova("ID")))
        Assert.Equal(6, CInt(seconda("ID")))

        ' Row 2 changed elsewhere: only the caller's WHERE still finds it.
        Sql("UPDATE " & t & " SET Importo = 99 WHERE ID = 2")
        dt.Rows(1)("Descrizione") = "Cambiato"
        ' After this call the server holds Cambiato for ID 2; the lookup below confirms it.
        dt.Update("WHERE ID = 2")
        dt.Rows(0)("Importo") = 11
        nuova("Importo") = 6
        ' Only row 0 and nuova changed since the last Update, so 2 rows are sent; row 1 was saved
        ' already.
        Assert.Equal(2, dt.Update())
        ' The table holds IDs 1, 2, 3, 5 and 6 (4 was never loaded), so Rows(2) is ID 3. That
        ' leaves 1, 2, 4, 5 and 6 on the server, which is the count of 5 asserted below.
        dt.Rows(2).Delete()
        dt.Update()
        ' The timeout passed to the constructor ends up on the adapter's select command.
        Assert.Equal(7, New BDataTable("SELECT * FROM " & t, cnn, CommandType.Text, 7).DataAdapter.SelectCommand.CommandTimeout)
        cnn.ChiudiDatabase()

        ' The connection is closed here, yet the lookups still read the saved edits: 11 from row 0
        ' and 6 from nuova.
        Assert.Equal(11, cnn.DammiCampoTbl("Importo", t, "ID = 1", NothingValue:=0))
        Assert.Equal("Cambiato", cnn.DammiCampoTbl("Descrizione", t, "ID = 2", NothingValue:=""))
        Assert.Equal(6, cnn.DammiCampoTbl("Importo", t, "ID = 5", NothingValue:=0))
        Assert.Equal(5, cnn.DammiCampoTbl("COUNT(*)", t, "", NothingValue:=0))

        Sql("INSERT INTO " & t & " (Descrizione, Importo) VALUES ('Sesto', 1)")
        ' Reload queries again through cnn. The server now has 1, 2, 4, 5, 6 and 7, so the
        ' read-only table grows from 3 rows to 6.
        ro.Reload(cnn)
        Assert.Equal(6, ro.Rows.Count)
        Dim dv As DataView = cnn.ApriDV("SELECT * FROM " & t & " ORDER BY ID")
        Assert.Equal(6, dv.Count)
        ' ApriDV returns a view that does not allow edits.
        Assert.False(dv.AllowEdit)

        ' A column name that ends with another's; the server's own errors during Update.
        Sql("DROP TABLE IF EXISTS Righe; DROP TABLE IF EXISTS Codici; CREATE TABLE Codici (ID INT AUTO_INCREMENT PRIMARY KEY, Codice VARCHAR(10) UNIQUE, SottoCodice VARCHAR(10), Note VARCHAR(10))")
        Dim codici As BDataTable = cnn.ApriDT("SELECT * FROM Codici", False)
        codici.Rows.Add(Nothing, "A", "A1", "n")
        Assert.Equal(1, codici.Update())
        codici.Rows(0)("SottoCodice") = "A2"
        Assert.Equal(1, codici.Update())
        Assert.Equal("A2", cnn.DammiCampoTbl("SottoCodice", "Codici", "Codice = 'A'", NothingValue:=""))
        Sql("INSERT INTO Codici (Codice) VALUES ('B')")
        codici.Rows.Add(Nothing, "B", "B1", "n")
        ' The UNIQUE index rejects the second 'B', which surfaces as BErrorPrimaryKeyDuplicate.
        ' The failed new row is dropped, leaving 1 row.
        Assert.Throws(Of BErrorPrimaryKeyDuplicate)(Function() codici.Update())
        Assert.Equal(1, codici.Rows.Count)
        Sql("CREATE TABLE Righe (ID INT AUTO_INCREMENT PRIMARY KEY, CodiceID INT, FOREIGN KEY (CodiceID) REFERENCES Codici (ID))")
        Dim righe As BDataTable = cnn.ApriDT("SELECT * FROM Righe", False)
        righe.Rows.Add(Nothing, 999)
        ' CodiceID 999 has no parent row, so the foreign key failure surfaces as
        ' BErrorRelationRow.
        Assert.Throws(Of BErrorRelationRow)(Function() righe.Update())
        Sql("DROP TABLE Righe")
        codici.Rows(0)("Note") = "x"
        Sql("DROP TABLE Codici")
        ' With the table gone, the error is not mapped and arrives as a plain OdbcException. The
        ' edited Note then reads its earlier value "n" again.
        Assert.IsType(Of Odbc.OdbcException)(Record.Exception(Function() codici.Update()))
        Assert.Equal("n", codici.Rows(0)("Note"))
    End Sub

    <Fact>
    Sub StoredProcedureResultSets()
        Dim t As String = NewTable("ProcClienti")
        Sql("DROP PROCEDURE IF EXISTS ClientiSopra; CREATE PROCEDURE ClientiSopra(IN pMin DECIMAL(10,2)) SELECT * FROM ProcClienti WHERE Importo >= pMin ORDER BY ID;" &
            "DROP PROCEDURE IF EXISTS ClientiTutti; CREATE PROCEDURE ClientiTutti() SELECT * FROM ProcClienti ORDER BY ID;")
        Dim cnn As New BConnection(Setting())

        ' The command uses the ODBC CALL syntax with CommandType.StoredProcedure.
        Assert.Equal(3, cnn.ApriDT("{CALL ClientiTutti()}", CommandType.StoredProcedure).Rows.Count)
        ' With min 20 the procedure returns IDs 2 and 3, so there are 2 rows and the first one is
        ' the second seeded row.
        Dim dt As BDataTable = cnn.ApriDT("{CALL ClientiSopra(?)}", New Odbc.OdbcParameter("min", 20))
        Assert.Equal("Secondo", dt.Rows(0)("Descrizione"))
        Assert.Equal(2, dt.Rows.Count)

        cnn.ApriDatabase()
        ' With min 30 only one row qualifies; SqlCommand keeps the call text so Reload can run it
        ' again.
        Dim ds As BDataSet = cnn.ApriDS("{CALL ClientiSopra(?)}", New SqlClient.SqlParameter("min", 30))
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("{CALL ClientiSopra(?)}", ds.SqlCommand)
        Sql("UPDATE " & t & " SET Importo = 50")
        ' Reload runs the same call with 30; after every Importo is set to 50, all 3 rows qualify.
        ds.Reload(cnn)
        cnn.ChiudiDatabase()
        Assert.Equal(3, ds.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Sub TransactionsCommitAndRollBack()
        Dim t As String = NewTable("TransClienti")
        Dim cnn As New BConnection(Setting())

        cnn.BeginTrans()
        cnn.ExecuteNonQuery("DELETE FROM " & t & " WHERE ID = 1")
        ' RollBackTrans undoes the delete, so the count stays at 3 after EndTrans.
        cnn.RollBackTrans()
        cnn.EndTrans()
        Assert.Equal(3L, CLng(cnn.ExecuteScalar("SELECT COUNT(*) FROM " & t)))

        cnn.BeginTrans()
        cnn.ExecuteNonQuery("DELETE FROM " & t & " WHERE ID = 1")
        cnn.CommitTrans()
        cnn.EndTrans()
        ' After EndTrans the connection is Closed, and the committed delete leaves 2 rows.
        Assert.Equal(ConnectionState.Closed, cnn.Stato)
        Assert.Equal(2L, CLng(cnn.ExecuteScalar("SELECT COUNT(*) FROM " & t)))
    End Sub

    <Fact>
    Sub Lookups()
        Dim t As String = NewTable("LookupClienti")
        Dim cnn As New BConnection(Setting())

        ' When no row matches, NothingValue is returned.
        Assert.Equal("Terzo", cnn.DammiCampoTbl("Descrizione", t, "ID = 3"))
        Assert.Equal("nessuno", cnn.DammiCampoTbl("Descrizione", t, "ID = 99", NothingValue:="nessuno"))
        Assert.Equal(-1, cnn.DammiCampoTbl("ID", t, "ID = 99", NothingValue:=-1))
        ' An unknown column gives Nothing and adds an entry to ExceptionList instead of throwing.
        Assert.Null(cnn.DammiCampoTbl("Manca", t, "ID = 1"))
        Assert.NotEmpty(cnn.ExceptionList)

        ' GeneraCodice returns the highest value plus one: 3 gives 4, and under "ID < 3" the
        ' highest is 2, giving 3. With no matching rows it returns 1.
        Assert.Equal(4L, BGlobal.GeneraCodice(t, "ID", cnn))
        Assert.Equal(3L, BGlobal.GeneraCodice(t, "ID", cnn, "ID < 3"))
        Assert.Equal(1L, BGlobal.GeneraCodice(t, "ID", cnn, "ID > 10"))
        Assert.True(BGlobal.EsistonoRecord(t, cnn, "Importo > 20"))
        Assert.False(BGlobal.EsistonoRecord(t, cnn, "Importo > 100"))
        ' A missing table raises an exception here, unlike DammiCampoTbl above.
        Assert.ThrowsAny(Of Exception)(Function() BGlobal.GeneraCodice("TabellaMancante", "ID", cnn))
        Assert.ThrowsAny(Of Exception)(Function() BGlobal.EsistonoRecord("TabellaMancante", cnn))
    End Sub

    <Fact>
    Sub BulkInsertNeedsSqlServer()
        Dim cnn As New BConnection(Setting())
        Dim dt As New BDataTable()
        dt.Columns.Add("Descrizione")
        dt.Rows.Add("x")
        ' On this ODBC connection InsertDT returns False and records exactly one exception.
        Assert.False(cnn.InsertDT(dt, "BulkClienti", New BColumnBind With {.ColumnSource = "Descrizione", .ColumnDestination = "Descrizione"}))
        Assert.Single(cnn.ExceptionList)
    End Sub

    ''' <summary>
    ''' Record object for RecordClienti that can be loaded by ID, from a DataRow, or through a
    ''' procedure call.
    ''' </summary>
    Public Class Cliente
        Inherits BBaseObject
        Public Property Importo As Decimal
        Public Sub New(id As Integer, cnn As BConnection)
            MyBase.New(id, "RecordClienti", cnn)
        End Sub
        Public Sub New(dr As DataRow, cnn As BConnection)
            MyBase.New(dr, cnn)
        End Sub
        Public Sub New(sp As String, cnn As BConnection, ParamArray p As SqlClient.SqlParameter())
            MyBase.New(sp, cnn, p)
        End Sub
        ''' <summary>
        ''' Copies the row's columns into the properties; InverseMappingData writes the same three
        ''' columns back.
        ''' </summary>
        Public Overrides Function MappingData(dr As DataRow) As Boolean
            ID = dr("ID")
            Descrizione = dr("Descrizione")
            Importo = dr("Importo")
            Return True
        End Function
        Public Overrides Sub InverseMappingData(ByRef Row As DataRow)
            Row("ID") = ID
            Row("Descrizione") = Descrizione
            Row("Importo") = Importo
        End Sub
        Public Function Tabella() As BDataTable
            Return GetTable()
        End Function
    End Class

    <Fact>
    Sub RecordObjects()
        Dim t As String = NewTable("RecordClienti")
        Sql("DROP PROCEDURE IF EXISTS CercaCliente; CREATE PROCEDURE CercaCliente(IN pNome VARCHAR(50)) SELECT * FROM RecordClienti WHERE Descrizione = pNome;")
        Dim cnn As New BConnection(Setting())

        ' Loads the row with ID 2; an ID with no row leaves IsNothing True.
        Dim c As New Cliente(2, cnn)
        Assert.False(c.IsNothing)
        Assert.Equal("Secondo", c.Descrizione)
        Assert.Equal(20D, c.Importo)
        Assert.True(New Cliente(99, cnn).IsNothing)

        Dim sp As New Cliente("{CALL CercaCliente(?)}", cnn, New SqlClient.SqlParameter("nome", "Terzo"))
        Assert.Equal(3, sp.ID)

        ' GetTable returns the table's schema with no rows, which is enough for NewRow.
        Dim tabella As BDataTable = c.Tabella()
        Assert.Equal(0, tabella.Rows.Count)
        Dim r As DataRow = tabella.NewRow()
        ' FillDataRow writes this object's values into r, and a new Cliente built from r reads the
        ' same ID back.
        c.FillDataRow(r)
        Assert.Equal("Secondo", r("Descrizione"))
        Dim daRiga As New Cliente(r, cnn)
        Assert.Equal(2, daRiga.ID)

        ' The JSON holds the mapped properties but no connection member.
        Dim json As String = c.ToJson()
        Assert.Contains("""Descrizione"":""Secondo""", json)
        Assert.DoesNotContain("Connection", json)
    End Sub
End Class
