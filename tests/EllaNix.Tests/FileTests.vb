Imports EllaNix.BData
Imports EllaNix.BEnumerations
Imports EllaNix.BIO

''' <summary>
''' Tests that read text files into BDataTable through a BConnection built without settings, and
''' write tables back with ScriviFile. Delimited files take their column names from the header line.
''' Fixed-width files are described by a BCodificaTracciato, whose fields each give a name, a
''' zero-based start, a length, a data type and a padding format; the same layout drives both
''' reading and writing.
''' </summary>
Public Class FileTests

    <Fact>
    Sub DelimitedFileToTableAndBack()
        Dim path As String = TempFile(".csv")
        ' The header line names the columns. Fields can be empty, and the trailing line break adds
        ' no row.
        IO.File.WriteAllText(path, "Codice;Nome;Citta" & vbCrLf & "1;Rossi;Forlì" & vbCrLf & ";Bianchi;" & vbCrLf)
        Dim cnn As New BConnection()
        Try
            Dim dt As BDataTable = cnn.ApriDT(path, ";")
            Assert.Equal({"Codice", "Nome", "Citta"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal("Bianchi", dt.Rows(1)("Nome"))

            Dim f As New BFile(path)
            Assert.True(f.Exist)
            ' With True as the third argument this file yields no rows at all.
            Assert.Equal(0, cnn.ApriDT(f, ";", True).Rows.Count)
            ' WriteAllText writes UTF-8 by default, so decoding as UTF-8 keeps the accented
            ' letter.
            Dim conEncoding As BDataTable = cnn.ApriDT(f, ";", False, Text.Encoding.UTF8)
            Assert.Equal("Forlì", conEncoding.Rows(0)("Citta"))

            ' Nothing means success. The rewritten file has no header line, and empty fields stay
            ' empty between the separators.
            Assert.Null(cnn.ScriviFile(dt, path, "|"))
            Assert.Equal({"1|Rossi|Forlì", "|Bianchi|"}, IO.File.ReadAllLines(path))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    Private Function Campo(nome As String, pos As Integer, lung As Integer, tipo As eTipoDatoCodificaTracciato, formato As eFormatoCampoCodificaTracciato) As BCodificaTracciatoCampo
        ' Every field gets 2 decimals and a yyyyMMdd pattern; each one only matters for the field
        ' types that use it.
        Return New BCodificaTracciatoCampo With {.NomeCampo = nome, .PosizioneCampo = pos, .LungCampo = lung, .TipoDatoCampo = tipo, .FormatoCampo = formato, .NumeroDecimali = 2, .FormatoDataOra = "yyyyMMdd"}
    End Function

    <Fact>
    Sub FixedWidthRecords()
        ItCulture()
        Dim cod As New BCodificaTracciato()
        ' The third argument may be a numeric string or an enum name: "2" resolves to
        ' ZERI_INIZIALI.
        cod.AggiungiCampo("Provvisorio", 3)
        cod.AggiungiCampo("Altro", 3, "2")
        Assert.Equal(eFormatoCampoCodificaTracciato.ZERI_INIZIALI, cod("Altro").FormatoCampo)
        cod.AggiungiCampo("Testuale", 3, "SPAZI_INIZIALI")
        Assert.Equal(eFormatoCampoCodificaTracciato.SPAZI_INIZIALI, cod("Testuale").FormatoCampo)
        cod.EliminaCampo("Altro")
        cod.SvuotaCampo()
        Assert.Equal(0, cod.Count)
        ' The fields cover 0-4, 5-12, 13-16, 17-24 and 25-27, so a full record is 28 characters.
        cod.AggiungiCampo(Campo("Codice", 0, 5, eTipoDatoCodificaTracciato.TESTO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        cod.AggiungiCampo(Campo("Importo", 5, 8, eTipoDatoCodificaTracciato.NUMERICO, eFormatoCampoCodificaTracciato.ZERI_INIZIALI_VIRGOLA_VIRTUALE))
        cod.AggiungiCampo(Campo("Qta", 13, 4, eTipoDatoCodificaTracciato.NUMERICO, eFormatoCampoCodificaTracciato.ZERI_INIZIALI))
        cod.AggiungiCampo(Campo("Data", 17, 8, eTipoDatoCodificaTracciato.DATA, eFormatoCampoCodificaTracciato.FORMATO_DATA_ORA))
        cod.AggiungiCampo(Campo("Sigla", 25, 3, eTipoDatoCodificaTracciato.NUMERICO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        Assert.Equal(#3/15/2026#, cod("Data").CodificaData("20260315"))

        Dim path As String = TempFile(".txt")
        Dim cnn As New BConnection()
        Try
            ' Line one gives "AB" after trimming, 00001250 with two virtual decimals gives 12.50,
            ' and 0012 gives 12. The blank line adds no row, and the short third line has no date,
            ' so it reads DBNull.
            IO.File.WriteAllText(path, "AB   00001250001220260315  7" & vbCrLf & vbCrLf & "ABCDE00000100000" & vbCrLf)
            Dim dt As BDataTable = cnn.ApriDT(path, cod)
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal("AB", dt.Rows(0)("Codice"))
            Assert.Equal(12.5, CDbl(dt.Rows(0)("Importo")))
            Assert.Equal(12, CInt(dt.Rows(0)("Qta")))
            Assert.Equal(#3/15/2026#, CDate(dt.Rows(0)("Data")))
            Assert.Equal(DBNull.Value, dt.Rows(1)("Data"))

            Dim uscita As New BDataTable()
            For Each n As String In {"Codice", "Importo", "Qta", "Data", "Sigla"}
                uscita.Columns.Add(n)
            Next
            ' "ABCDEFGHIJ" is cut to 5 characters, and "3,5" is read with Italian decimals and
            ' written as 00000350. The dd/MM/yyyy text is rewritten as yyyyMMdd.
            uscita.Rows.Add("ABCDEFGHIJ", "3,5", "7", "05/04/2026", "9")
            uscita.Rows.Add("", "12", "0", "01/12/2025", "10")
            Assert.Null(cnn.ScriviFile(uscita, path, cod))
            ' An empty Codice becomes five spaces. Each line ends right after Sigla's digits, with
            ' no padding up to its length of 3.
            Assert.Equal({"ABCDE000003500007202604059", "     000012000000202512011" & "0"}, IO.File.ReadAllLines(path))

            cod.SeparatoreCampo = ";"
            cod.PrefissoRigo = "R"
            cnn.ScriviFile(uscita, path, cod)
            ' With a separator and a prefix, each line starts with R and the fields are joined by
            ' ';', each still padded to its own width.
            Assert.Equal("R     ;00001200;0000;20251201;10", IO.File.ReadAllLines(path)(1))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub
End Class
