Imports EllaNix.BUtility
Imports EllaNix.BUtility.SQL

Public Class UtilityTests

    <Fact>
    Sub IniFilesThroughTheProfileApi()
        ' The same temporary file receives every write, so each later Leggi sees the combined
        ' result of the earlier Scrivi calls.
        Dim ini As String = TempFile(".ini")
        Try
            BINI.Scrivi(ini, "Database", "Server", "srv1")
            BINI.Scrivi(ini, "Database", "Nome", "contabilita")
            BINI.Scrivi(ini, "Posta", "Porta", "25")
            ' Rewriting an existing key must replace its value in place: the raw-line check below
            ' expects Server=srv2 still first under [Database], not appended after Nome.
            BINI.Scrivi(ini, "Database", "Server", "srv2")
            BINI.Scrivi(ini, "Sede", "Citta", "Forlì")
            Assert.Equal("Forlì", BINI.Leggi(ini, "Sede", "Citta"))
            Assert.Equal("srv2", BINI.Leggi(ini, "Database", "Server"))
            ' Section and key lookups must ignore case, since "database" and "NOME" find values
            ' written as "Database" and "Nome".
            Assert.Equal("contabilita", BINI.Leggi(ini, "database", "NOME"))
            Assert.Equal("25", BINI.Leggi(ini, "Posta", "Porta"))
            Assert.Equal({"[Database]", "Server=srv2", "Nome=contabilita", "[Posta]", "Porta=25", "[Sede]", "Citta=Forlì"}, IO.File.ReadAllLines(ini))
            ' A key that is absent from an existing section raises a plain Exception, not an empty
            ' result.
            Assert.StartsWith("Impossibile eseguire l'operazione", Assert.Throws(Of Exception)(Function() BINI.Leggi(ini, "Posta", "Manca")).Message)
            Dim manca As String = ini & ".manca"
            ' A missing file is reported with a distinct message that ends with the full path.
            Assert.Equal("Impossibile trovare il file " & manca, Assert.Throws(Of Exception)(Function() BINI.Leggi(manca, "Posta", "Porta")).Message)
        Finally
            IO.File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Sub ZipThroughRar()
        ' The temporary name is used as a folder path here, and that folder holds both the sources
        ' and every archive.
        Dim cartella As String = TempFile("")
        IO.Directory.CreateDirectory(cartella)
        Try
            Dim uno As String = IO.Path.Combine(cartella, "uno.txt")
            Dim due As String = IO.Path.Combine(cartella, "due.txt")
            IO.File.WriteAllText(uno, "primo")
            IO.File.WriteAllText(due, "secondo")
            Dim zip As New BZip(IO.Path.Combine(cartella, "archivio.dat"), "")
            ' The default rar path is checked before it is replaced with the one from the
            ' environment.
            Assert.Equal("C:\PROGRAMMI\WINRAR\rar.exe", zip.PathRar)
            zip.PathRar = Env("ELLANIX_RAR")
            ' The archive name given with .dat is reported back with a .zip extension.
            Assert.Equal(IO.Path.Combine(cartella, "archivio.zip"), zip.File)
            Assert.True(zip.AddFile(uno))
            Assert.True(zip.AddFile(due))
            ' A nonexistent source file makes AddFile return False instead of throwing.
            Assert.False(zip.AddFile(IO.Path.Combine(cartella, "manca.txt")))
            Dim elenco As String = Esegui("unzip", "-l " & zip.File)
            Assert.Contains("uno.txt", elenco)
            Assert.Contains("due.txt", elenco)

            ' The self-extracting archive lands beside the zip with an .exe extension and must
            ' still list as a zip.
            Assert.True(zip.CreaAutoestraente())
            Dim sfx As String = IO.Path.Combine(cartella, "archivio.exe")
            Assert.Contains("due.txt", Esegui("unzip", "-l " & sfx))

            Dim commento As String = IO.Path.Combine(cartella, "il commento.txt")
            ' A comment path containing a space is written with a path= line, and that text must
            ' also appear as the archive comment.
            Assert.True(zip.CreaAutoestraente(commento, "C:\Destinazione"))
            Assert.Equal("path=C:\Destinazione", IO.File.ReadAllText(commento).Trim())
            Assert.Contains("path=C:\Destinazione", Esegui("unzip", "-z " & sfx))
        Finally
            IO.Directory.Delete(cartella, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table whose untyped columns take the values positionally, then returns the
    ''' row still attached to it.
    ''' </summary>
    Private Function Riga(colonne As String(), ParamArray valori As Object()) As DataRow
        Dim t As New DataTable()
        For Each c As String In colonne
            t.Columns.Add(c)
        Next
        Return t.Rows.Add(valori)
    End Function

    <Fact>
    Sub TableMetadata()
        ' Until columns or keys are added, the helper reports IsNothing, empty lists and no
        ' identity.
        Dim help As New BSQLHelp(New BData.BConnection(Setting()), "Clienti")
        Assert.True(help.IsNothing)
        Assert.Empty(help.Columns)
        Assert.Empty(help.Indeces)
        Assert.Empty(help.PrimaryKey)
        Assert.False(help.HasIdentity())

        ' These names mirror the column-description result set of SQL Server's sp_help.
        Dim colonne As String() = {"Column_name", "Type", "Computed", "Length", "Prec", "Scale", "Nullable", "TrimTrailingBlanks", "FixedLenNullInSource", "Collation"}
        Dim identita As DataRow = Riga({"Identity", "Seed", "Increment", "Not For Replication"}, "ID", "1", "1", "0")
        ' Prec and Scale carry trailing spaces as sp_help returns them, and only the id column
        ' gets an identity row.
        Dim id As New BSQLHelpColumn(Riga(colonne, "ID", "int", "no", "4", "10   ", "0    ", "no", "(n/a)", "(n/a)", DBNull.Value), identita)
        Dim nome As New BSQLHelpColumn(Riga(colonne, "Nome", "nvarchar", "no", "100", "", "", "yes", "(n/a)", "(n/a)", "Latin1_General_CI_AS"), Nothing)
        Dim note As New BSQLHelpColumn(Riga(colonne, "Note", "nvarchar", "no", "-1", "", "", "yes", "(n/a)", "(n/a)", "Latin1_General_CI_AS"), Nothing)
        Dim codice As New BSQLHelpColumn(Riga(colonne, "Codice", "char", "no", "8", "", "", "no", "no", "no", "Latin1_General_CI_AS"), Nothing)
        Dim importo As New BSQLHelpColumn(Riga(colonne, "Importo", "decimal", "no", "9", "18   ", "2    ", "yes", "(n/a)", "(n/a)", DBNull.Value), Nothing)
        Assert.Equal("int", id.GetFullType())
        Assert.True(id.Identity)
        Assert.False(id.Nullable)
        ' The nvarchar Length of 100 is halved to 50 characters.
        Assert.Equal("nvarchar(50)", nome.GetFullType())
        Assert.True(nome.Nullable)
        ' Length -1 becomes MAX, and True upper-cases the type.
        Assert.Equal("NVARCHAR(MAX)", note.GetFullType(True))
        Assert.Equal("char(8)", codice.GetFullType())
        ' True also turns char into VARCHAR, keeping the length.
        Assert.Equal("VARCHAR(8)", codice.GetFullType(True))
        ' Decimal uses the trimmed Prec and Scale, 18 and 2, and ignores Length 9.
        Assert.Equal("decimal(18,2)", importo.GetFullType())
        Dim ora As New BSQLHelpColumn(Riga(colonne, "Ora", "time", "no", "5", "16   ", "7    ", "yes", "(n/a)", "(n/a)", DBNull.Value), Nothing)
        ' Time keeps only the scale: Length 5 and Prec 16 are ignored, giving time(7).
        Assert.Equal("time(7)", ora.GetFullType())

        Dim pk As New BSQLPrimaryKey(Riga({"constraint_type", "constraint_name", "delete_action", "update_action", "status_enabled", "status_for_replication", "constraint_keys"},
                                          "PRIMARY KEY (clustered)", "PK_Clienti", "(n/a)", "(n/a)", "(n/a)", "(n/a)", "ID, Codice"))
        ' constraint_keys "ID, Codice" is split on commas and trimmed into two names.
        Assert.Equal({"ID", "Codice"}, pk.Keys.Select(Function(k) k.Nome))

        help.Columns.AddRange({id, nome, codice})
        help.PrimaryKey.Add(pk)
        Assert.True(help.IsAPrimaryKey("Codice"))
        Assert.False(help.IsAPrimaryKey("Nome"))
        ' Matching is on whole column names, so the prefix "Cod" is not a key.
        Assert.False(help.IsAPrimaryKey("Cod"))
        ' The lookup ignores case and returns the same instance that was added.
        Assert.Same(nome, help.FindBColumn("NOME"))
        Assert.Null(help.FindBColumn("Manca"))
        Assert.True(help.HasIdentity())
    End Sub
End Class
