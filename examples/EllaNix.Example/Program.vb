Imports EllaNix.BData
Imports EllaNix.BEnumerations
Imports EllaNix.BGlobal
Imports EllaNix.BLog

' Reads a delimited file into a table, writes it out as fixed-width records, computes Italian
' tax codes, tells whether a date is a holiday and logs what it did. Needs no server.
Module Program

    ''' <summary>
    ''' Every field built here gets NumeroDecimali 2 and FormatoDataOra "yyyyMMdd" whatever its
    ''' type, so callers only pick the name, width, data type and format.
    ''' </summary>
    Function Campo(nome As String, lung As Integer, tipo As eTipoDatoCodificaTracciato, formato As eFormatoCampoCodificaTracciato) As BCodificaTracciatoCampo
        Return New BCodificaTracciatoCampo With {.NomeCampo = nome, .LungCampo = lung, .TipoDatoCampo = tipo,
            .FormatoCampo = formato, .NumeroDecimali = 2, .FormatoDataOra = "yyyyMMdd"}
    End Function

    Sub Main()
        ' UTF8Encoding(False) emits no byte order mark, so accented names print without stray
        ' leading bytes.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' All input and output paths are resolved against the executable's folder, so clienti.csv
        ' has to sit beside the program.
        Dim cartella As String = AppDomain.CurrentDomain.BaseDirectory
        Dim cnn As New BConnection()

        ' 1. Delimited file to table
        Dim clienti As BDataTable = cnn.ApriDT(Path.Combine(cartella, "clienti.csv"), ";")
        Console.WriteLine("Righe lette da clienti.csv: " & clienti.Rows.Count)

        ' 2. Tax code of each customer
        clienti.Columns.Add("CodiceFiscale")
        ' CodiceFiscale is added before this loop so each row has a column to fill, and the CSV
        ' must supply Nome, Cognome, Nascita, Comune and Sesso.
        For Each r As DataRow In clienti.Rows
            ' The last argument is True only when Sesso equals "M" under the default binary
            ' comparison, so "m" or any other value is passed as False.
            r("CodiceFiscale") = BGlobal.CalcolaCodiceFiscale(r("Nome"), r("Cognome"), r("Nascita"), r("Comune"), r("Sesso") = "M")
            Console.WriteLine(String.Format("{0} {1}: {2}", r("Nome"), r("Cognome"), r("CodiceFiscale")))
        Next

        ' 3. Table to fixed-width records
        Dim tracciato As New BCodificaTracciato()
        ' The widths set here add up to 57 characters per record (10+8+8+4+1+10+16).
        tracciato.AggiungiCampo(Campo("Cognome", 10, eTipoDatoCodificaTracciato.TESTO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        tracciato.AggiungiCampo(Campo("Nome", 8, eTipoDatoCodificaTracciato.TESTO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        tracciato.AggiungiCampo(Campo("Nascita", 8, eTipoDatoCodificaTracciato.DATA, eFormatoCampoCodificaTracciato.FORMATO_DATA_ORA))
        tracciato.AggiungiCampo(Campo("Comune", 4, eTipoDatoCodificaTracciato.TESTO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        tracciato.AggiungiCampo(Campo("Sesso", 1, eTipoDatoCodificaTracciato.TESTO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        ' Importo is not added by this program, so it has to come from clienti.csv.
        tracciato.AggiungiCampo(Campo("Importo", 10, eTipoDatoCodificaTracciato.NUMERICO, eFormatoCampoCodificaTracciato.ZERI_INIZIALI_VIRGOLA_VIRTUALE))
        tracciato.AggiungiCampo(Campo("CodiceFiscale", 16, eTipoDatoCodificaTracciato.TESTO, eFormatoCampoCodificaTracciato.SPAZI_FINALI))
        Dim tracciatoFile As String = Path.Combine(cartella, "clienti.txt")
        cnn.ScriviFile(clienti, tracciatoFile, tracciato)
        Console.WriteLine("Tracciato scritto in " & tracciatoFile & ":")
        ' The brackets make trailing space padding visible.
        For Each riga As String In File.ReadAllLines(tracciatoFile)
            Console.WriteLine("  [" & riga & "]")
        Next

        ' 4. Holidays
        Dim msg As String = ""
        ' Visual Basic date literals are always read month first, whatever the machine's culture.
        For Each giorno As Date In {#6/2/2026#, #4/6/2026#, #6/3/2026#}
            ' msg is cleared on each pass so text from the previous day cannot carry into this
            ' day's line.
            msg = ""
            Dim festivo As Boolean = BGlobal.Festivo(giorno, True, msg)
            Console.WriteLine(String.Format("{0} {1}: {2} {3}", BGlobal.GiornoSettimana(giorno), BGlobal.FormattaData(giorno),
                                            If(festivo, "festivo", "lavorativo"), msg))
        Next

        ' 5. Log
        Dim log As New BLogTracerConfig With {.PathFileEvents = Path.Combine(cartella, "Log"), .PathFileErrors = Path.Combine(cartella, "Log")}
        BLogTracer.WriteLog(eSeverity.INFORMATION, "EllaNix.Example", clienti.Rows.Count & " clienti scritti in " & tracciatoFile, log)
        ' Prints the last line of the events file, which is expected to be the entry just written,
        ' and Last throws on an empty file.
        Console.WriteLine("Log: " & File.ReadAllLines(Path.Combine(log.PathFileEvents, log.FileEvents)).Last())
    End Sub
End Module
