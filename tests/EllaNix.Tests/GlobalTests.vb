Imports EllaNix.BEnumerations
Imports EllaNix.BFormule
Imports EllaNix.BGlobal

''' <summary>
''' Unit tests for the BGlobal helpers (strings, numbers, dates, paths, files, images, Italian
''' plurals and the tax code) and for the BExpressions condition parser. xUnit creates a new
''' instance for each test, so the constructor applies ItCulture before every test; the expected
''' texts rely on it for comma decimals, dot grouping and Italian names.
''' </summary>
Public Class GlobalTests

    Public Sub New()
        ItCulture()
    End Sub

    <Fact>
    Sub Strings()
        ' Positions are 1-based: "c" is the third character.
        Assert.Equal(3, BGlobal.TrovaCar("abcd", "c"))
        ' A multi-character separator is counted as a whole: two "||" in the text.
        Assert.Equal(2, BGlobal.ContaSeparatori("a||b||c", "||"))
        Assert.Equal(0, BGlobal.ContaSeparatori("", ";"))
        ' The part index is 1-based and the default separator is "|".
        Assert.Equal("due", BGlobal.PrendiParteStr("uno|due|tre", 2))
        Assert.Equal("tre", BGlobal.PrendiParteStr("uno;due;tre", 3, ";"))
        ' Pads on the left up to length 5; longer input comes back whole, not cut.
        Assert.Equal("00042", BGlobal.AggiungiCaratteri("0", 5, "42"))
        Assert.Equal("123456", BGlobal.AggiungiCaratteri("0", 5, "123456"))
        Assert.Equal("Mario Rossi", BGlobal.UppercaseFirstLetter("mario rossi"))
        Assert.Equal("ABC", BGlobal.FormattaTesto("abc", VbStrConv.Uppercase))
        Assert.Equal("Ciao Anna, benvenuta su Sito", BGlobal.BFormat("Ciao {0}, benvenuta su {1}", "Anna", "Sito"))
    End Sub

    <Fact>
    Sub NumbersAndFormatting()
        ' RNDZero rounds to the nearest multiple of 10^2: 1249.4 goes to 1200 and -1250.2 goes to
        ' -1300.
        Assert.Equal(2.35, BGlobal.RND(2.346, 2))
        Assert.Equal(1200.0, BGlobal.RNDZero(1249.4, 2))
        Assert.Equal(-1300.0, BGlobal.RNDZero(-1250.2, 2))
        ' Two decimals by default, with dot grouping and comma decimals; DBNull formats as zero.
        Assert.Equal("1.234.567,50", BGlobal.FormattaNumero(1234567.5))
        Assert.Equal("-12,346", BGlobal.FormattaNumero(-12.3456, 3))
        Assert.Equal("0,00", BGlobal.FormattaNumero(DBNull.Value))
        ' The dot-decimal text is shown with Italian separators and without the trailing zero;
        ' empty text gives "0".
        Assert.Equal("1.234,5", BGlobal.VisionaNumero("1234.5", 2))
        Assert.Equal("0", BGlobal.VisionaNumero("", 2))
        ' Italian-formatted text parses back, and text that is not a number gives 0.
        Assert.Equal(1234.5, BGlobal.PrendiNumero("1.234,5"))
        Assert.Equal(0.0, BGlobal.PrendiNumero("abc"))
        ' A zero is blanked by default; passing False keeps it.
        Assert.Equal("", BGlobal.FormattaTestoNumerico("0"))
        Assert.Equal("0", BGlobal.FormattaTestoNumerico("0", False))
        Assert.Equal("5,16", BGlobal.Converti(10000, True))
        Assert.Equal("19.400", BGlobal.Converti(10, False))
        ' 100 plus 22% is 122 and minus 22% is 78. Removing the included 22% from 122 divides by
        ' 1.22, giving 100.
        Assert.Equal(122.0, BGlobal.AggiungiPerCento(100, 22), 6)
        Assert.Equal(78.0, BGlobal.SottraiPerCento(100, 22), 6)
        Assert.Equal(100.0, BGlobal.ScorporaPerCento(122, 22), 6)
        Assert.Equal(22.0, BGlobal.CalcolaPerCento(100, 22), 6)
        Assert.Equal("05/04/2026", BGlobal.FormattaData(#4/5/2026#))
        ' An empty nullable date formats as an empty string.
        Assert.Equal("", BGlobal.FormattaData(CType(Nothing, Date?)))
        Assert.Equal("14:30", BGlobal.FormattaOra(#2:30:00 PM#))
        Assert.Equal("Sì", BGlobal.FormattaBool(True))
        Assert.Equal("MARZO", BGlobal.FormattaMese(eMesi.MARZO))
        Assert.Equal(#4/5/2026#, BGlobal.PrendiData("05/04/2026").Value)
        Assert.False(BGlobal.PrendiData("").HasValue)
        Assert.Equal("", BGlobal.PrendiStringa(Nothing))
        ' The Italian word for true reads as True.
        Assert.True(BGlobal.PrendiBool("vero"))
        Assert.False(BGlobal.PrendiBool("no"))
        Assert.Equal(CByte(1), BGlobal.CBoolOracle(True))
    End Sub

    <Fact>
    Sub Dates()
        Assert.Equal("Domenica", BGlobal.GiornoSettimana(#4/5/2026#))
        Assert.Equal(#2/1/2024#, BGlobal.InizioMese(#2/17/2024#))
        ' FineMese follows leap years, so February ends on the 29th.
        Assert.Equal(#2/29/2024#, BGlobal.FineMese(#2/17/2024#))
        Assert.Equal(#1/1/2025#, BGlobal.InizioAnno(#6/6/2025#))
        Assert.Equal(#12/31/2025#, BGlobal.FineAnno(#6/6/2025#))
        ' Gregorian rule: divisible by 400 is a leap year, by 100 is not, by 4 is.
        Assert.True(BGlobal.Bisestile(2000))
        Assert.False(BGlobal.Bisestile(1900))
        Assert.True(BGlobal.Bisestile(2024))
        Assert.Equal(#3/31/2024#, BGlobal.Pasqua(2024))
        Assert.Equal(#4/20/2025#, BGlobal.Pasqua(2025))
        Assert.Equal(#4/5/2026#, BGlobal.Pasqua(2026))
        Assert.Equal(#4/19/2076#, BGlobal.Pasqua(2076))
        ' By default the Monday after Easter matches; with both optional flags False the same day
        ' does not.
        Assert.True(BGlobal.VerificaPasqua(#4/6/2026#))
        Assert.False(BGlobal.VerificaPasqua(#4/6/2026#, False, False))
        Assert.True(BGlobal.VerificaLunediInAbis(#4/6/2026#))
        Dim msg As String = ""
        ' Festivo returns True and sets msg through the ByRef argument to the holiday's name; an
        ' ordinary weekday gives False.
        Assert.True(BGlobal.Festivo(#6/2/2026#, True, msg))
        Assert.Equal("Festa della Repubblica...", msg)
        Assert.True(BGlobal.Festivo(#12/26/2026#, True, msg))
        Assert.Equal("S.Stefano...", msg)
        Assert.False(BGlobal.Festivo(#6/3/2026#))
    End Sub

    <Fact>
    Sub EmailSyntax()
        Assert.True(BGlobal.IsSyntaxEmailCorrect("mario.rossi@esempio.it"))
        ' A domain without a dot is rejected, and so is a local part that starts with a digit.
        Assert.False(BGlobal.IsSyntaxEmailCorrect("mario@esempio"))
        Assert.False(BGlobal.IsSyntaxEmailCorrect("1mario@esempio.it"))
    End Sub

    <Fact>
    Sub PathsAndFiles()
        Assert.Equal("C:\dati\a.txt", BGlobal.CreatePathFile("C:\dati", "a.txt"))
        ' The backslash is added only when it is missing; an empty folder gives the bare file
        ' name.
        Assert.Equal("C:\dati\a.txt", BGlobal.CreatePathFile("C:\dati\", "a.txt"))
        Assert.Equal("a.txt", BGlobal.CreatePathFile("", "a.txt"))
        Assert.Equal("ftp://srv/dir/a.txt", BGlobal.CreatePathFileWeb("ftp://srv/dir", "a.txt"))
        Assert.Equal("a.txt", BGlobal.CreatePathFileWeb("", "a.txt"))
        Assert.Equal("a.txt", BGlobal.GetFileName("/tmp/dati/a.txt"))
        Assert.Equal("a.txt", BGlobal.GetFileName("a.txt"))
        ' Forward slashes are accepted, but the folder comes back with backslashes.
        Assert.Equal("\tmp\dati", BGlobal.GetPath("/tmp/dati/a.txt"))
        Assert.Equal(".txt", BGlobal.GetExtension("C:\dati\a.txt"))
        Assert.Equal("~/img/a.png", BGlobal.GetRelativeUrl("/img/a.png"))
        ' A site path gets the "~" prefix; an empty path gives "#".
        Assert.Equal("#", BGlobal.GetRelativeUrl(""))

        Dim path As String = TempFile(".bin")
        Try
            Dim body As String = "AB" & Chr(200) & Chr(10)
            Assert.True(BGlobal.WriteBinaryFile(path, body))
            ' Each character is written as one byte, so Chr(200) becomes the single byte 200 and
            ' not a UTF-8 pair; both read helpers turn the bytes back into the same string.
            Assert.Equal({65, 66, 200, 10}, IO.File.ReadAllBytes(path).Select(Function(b) CInt(b)))
            Assert.Equal(body, BGlobal.ReadBinaryFile(path))
            Assert.Equal(body, BGlobal.GetStringFromByte(IO.File.ReadAllBytes(path)))
            ' A missing file reads as an empty string.
            Assert.Equal("", BGlobal.ReadBinaryFile(path & ".manca"))

            IO.File.Delete(path)
            Assert.True(BGlobal.ScriviFile(path, "riga 1"))
            ' Each call appends one line, and the first call creates the file.
            Assert.True(BGlobal.ScriviFile(path, "riga 2"))
            Assert.Equal({"riga 1", "riga 2"}, IO.File.ReadAllLines(path))

            Dim png As Byte()
            Using bmp As New Drawing.Bitmap(3, 2)
                bmp.SetPixel(0, 0, Drawing.Color.Red)
                Using ms As New IO.MemoryStream()
                    bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    png = ms.ToArray()
                End Using
            End Using
            ' SetByteImage returns the path it wrote; GetByteImage returns Nothing for a missing
            ' file.
            Assert.Equal(path, BGlobal.SetByteImage(png, path))
            Assert.Equal(png, BGlobal.GetByteImage(path))
            Assert.Null(BGlobal.GetByteImage(path & ".manca"))
            ' The data URL uses the image/gif media type even for these PNG bytes.
            Assert.Equal("data:image/gif;base64," & Convert.ToBase64String(png), BGlobal.GetUrlImage(png))
            Using img As Drawing.Image = BGlobal.PrendiImage(png)
                Assert.Equal(3, img.Width)
                Assert.Equal(Drawing.Color.Red.ToArgb(), CType(img, Drawing.Bitmap).GetPixel(0, 0).ToArgb())
            End Using
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Sub ItalianPluralAndSingular()
        ' Endings change by rule: -o to -i, -ca to -che, -ia to -ie, -e to -i. A foreign word
        ' takes -s in one case and stays the same in the others.
        Assert.Equal("Articoli", BGlobal.Plurale("Articolo"))
        Assert.Equal("Banche", BGlobal.Plurale("Banca"))
        Assert.Equal("Famiglie", BGlobal.Plurale("Famiglia"))
        Assert.Equal("Fornitori", BGlobal.Plurale("Fornitore"))
        Assert.Equal("Tickets", BGlobal.Plurale("Ticket"))
        Assert.Equal("Film", BGlobal.Plurale("Film"))
        Assert.Equal("Bar", BGlobal.Plurale("Bar"))
        Assert.Equal("Articolo", BGlobal.Singolare("Articoli"))
        Assert.Equal("Banca", BGlobal.Singolare("Banche"))
        Assert.Equal("Utente", BGlobal.Singolare("Utenti"))
        Assert.Equal("Sport", BGlobal.Singolare("Sport"))
        ' Only the first part of a camel-case name changes, and it is capitalized.
        Assert.Equal("DateNascita", BGlobal.Plurale("dataNascita"))
        Assert.Equal("", BGlobal.Plurale(""))
    End Sub

    <Fact>
    Sub ItalianTaxCode()
        Assert.Equal("RSSMRA80A01H501U", BGlobal.CalcolaCodiceFiscale("Mario", "Rossi", "01/01/1980", "H501", True))
        ' The female code adds 40 to the day of birth, so 15 becomes 55.
        Assert.Equal("RSSMRA85E55H501Z", BGlobal.CalcolaCodiceFiscale("Maria", "Rossi", "15/05/1985", "H501", False))
        Assert.Equal("BNCGFR90T20F205L", BGlobal.CalcolaCodiceFiscale("Gianfranco", "Bianchi", "20/12/1990", "F205", True))
        ' The month letter maps to its month number; a letter that is not in the table gives -1.
        Assert.Equal(6, BGlobal.GetMeseNumericoDaCodiceFiscale("H"))
        Assert.Equal(-1, BGlobal.GetMeseNumericoDaCodiceFiscale("Z"))
    End Sub

    Private Function Leggi(c As BCondition) As String
        ' Renders a condition as "[!]FieldA Operatore [!]FieldB Congiunzione" so each case
        ' compares as one string.
        Return String.Format("{0}{1} {2} {3}{4} {5}", If(c.NotFieldA, "!", ""), c.FieldA, c.Operatore, If(c.NotFieldB, "!", ""), c.FieldB, c.Congunzione)
    End Function

    <Fact>
    Sub ExpressionsParse()
        ' Input is uppercased. Keywords are matched as whole words, so COLOR is not split at OR
        ' and ANDREA is not split at AND.
        Dim casi As New Dictionary(Of String, String) From {
            {"a = 1", "A UGUALE 1 NESSUNA"}, {"A <> 'x'", "A DIVERSO 'X' NESSUNA"},
            {"A > 5", "A MAGGIORE 5 NESSUNA"}, {"A >= 5", "A MAGGIOREUGUALE 5 NESSUNA"},
            {"A < 5", "A MINORE 5 NESSUNA"}, {"A <= 5", "A MINOREUGUALE 5 NESSUNA"},
            {"NOME LIKE 'AB%'", "NOME SIMILE 'AB%' NESSUNA"}, {"NOT A = NOT B", "!A UGUALE !B NESSUNA"},
            {"NOME = ANDREA", "NOME UGUALE ANDREA NESSUNA"}, {"COLOR = 1", "COLOR UGUALE 1 NESSUNA"}}
        For Each c In casi
            Dim e As New BExpressions(c.Key)
            Assert.Equal(c.Value, Leggi(e.Conditions.Single()))
        Next

        Dim catena As New BExpressions("A = 1 AND B > 2 OR C <= 3")
        ' Each condition carries the link that follows it, and the last one gets NESSUNA; with no
        ' group, SubExpressions is Nothing.
        Assert.Equal({"A UGUALE 1 AND", "B MAGGIORE 2 OR", "C MINOREUGUALE 3 NESSUNA"}, catena.Conditions.Select(AddressOf Leggi))
        Assert.Null(catena.SubExpressions)

        Dim gruppo As New BExpressions("X = 0 OR (A = 1 AND B = 2)")
        ' The parenthesised part becomes a sub-expression, and the condition before it keeps the
        ' OR.
        Assert.Equal("X UGUALE 0 OR", Leggi(gruppo.Conditions.Single()))
        Assert.Equal({"A UGUALE 1 AND", "B UGUALE 2 NESSUNA"}, gruppo.SubExpressions.Single().Conditions.Select(AddressOf Leggi))

        Dim annidato As New BExpressions("((A = 1) AND B = 2)")
        Dim esterno As BExpressions = annidato.SubExpressions.Single()
        Assert.Equal("B UGUALE 2 NESSUNA", Leggi(esterno.Conditions.Single()))
        ' Nested parentheses nest the sub-expressions too: the inner group lives under the outer
        ' one.
        Assert.Equal("A UGUALE 1 NESSUNA", Leggi(esterno.SubExpressions.Single().Conditions.Single()))

        Dim due As New BExpressions("(A = 1 OR B = 2) AND (C = 3)")
        ' With no condition outside the groups, Conditions is Nothing; the first group carries the
        ' AND that joins it to the second.
        Assert.Null(due.Conditions)
        Assert.Equal(2, due.SubExpressions.Count)
        Assert.Equal(BCondition.eCongiunzione.And, due.SubExpressions(0).Congunzione)
        Assert.Equal({"A UGUALE 1 OR", "B UGUALE 2 NESSUNA"}, due.SubExpressions(0).Conditions.Select(AddressOf Leggi))
        Assert.Equal("C UGUALE 3 NESSUNA", Leggi(due.SubExpressions(1).Conditions.Single()))

        ' No blanks around the parentheses; a group takes the nearest link after it, else before it.
        Dim attaccato As New BExpressions("(A=1)AND(B=2)")
        Assert.Null(attaccato.Conditions)
        Assert.Equal({"A UGUALE 1 NESSUNA", "B UGUALE 2 NESSUNA"}, attaccato.SubExpressions.Select(Function(g) Leggi(g.Conditions.Single())))
        Assert.Equal("X UGUALE 0 OR", Leggi(New BExpressions("X=0 OR(Y=1)").Conditions.Single()))
        ' A leading group takes the OR after it; a trailing group takes the OR before it.
        Dim primo As New BExpressions("(A = 1) OR B = 2 AND C = 3")
        Assert.Equal(BCondition.eCongiunzione.Or, primo.SubExpressions.Single().Congunzione)
        Assert.Equal({"B UGUALE 2 AND", "C UGUALE 3 NESSUNA"}, primo.Conditions.Select(AddressOf Leggi))
        Assert.Equal(BCondition.eCongiunzione.Or, New BExpressions("A = 1 AND B = 2 OR (C = 3)").SubExpressions.Single().Congunzione)

        Dim errata As New BExpressions("A = 1 AND (B = 2")
        ' An unclosed parenthesis marks the expression as wrong and leaves Conditions Nothing.
        Assert.True(errata.IsWrongExpression)
        Assert.Null(errata.Conditions)
    End Sub
End Class
