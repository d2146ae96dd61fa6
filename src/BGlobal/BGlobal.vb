Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports EllaNix.BData
Imports EllaNix.BLog

Namespace BGlobal
    Public Module BGlobal

#Region "Definizioni private"
        ''' <summary>
        ''' Month letters for the fiscal code date block. Members take the values 1 to 12 in
        ''' declaration order, so converting a month number to this enum and calling ToString gives
        ''' its letter. A number outside 1–12 prints as digits instead.
        ''' </summary>
        Private Enum eCFMesi As Byte
            A = 1
            B
            C
            D
            E
            H
            L
            M
            P
            R
            S
            T
        End Enum
        ''' <summary>
        ''' Letters A to Z are numbered 0 to 25. The remainder of the check sum modulo 26 therefore
        ''' maps straight to the check letter through ToString.
        ''' </summary>
        Private Enum eCFControllo As Byte
            A = 0
            B
            C
            D
            E
            F
            G
            H
            I
            J
            K
            L
            M
            N
            O
            P
            Q
            R
            S
            T
            U
            V
            W
            X
            Y
            Z
        End Enum
#End Region

#Region "Manipolazione Stringhe"
        ''' <summary>
        ''' Ritorna la posizione del carattere cercato
        ''' </summary>
        ''' <param name="s"></param>
        ''' <param name="Car"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TrovaCar(ByVal s As String, ByVal Car As String) As Byte
            ' InStr is 1-based and returns 0 when Car is absent, so callers test the result
            ' against 0. FormattaNumero uses this to find the decimal comma.
            Return InStr(s, Car)
        End Function

        ''' <summary>
        ''' Conta i separatori di una stringa
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <param name="Car"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ContaSeparatori(ByVal Str As String, ByVal Car As String) As Integer
            ' Splitting on Car gives one more part than there are separators, hence the minus one.
            ' For example, "a|b|c" with "|" gives three parts and returns 2. An empty string
            ' returns 0 before any split.
            If Str = "" Then Return 0
            Return Str.Split(New String() {Car}, StringSplitOptions.None).Length - 1
        End Function

        ''' <summary>
        ''' Divide la stringa in parti in base al separatore e ne prende una parte 
        ''' </summary>
        ''' <param name="Str">stringa principale</param>
        ''' <param name="P">parte da prendere</param>
        ''' <param name="Car">separatore</param>
        ''' <returns>stringa</returns>
        ''' <remarks></remarks>
        Public Function PrendiParteStr(ByVal Str As String, ByVal P As Byte, _
            Optional ByVal Car As String = "|") As String
            Dim i As Integer
            Dim K As Integer
            Dim StrParte As String = ""  'Stringa ritornata
            Dim S As String
            Dim Sep As String
            Dim C As String

            ' Walks the string once, counting separators in K, and collects characters while K
            ' equals P-1, so P is 1-based. "aa|bb|cc" with P=2 returns "bb". A P past the last
            ' part, or P=0, returns "".
            K = 0
            ' Only the first character of Car acts as the separator. An empty Car falls back to
            ' the pipe.
            If Car = "" Then Car = "|"
            Sep = Left(Car, 1)

            For i = 1 To Len(Str)
                S = Mid(Str, i, 1)
                If S = Sep Then K += 1
                If K = P - 1 Then
                    C = S
                    ' The separator itself is never copied into the part. Neither are control
                    ' characters below code 32, such as CR or LF at line ends.
                    If Not C = Sep Then
                        If Not Asc(C) < 32 Then StrParte += S
                    End If
                End If
            Next
            Return StrParte
        End Function
        ''' <summary>
        ''' Estende il testo di quanti caratteri è lungo il campo in cui è inserito
        ''' </summary>
        ''' <param name="Carattere"></param>
        ''' <param name="NumCarattere"></param>
        ''' <param name="Testo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AggiungiCaratteri(ByVal Carattere As String, ByVal NumCarattere As Byte, ByVal Testo As String) As String
            ' Left-pads Testo with Carattere up to NumCarattere, so ("0", 5, "42") gives "00042".
            ' Text already at or beyond that width comes back unchanged. StrDup repeats only the
            ' first character of Carattere.
            If Testo.Length > NumCarattere Then Return Testo
            Return StrDup(NumCarattere - Testo.Length, Carattere) & Testo
        End Function

        ''' <summary>
        ''' Mette in maiuscolo la prima lettera di ogni parola
        ''' </summary>
        ''' <param name="val"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function UppercaseFirstLetter(ByVal val As String) As String
            ' ProperCase also lowers the rest of each word, so "mARIO rossi" becomes "Mario
            ' Rossi".
            Return StrConv(val, VbStrConv.ProperCase)
        End Function
#End Region

#Region "Manipolazione numeri"
        ''' <summary>
        ''' Arrotonda un valore al numero di cifre decimali indicato
        ''' </summary>
        ''' <param name="n">Valore da arrotondare</param>
        ''' <param name="c">Numero di cifre decimali</param>
        ''' <returns>Valore arrotondato</returns>
        ''' <remarks></remarks>
        Public Function RND(ByVal n As Double, ByVal c As Byte) As Double
            ' Math.Round with no mode rounds halves to the even neighbour, so RND(2.5, 0) is 2 and
            ' RND(3.5, 0) is 4. Every caller in this module inherits that behaviour.
            Return Math.Round(n, c)
        End Function
        ''' <summary>
        ''' Arrotonda un valore e azzera a zero i valori non significativi
        ''' </summary>
        ''' <param name="N"></param>
        ''' <param name="NumZero">Numero di cifre da valutare</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RNDZero(ByVal N As Double, ByVal NumZero As Byte) As Double
            Dim Arrotondato As Double
            Dim Stringa As String
            Dim Num As Double
            Dim Num10 As Double
            Dim J As Integer
            Dim Risultato As Double

            ' First rounds to a whole number, then to the nearest multiple of 10^NumZero. It works
            ' on the magnitude and restores the sign at the end, so negatives round symmetrically.
            ' With NumZero=2, 1234.6 goes 1235 → 12.35 → 12 → 1200, while 1250 goes 12.5 → 13 →
            ' 1300.
            Arrotondato = RND(N, 0)
            Num = Math.Abs(Arrotondato)

            ' Builds the divisor as "1" followed by NumZero zeros. NumZero=0 gives 1, so only the
            ' whole-number rounding applies.
            Stringa = "1"
            For J = 1 To NumZero
                Stringa = Stringa & "0"
            Next
            Num10 = Val(Stringa)
            Risultato = Num / Num10
            Num = Int(Risultato)
            ' A remainder above 0.499999 rounds up, so exact halves go up here rather than to the
            ' even neighbour as in RND.
            If Risultato - Num > 0.499999 Then Num += 1
            Num = Num * Num10
            If Arrotondato >= 0 Then
                Return Num
            Else
                Return -Num
            End If
        End Function

        ''' <summary>
        ''' Format applies a .NET custom date pattern. In the default pattern, "/" is replaced by
        ''' the current culture's date separator.
        ''' </summary>
        Public Function FormattaData(ByVal Data As Date, Optional ByVal Formato As String = "dd/MM/yyyy") As String
            Return Format(Data, Formato)
        End Function
        ''' <summary>
        ''' The nullable overload returns an empty string for a missing date instead of throwing.
        ''' </summary>
        Public Function FormattaData(ByVal Data As Date?, Optional ByVal Formato As String = "dd/MM/yyyy") As String
            If Data.HasValue Then
                Return Format(Data, Formato)
            Else
                Return ""
            End If
        End Function

        Public Function FormattaOra(ByVal Ora As Date, Optional ByVal Formato As String = "HH:mm") As String
            Return Format(Ora, Formato)
        End Function
        ''' <summary>
        ''' Same contract as the nullable date overload: an empty string when there is no value.
        ''' </summary>
        Public Function FormattaOra(ByVal Ora As Date?, Optional ByVal Formato As String = "HH:mm") As String
            If Ora.HasValue Then
                Return Format(Ora, Formato)
            Else
                Return ""
            End If
        End Function

        Public Function FormattaBool(ByVal Bool As Boolean, Optional ByVal TextTrue As String = "Sì", Optional ByVal TextFalse As String = "No") As String
            If Bool Then
                Return TextTrue
            Else
                Return TextFalse
            End If
        End Function

        ''' <summary>
        ''' Ritorna la formattazione del numero
        ''' </summary>
        ''' <param name="NumeroObj"></param>
        ''' <param name="ZeroDopoVirgola_CifreArrSenzaVirgolaMobile">Attivo solo se virgola mobile è uguale a False</param>
        ''' <param name="VirgolaMobile">Quantificazione numero</param>
        ''' <param name="CifreArrConVirgolaMobile">Attivo solo se virgola mobile è uguale a True</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FormattaNumero(ByVal NumeroObj As Object, _
               Optional ByVal ZeroDopoVirgola_CifreArrSenzaVirgolaMobile As Byte = 2, _
               Optional ByVal VirgolaMobile As Boolean = False, _
               Optional ByVal CifreArrConVirgolaMobile As Byte = 4 _
               ) As String
            Dim CifreDopo As String = "" 'Cifre Dopo la Virgola
            Dim Cifre As String 'Cifre del numero
            Dim S As String  'Segno del numero
            Dim Carattere As String
            Dim CifreForm As String = "" 'Numero formattato
            Dim C As Byte 'Numero punto della virgola
            Dim K As Integer
            Dim Numero, RicostruisciNum As Double

            ' DBNull coming from a data source counts as 0. Any other value goes through CDbl,
            ' which throws on text that does not parse.
            If IsDBNull(NumeroObj) Then
                Numero = 0
            Else
                Numero = CDbl(NumeroObj)
            End If

            RicostruisciNum = Numero
            ' Rounds to ZeroDopoVirgola decimals, or to CifreArrConVirgolaMobile when
            ' VirgolaMobile is set. In the second case the decimals are only padded up to
            ' ZeroDopoVirgola and never cut: with the defaults, 1.5 shows as "1,50" and 1.23456 as
            ' "1,2346".
            If Not VirgolaMobile Then
                RicostruisciNum = RND(RicostruisciNum, ZeroDopoVirgola_CifreArrSenzaVirgolaMobile)
            Else
                RicostruisciNum = RND(RicostruisciNum, CifreArrConVirgolaMobile)
            End If

            ' The sign is split off so the grouping loop below sees only digits.
            If RicostruisciNum < 0 Then
                S = "-"
                ' Assigning the Double to a String uses the current culture. That culture must
                ' write a comma as the decimal separator, because the split below looks only for
                ' ",".
                Cifre = Math.Abs(RicostruisciNum)
            Else
                S = ""
                Cifre = RicostruisciNum
            End If

            ' Example with the defaults and 1234567.891: Cifre "1234567,89" splits into "1234567"
            ' and "89". The loop builds "765.432.1", which is reversed to "1.234.567", and the
            ' result is "1.234.567,89".
            C = TrovaCar(Cifre, ",")
            If C <> 0 Then
                CifreDopo = Mid(Cifre, C + 1)
                ' A decimal part shorter than ZeroDopoVirgola is right-padded with zeros, so "1,5"
                ' becomes "1,50".
                If Len(CifreDopo) > 0 And Len(CifreDopo) < ZeroDopoVirgola_CifreArrSenzaVirgolaMobile Then
                    CifreDopo = CifreDopo & StrDup(ZeroDopoVirgola_CifreArrSenzaVirgolaMobile - Len(CifreDopo), "0")
                End If
                Cifre = Mid(Cifre, 1, C - 1)
            Else
                ' Whole numbers get a full run of zeros as decimals. With ZeroDopoVirgola at 0 the
                ' result has no comma at all.
                CifreDopo = StrDup(ZeroDopoVirgola_CifreArrSenzaVirgolaMobile, "0")
            End If

            C = RND(Len(Cifre) / 3, 0)

            ' Reads the digits right to left and puts a dot before every digit whose distance from
            ' the last digit is a multiple of three. The string is built reversed and flipped back
            ' with StrReverse.
            For K = Len(Cifre) To 1 Step -1
                Carattere = Mid(Cifre, K, 1)
                If K <> Len(Cifre) Then
                    If (K - Len(Cifre)) Mod 3 = 0 Then CifreForm = CifreForm & "."
                End If
                CifreForm = CifreForm & Carattere
            Next

            If (Len(CifreDopo)) > 0 Then
                FormattaNumero = S & StrReverse(CifreForm) & "," & CifreDopo
            Else
                FormattaNumero = S & StrReverse(CifreForm)
            End If

        End Function

        Public Function FormattaTesto(ByVal Testo As String, ByVal Formato As VbStrConv) As String
            Return StrConv(Testo, Formato)
        End Function

        Public Function FormattaTestoNumerico(ByVal Testo As String, Optional ByVal HideZero As Boolean = True) As String
            ' CInt rounds halves to even, so "2,5" gives "2". Unparsable text becomes 0 through
            ' PrendiNumero and then disappears when HideZero is set.
            Dim Valore As Integer = CInt(PrendiNumero(Testo))
            If Valore = 0 And HideZero Then
                Return ""
            Else
                Return Valore.ToString
            End If
        End Function

        Public Function FormattaMese(ByVal Month As BEnumerations.eMesi) As String
            ' Returns the enum member's name as declared, not a name produced from culture
            ' settings.
            Return Month.ToString
        End Function

        ''' <summary>
        ''' Ritorna un numero formattato
        ''' </summary>
        ''' <param name="Num">Numero</param>
        ''' <param name="CifDec">Cifre decimali</param>
        ''' <returns>Ritorna un numero formattato</returns>
        ''' <remarks></remarks>
        Public Function VisionaNumero(ByVal Num As String, ByVal CifDec As Byte) As String
            Dim N As Byte
            ' Points become commas before CDbl, so "3.14" and "3,14" parse the same under a
            ' comma-decimal culture. The count of decimals actually present, capped at CifDec, is
            ' then passed to FormattaNumero. For example, "3.14159" with CifDec 2 gives "3,14",
            ' and empty input gives "0".
            If Num <> "" Then
                Num = Replace(Num, ".", ",")
                Num = CDbl(Num).ToString
                If InStr(Num, ",") <> 0 Then
                    N = Len(Mid(Num, InStr(Num, ",") + 1))
                Else
                    N = 0
                End If
                If N > CifDec Then N = CifDec
                Return FormattaNumero(Num, N)
            Else
                Return "0"
            End If
        End Function
        ''' <summary>
        ''' Ritorna il numero in formato doppio (con la virgola) 
        ''' </summary>
        ''' <param name="Num"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PrendiNumero(ByVal Num As String) As Double
            Try
                ' Dots are treated as thousands separators and removed, so "1.234,5" becomes
                ' 1234.5 under a comma-decimal culture. Any conversion failure returns 0 instead
                ' of throwing.
                If Num Is Nothing Or Num = "" Then Return 0
                Return CDbl(Replace(Num, ".", ""))
            Catch ex As Exception
                Return 0
            End Try
        End Function
#End Region

#Region "Manipolazione date"
        ''' <summary>
        ''' Prende la data Nullable se è presente altrimenti ritorna nothing
        ''' </summary>
        ''' <param name="sData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PrendiData(ByVal sData As String) As Date?
            ' In VB a Nothing string also compares equal to "", so it yields Nothing too. Other
            ' text is parsed by CDate with the current culture and throws when it is not a date.
            If sData = "" Then
                Return Nothing
            Else
                Return CDate(sData)
            End If
        End Function

#End Region

#Region "Manipolazione tipo"

        Function PrendiStringa(ByVal Obj As Object) As String
            ' Nothing maps to an empty string. DBNull.Value also gives an empty string through its
            ' ToString.
            If Obj Is Nothing Then Return ""
            Return Obj.ToString
        End Function

        Function PrendiImage(ByVal b As Byte()) As Image
            ' The MemoryStream is left open, because GDI+ needs the source stream for as long as
            ' the image is in use.
            Return Bitmap.FromStream(New MemoryStream(b))
        End Function

        Function PrendiBool(ByVal Bool As String) As Boolean
            Try
                ' Empty or Nothing gives False. "Sì" must match exactly, while "SI", "TRUE" and
                ' "VERO" match in any case, and "1" is the only numeric true. Every other value,
                ' including "0" and "No", gives False.
                If Bool Is Nothing OrElse Bool = "" Then Return False
                If Bool = "Sì" Or Bool.ToUpper = "SI" Or Bool = "1" Or Bool.ToUpper = "TRUE" Or Bool.ToUpper = "VERO" Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

#Region "Manipolazione % e formattazione valori"
        ''' <summary>
        ''' Formattare stringa con un template stringa
        ''' </summary>
        ''' <param name="StrTemplate">template stringa, es:"il tuo nome è {0} ed il tuo cognome è {1}, bla bla bla"</param>
        ''' <param name="Value">array valore stringa, entry da sostituire al template, es.: {"Nome","Cognome"}</param>
        ''' <returns>Stringa formattata</returns>
        ''' <remarks>
        ''' Esempio:
        ''' Dim Azienda as string, Utente as string, MessaggioEsterno as string
        ''' MessaggioEsterno = "gentile {0}, benvenuto sul sito di {1}"
        ''' dim Risposta as string
        ''' Risposta = BFormat(MessaggioEsterno,{Utente,Azienda}) 
        ''' Response.Write(Risposta)
        ''' </remarks>
        Public Function BFormat(ByVal StrTemplate As String, ByVal ParamArray Value() As String) As String
            ' Replaces each literal "{n}" with the n-th value in order. A placeholder with no
            ' matching value stays in the text, and a value that itself contains a higher "{n}" is
            ' replaced on a later pass. Unlike String.Format there is no brace escaping and no
            ' format specifier. For example, "{0} e {1}" with {"A","B"} gives "A e B".
            Dim DefText As String = "{x}"
            Dim I As Int32 = 0
            Dim Txt As String = ""
            For Each St As String In Value
                Txt = DefText.Replace("x", I)
                StrTemplate = StrTemplate.Replace(Txt, St)
                I += 1
            Next
            Return StrTemplate
        End Function
        Public Function Converti(ByVal Num As Double, ByVal inEuro As Boolean) As String
            If inEuro Then
                ' The dividing branch gives two decimals: 100000 becomes 51.6457…, rounded to
                ' 51.65 and shown as "51,65". The other branch multiplies, rounds to hundreds with
                ' RNDZero and shows no decimals: 10 becomes 19362.7 → 19400 → "19.400".
                Return FormattaNumero(RND(Num / 1936.27, 2), 2)
            Else
                Return FormattaNumero(RNDZero(Num * 1936.27, 2), 0)
            End If
        End Function
        Public Function AggiungiPerCento(ByVal Importo As Double, ByVal PerCento As Byte) As Double
            ' PerCento is a whole Byte from 0 to 255, and "/" is floating division, so 22 on 100
            ' gives 122.
            Importo = Importo * (1 + PerCento / 100)
            Return Importo
        End Function
        Public Function SottraiPerCento(ByVal Importo As Double, ByVal PerCento As Byte) As Double
            ' Removes the share from the amount: 10 on 200 gives 180.
            Importo = Importo * (1 - PerCento / 100)
            Return Importo
        End Function
        Public Function ScorporaPerCento(ByVal Importo As Double, ByVal PerCento As Byte) As Double
            ' Reverses AggiungiPerCento, so 122 with 22 gives back 100. This differs from
            ' SottraiPerCento, which would give 95.16.
            Importo = Importo / (1 + PerCento / 100)
            Return Importo
        End Function
        Public Function CalcolaPerCento(ByVal Importo As Double, ByVal PerCento As Byte) As Double
            ' Returns only the percentage share: 10 on 200 gives 20.
            Importo = Importo * PerCento / 100
            Return Importo
        End Function
#End Region

#Region "Manipolazione Date"
        ''' <summary>
        ''' Prende in entrata uan data e ritorna la stringa del giorno della settimana corrispondente.
        ''' es.: Domenica, Lunedì, Martedì...
        ''' </summary>
        ''' <param name="vData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GiornoSettimana(ByVal vData As Date?) As String
            ' Weekday counts Sunday as 1 by default, which matches the order of the cases. A
            ' missing date gives an empty string.
            If Not vData.HasValue Then Return ""
            Select Case Weekday(vData.Value)
                Case 1
                    GiornoSettimana = "Domenica"
                Case 2
                    GiornoSettimana = "Lunedì"
                Case 3
                    GiornoSettimana = "Martedì"
                Case 4
                    GiornoSettimana = "Mercoledì"
                Case 5
                    GiornoSettimana = "Giovedì"
                Case 6
                    GiornoSettimana = "Venerdì"
                Case 7
                    GiornoSettimana = "Sabato"
                Case Else
                    GiornoSettimana = ""
            End Select
        End Function

        Public Function InizioMese(ByVal vData As Date) As Date
            InizioMese = DateSerial(Year(vData), Month(vData), 1)
        End Function
        Public Function FineMese(ByVal vData As Date) As Date
            Dim D As Object
            ' Adds a month, goes back to day 1, then subtracts a day. DateAdd clamps days to the
            ' end of the shorter month, so the 31st also works. For example, 15/02/2024 →
            ' 15/03/2024 → 01/03/2024 → 29/02/2024.
            D = InizioMese(DateAdd("m", 1, vData))
            FineMese = DateAdd("d", -1, D)
        End Function

        Public Function InizioAnno(ByVal vData As Date) As Date
            InizioAnno = DateSerial(Year(vData), 1, 1)
        End Function
        Public Function FineAnno(ByVal vData As Date) As Date
            FineAnno = DateSerial(Year(vData), 12, 31)
        End Function

        Public Function Pasqua(ByVal iAnno As Integer) As Date
            Dim A As Integer '    Variabile di appoggio
            Dim B As Integer '    Variabile di appoggio
            Dim C As Integer '    Variabile di appoggio
            Dim D As Integer '    Variabile di appoggio
            Dim E As Integer '    Variabile di appoggio
            Dim G As Integer '    Variabile di appoggio
            Dim Gi As Integer '    Giorno
            Dim Me_ As Integer '    Mese
            Dim K As Integer '    Variabile di appoggio
            ' Integer arithmetic on the year with the fixed constants 24 and 5. Tracing 2024:
            ' A=10, B=0, C=1, D=(190+24) mod 30=4, E=(5+0+4+24) mod 7=5, G=9. That gives day 31,
            ' so the result is 31 March 2024.
            A = iAnno Mod 19
            B = iAnno Mod 4
            C = iAnno Mod 7
            D = (19 * A + 24) Mod 30
            E = (5 + 2 * B + 4 * C + 6 * D) Mod 7
            G = D + E
            ' A G of 9 or less puts Easter in March on day 22+G. A larger G gives April, on day
            ' G-9.
            If G <= 9 Then
                '========================================================================
                '    Domenica compresa tra il 22 Marzo ed il 25 Aprile
                '========================================================================
                Gi = 31 - (9 - G)
                Me_ = 3
            Else
                K = G - 9
                ' These branches move two dates a week earlier: 26 April becomes 19 April, and 25
                ' April becomes 18 April when D is 28.
                If K = 26 Then
                    '========================================================================
                    '    Eccezione per la domenica di Pasqua 26 Aprile
                    '========================================================================
                    Gi = 19
                    Me_ = 4
                Else
                    If K = 25 Then
                        '========================================================================
                        '    Eccezione per la domenica di Pasqua 25 Aprile se il giorno
                        '    "D" è uguale a 28 allora il giorno di Pasqua è 18 Aprile
                        '========================================================================
                        If D <> 28 Then
                            Gi = K
                            Me_ = 4
                        Else
                            Gi = 18
                            Me_ = 4
                        End If
                    Else
                        '========================================================================
                        '    Domenica compresa tra il 26 Marzo ed il 24 Aprile
                        '========================================================================
                        Gi = K
                        Me_ = 4
                    End If
                End If
            End If

            ' Str$ adds a leading space for positive numbers, which Mid$ from position 2 removes.
            ' CDate then parses "d/m/yyyy", so the current culture must read the day before the
            ' month.
            Return CDate(Mid$(Str$(Gi), 2) & "/" & Mid$(Str$(Me_), 2) & "/" & Mid$(Str$(iAnno), 2))

        End Function
        Public Function VerificaPasqua(ByVal DataCorr As Date, _
                      Optional ByVal ConMessaggio As Boolean = False, _
                      Optional ByVal CheckLunediInabis As Boolean = True) As Boolean
            Dim Data_Pasqua As Object

            ' The day after Easter also returns True unless CheckLunediInabis is False. Both days
            ' are computed for the year of DataCorr.
            Data_Pasqua = BGlobal.Pasqua(Year(DataCorr))
            If (DateDiff("d", Data_Pasqua, DataCorr) = 0) Then
                Return True
            ElseIf CheckLunediInabis And (DateDiff("d", Data_Pasqua, DataCorr) = 1) Then
                Return True
            Else
                Return False
            End If

        End Function
        Public Function VerificaLunediInAbis(ByVal DataCorr As Date) As Boolean
            Dim Data_Pasqua As Object

            Data_Pasqua = BGlobal.Pasqua(Year(DataCorr))
            ' True only for the day after Easter in the year of DataCorr.
            If (DateDiff("d", Data_Pasqua, DataCorr) = 1) Then
                Return True
            Else
                Return False
            End If

        End Function
        Public Function Festivo(ByVal DataCorr As Date, Optional ByVal ConMessaggio As Boolean = False, Optional ByRef Msg As String = "") As Boolean
            Dim Risultato As Boolean = False
            Dim Mese, Giorno As Integer

            ' Easter Sunday and Monday are checked first and set no message. Only the fixed-date
            ' holidays below fill Msg, and only when ConMessaggio is True. Msg is ByRef and keeps
            ' its passed value when no holiday matches.
            If VerificaPasqua(DataCorr, ConMessaggio) Then
                Risultato = True
            Else
                Mese = Month(DataCorr)
                Giorno = DataCorr.Day
                ' Month() is compared with BEnumerations.eMesi members, so those members must hold
                ' the calendar numbers 1 to 12.
                Select Case Mese
                    Case BEnumerations.eMesi.GENNAIO
                        If Giorno = 1 Then
                            If ConMessaggio Then Msg = "Capodanno..."
                            Risultato = True
                        End If
                        If Giorno = 6 Then
                            If ConMessaggio Then Msg = "Epifania..."
                            Risultato = True
                        End If
                    Case BEnumerations.eMesi.APRILE
                        If Giorno = 25 Then
                            If ConMessaggio Then Msg = "Anniversario liberazione..."
                            Risultato = True
                        End If
                    Case BEnumerations.eMesi.MAGGIO
                        If Giorno = 1 Then
                            If ConMessaggio = True Then Msg = "Festa dei lavoratori..."
                            Risultato = True
                        End If
                    Case BEnumerations.eMesi.GIUGNO
                        If Giorno = 2 Then
                            If ConMessaggio = True Then Msg = "Festa della Repubblica..."
                            Risultato = True
                        End If
                    Case BEnumerations.eMesi.AGOSTO
                        If Giorno = 15 Then
                            If ConMessaggio = True Then Msg = "Ferragosto..."
                            Risultato = True
                        End If
                    Case BEnumerations.eMesi.NOVEMBRE
                        If Giorno = 1 Then
                            If ConMessaggio = True Then Msg = "Tutti i santi..."
                            Risultato = True
                        End If
                    Case BEnumerations.eMesi.DICEMBRE
                        If (Giorno = 8) Then
                            If ConMessaggio = True Then Msg = "Immacolata..."
                            Risultato = True
                        End If
                        If (Giorno = 25) Then
                            If ConMessaggio = True Then Msg = "Natale..."
                            Risultato = True
                        End If
                        If (Giorno = 26) Then
                            If ConMessaggio = True Then Msg = "S.Stefano..."
                            Risultato = True
                        End If
                End Select
            End If
            Festivo = Risultato

        End Function
        Public Function Bisestile(ByVal vA As Integer) As Boolean
            ' Gregorian rule: 2024 is a leap year, 1900 is not because it is divisible by 100, and
            ' 2000 is because it is divisible by 400.
            If (vA Mod 4 <> 0) Then
                Return False
            ElseIf (vA Mod 100 <> 0) Then
                Return True
            ElseIf (vA Mod 400 <> 0) Then
                Return False
            Else
                Return True
            End If
        End Function
#End Region

#Region "Manipolazione Email"

        ''' <summary>
        ''' Verifica che la sintassi della email sia corretta
        ''' </summary>
        ''' <param name="IndirizzoEmail">indirizzo email da verificare</param>
        ''' <returns>Ritorna true se la sintassi è corretta altrimenti false</returns>
        ''' <remarks></remarks>
        Public Function IsSyntaxEmailCorrect(ByVal IndirizzoEmail As String) As Boolean

            Dim rex As Regex, match As Match
            rex = New Regex("^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$")
            match = rex.Match(IndirizzoEmail)

            Return match.Success

        End Function

#End Region

#Region "Manipolazione file e cartelle"

        ''' <summary>
        ''' Modifica la variabile booleana in byte per il database Oracle
        ''' </summary>
        ''' <param name="bool">boolean</param>
        ''' <returns>(True 1, False 0)</returns>
        ''' <remarks>Non esiste il boolean per il database Oracle</remarks>
        Public Function CBoolOracle(ByVal bool As Boolean) As Byte
            ' Maps True to 1 and False to 0 for numeric columns that stand in for booleans.
            If bool = True Then
                Return 1
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Crea il path file
        ''' </summary>
        ''' <param name="Path">Percorso del file</param>
        ''' <param name="FileName">Nome del file da immettere</param>
        ''' <returns>Ritorna il path file</returns>
        ''' <remarks></remarks>
        Public Function CreatePathFile(ByVal Path As String, ByVal FileName As String) As String
            Dim fPath As String = ""
            ' An empty Path returns FileName alone. Otherwise a backslash is inserted only when
            ' Path does not already end in one, so "C:\dir" and "a.txt" give "C:\dir\a.txt".
            If Path = "" Then Return FileName
            If Path.Substring(Path.Length - 1) = "\" Then
                fPath = Path & FileName
            Else
                fPath = Path & "\" & FileName
            End If
            Return fPath
        End Function
        ''' <summary>
        ''' Crea il path file web
        ''' </summary>
        ''' <param name="Path">Percorso del file</param>
        ''' <param name="FileName">Nome del file da immettere</param>
        ''' <returns>Ritorna il path file</returns>
        ''' <remarks></remarks>
        Public Function CreatePathFileWeb(ByVal Path As String, ByVal FileName As String) As String
            Dim fPath As String = ""
            ' Same joining rule as CreatePathFile, using forward slashes for URLs.
            If Path = "" Then Return FileName
            If Path.Substring(Path.Length - 1) = "/" Then
                fPath = Path & FileName
            Else
                fPath = Path & "/" & FileName
            End If
            Return fPath
        End Function
        ''' <summary>
        ''' Ritorna il nome file dal Path passato
        ''' </summary>
        ''' <param name="Path">Percorso del file</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetFileName(ByVal Path As String) As String
            ' Forward slashes are normalized first, so "a/b/c.txt" gives "c.txt". Split always
            ' returns at least one element, and a path ending in a separator returns "".
            Dim P As String() = Path.Replace("/", "\").Split("\")
            If Not P Is Nothing AndAlso P.Count > 0 Then
                Return P(P.Count - 1)
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Ritorna il percorso tolto il nome file
        ''' </summary>
        ''' <param name="Path">Percorso del file</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetPath(ByVal Path As String) As String
            ' Returns everything before the last separator, with slashes turned into backslashes,
            ' so "a/b/c.txt" gives "a\b". A path with no separator gives "".
            Dim Str As String = Path.Replace("/", "\")
            Dim Pos As Int32 = Str.LastIndexOf("\")
            If Pos <> -1 Then Return Str.Substring(0, Pos)
            Return ""
        End Function
        ''' <summary>
        ''' Ritorna l'estensione del file
        ''' </summary>
        ''' <param name="Path">Percorso del file</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetExtension(ByVal Path As String) As String
            Dim Str As String = Path.Replace("/", "\")
            ' The result includes the dot, as in ".txt". The last dot anywhere in the path is
            ' used, so a dot in a folder name counts when the file name has none.
            Dim Pos As Int32 = Str.LastIndexOf(".")
            If Pos <> -1 Then Return Str.Substring(Pos)
            Return ""
        End Function

        Public Function GetRelativeUrl(ByVal url As String, Optional ByVal PrefixUrl As String = "~/", Optional ByVal EmptyValue As String = "#") As String
            ' Empty input returns EmptyValue instead of a prefixed URL.
            If url = "" Then Return EmptyValue
            'Se nella Stringa è già presente il prefisso ritorna la stringa pura
            If url.Length > PrefixUrl.Length AndAlso url.StartsWith(PrefixUrl) Then Return url
            'Se non è presente lo aggiunge
            url = PrefixUrl & url
            'Elimina il doppio slash
            url = url.Replace("//", "/")
            ' Every double slash in the result collapses to one, so "/img/a.png" becomes
            ' "~/img/a.png" rather than "~//img/a.png".
            Return url
        End Function

        ''' <summary>
        ''' Legge file binario e ritorna il string corrispondente al contenuto
        ''' </summary>
        ''' <param name="PercorsoFile"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadBinaryFile(ByVal PercorsoFile As String) As String
            Dim Str As String = ""
            Dim Buffer As Byte()
            Dim B As Byte
            Dim s As StringBuilder = New StringBuilder

            Try
                ' A missing file returns "" without throwing. Read errors are rethrown to the
                ' caller.
                If Not File.Exists(PercorsoFile) Then Return ""

                Buffer = File.ReadAllBytes(PercorsoFile)

                s.Clear()
                ' Each byte becomes one character through Chr, which maps codes 128–255 through
                ' the current ANSI code page. WriteBinaryFile turns the text back into bytes with
                ' Asc.
                For Each B In Buffer
                    s.Append(Chr(B))
                Next
                Str = s.ToString

                Return Str
            Catch ex As Exception
                Throw ex
            Finally
                s = Nothing
            End Try
        End Function

        Public Function GetStringFromByte(ByVal b() As Byte) As String
            Dim s As StringBuilder = New StringBuilder

            Try

                s.Clear()
                ' Same byte-to-character mapping as ReadBinaryFile, applied to bytes already in
                ' memory. A Nothing array makes the loop throw, and the exception is rethrown.
                For Each D In b
                    s.Append(Chr(D))
                Next
                Return s.ToString
            Catch ex As Exception
                Throw ex
            Finally
                s = Nothing
            End Try
        End Function

        ''' <summary>
        '''  Scrive file binario con il contenuto della stringa
        ''' </summary>
        ''' <param name="Path"></param>
        ''' <param name="body"></param>
        ''' <returns>True se la scrittura è riuscita</returns>
        ''' <remarks></remarks>
        Function WriteBinaryFile(ByVal Path As String, ByVal body As String) As Boolean
            Dim B As Byte
            Dim b1() As Byte
            Dim n As Integer
            Try
                ' Writes one byte per character through Asc, the counterpart of the Chr mapping in
                ' ReadBinaryFile. Any failure, including the file write, returns False rather than
                ' throwing.
                Dim Caratteri As Char() = body.ToCharArray
                ReDim b1(Caratteri.Length - 1)
                For Each C As Char In Caratteri
                    B = Asc(C)
                    b1(n) = B
                    B = 0
                    n += 1
                Next
                File.WriteAllBytes(Path, b1)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Scrive file passando la stringa e il path.
        ''' </summary>
        ''' <param name="FileName">Path File </param>
        ''' <param name="Riga">Stringa contenuto file da scrivere</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ScriviFile(ByVal FileName As String, ByVal Riga As String, Optional ByVal Mode As System.IO.FileMode = System.IO.FileMode.Append) As Boolean

            ' FileMode.Append, the default, creates a missing file and writes at its end.
            ' FileShare.Write lets other writers open the same file at the same time.
            Dim fileStream As FileStream = Nothing
            Dim fileWriter As StreamWriter = Nothing

            Try
                '  Create a new stream to write to the file
                fileStream = New FileStream(FileName, Mode, FileAccess.Write, FileShare.Write)
                '  Create a writer for the output stream 
                fileWriter = New StreamWriter(fileStream)
                '  Write out a string to the fileWriter
                fileWriter.AutoFlush = True
                ' WriteLine adds a line terminator after Riga, so each call appends one line.
                ' AutoFlush pushes the text to the stream right away.
                fileWriter.WriteLine(Riga)
                Return True
            Catch ex As Exception
                ' Failures are logged as a warning through BLogTracer and reported as False rather
                ' than thrown.
                BLogTracer.WriteOnEventLog(BEnumerations.eSeverity.WARNING, "BLogTracer.ScriviFile()", ex.Source & " - " & ex.Message)
                Return False
            Finally
                ' The writer is closed before its underlying stream. Both are released even when
                ' the write failed.
                If Not fileWriter Is Nothing Then
                    fileWriter.Close()
                    fileWriter.Dispose()
                    fileWriter = Nothing
                End If
                If Not fileStream Is Nothing Then
                    fileStream.Close()
                    fileStream.Dispose()
                    fileStream = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Converte immagine in byte array
        ''' </summary>
        ''' <param name="PathImg">Percorso dell'immagine</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetByteImage(ByVal PathImg As String) As Byte()
            Dim fs As FileStream = Nothing
            Dim br As BinaryReader = Nothing

            ' Reads the whole file in one call. A length that does not fit an Int32 fails the
            ' conversion, and any error, including a missing file, returns Nothing.
            Try

                '----- Read contents of photo into memory
                fs = New FileStream(PathImg, FileMode.Open, FileAccess.Read, FileShare.Read)
                br = New BinaryReader(fs)

                Dim bytes(fs.Length + 1) As Byte
                bytes = br.ReadBytes(Convert.ToInt32(fs.Length))
                Return bytes
            Catch ex As Exception
                Return Nothing
            Finally
                If Not br Is Nothing Then
                    br.Close()
                    br = Nothing
                End If
                If Not fs Is Nothing Then
                    fs.Close()
                    fs = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Crea immagine fisica dal byte array
        ''' </summary>
        ''' <param name="Codice"></param>
        ''' <param name="sFile"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function SetByteImage(ByVal Codice() As Byte, ByVal sFile As String) As String
            Dim stream As FileStream = Nothing
            Dim writer As BinaryWriter = Nothing
            Try
                ' An existing file is deleted first, then the bytes are written with
                ' FileMode.Create. The method returns sFile on success and "" on any failure.
                If File.Exists(sFile) Then
                    File.Delete(sFile)
                End If
                '  Create a new stream to write to the file
                stream = New FileStream(sFile, FileMode.Create, FileAccess.Write)
                '  Create a writer for the output stream 
                writer = New BinaryWriter(stream)
                '  Write out a string to the writer
                writer.Write(Codice)

                Return sFile
            Catch ex As Exception
                Return ""
            Finally
                If Not writer Is Nothing Then
                    writer.Close()
                    writer.Dispose()
                    writer = Nothing
                End If
                If Not stream Is Nothing Then
                    stream.Close()
                    stream.Dispose()
                    stream = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Converte immagine fisica in url da stampare su view
        ''' </summary>
        ''' <param name="ImageByte">byte array immagine</param>
        ''' <returns>Url immagine</returns>
        ''' <remarks></remarks>
        Function GetUrlImage(ByVal ImageByte As Byte()) As String
            Dim base64String As String
            ' The MIME type is fixed to image/gif whatever format the bytes hold. A Nothing array
            ' makes Convert.ToBase64String throw.
            base64String = Convert.ToBase64String(ImageByte)
            Return String.Format("data:image/gif;base64,{0}", base64String)
        End Function
#End Region

#Region "Singolare e plurale"
        ''' <summary>
        ''' Ritorna il plurale dell'ultima parola del nome composto
        ''' </summary>
        ''' <param name="Singolare"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Plurale(ByVal Singolare As String) As String
            Dim Radice As String = ""
            Dim Desinenza As String = ""
            Dim Parti As List(Of String) = Nothing
            Dim PartiPlurale As List(Of String) = Nothing
            Dim I As Integer = 0

            Try
                ' Scomponi returns the words last to first, so index Parti.Count-1 is the first
                ' word of the compound. That is the only word changed, and Componi restores the
                ' original order. For example, "RigaOrdine" turns "RIGA" into "RI"+"GHE" and
                ' returns "RigheOrdine".
                If Singolare = "" Then Return ""
                Parti = Scomponi(Singolare)
                PartiPlurale = New List(Of String)
                For Each Parola As String In Parti
                    If I = Parti.Count - 1 Then
                        ' Suffix rules are tried from the longest: first the four-letter
                        ' glio/glie/glia endings, then two-letter c and g endings that keep the
                        ' hard sound, then the last letter. Desinenza stays "" when a rule does
                        ' not match, which lets the next block try.
                        If Parola.Length > 4 Then
                            Select Case Parola.Substring(Parola.Length - 4).ToUpper
                                Case "GLIO", "GLIE"
                                    Radice = Parola.Substring(0, Parola.Length - 4)
                                    Desinenza = "GLI"
                                Case "GLIA"
                                    Radice = Parola.Substring(0, Parola.Length - 4)
                                    Desinenza = "GLIE"
                            End Select
                        End If

                        If Desinenza = "" And Parola.Length > 2 Then
                            Select Case Parola.Substring(Parola.Length - 2).ToUpper
                                Case "CO"
                                    Radice = Parola.Substring(0, Parola.Length - 2)
                                    Desinenza = "CHI"
                                Case "CA"
                                    Radice = Parola.Substring(0, Parola.Length - 2)
                                    Desinenza = "CHE"
                                Case "GO"
                                    Radice = Parola.Substring(0, Parola.Length - 2)
                                    Desinenza = "GHI"
                                Case "GA"
                                    Radice = Parola.Substring(0, Parola.Length - 2)
                                    Desinenza = "GHE"
                            End Select
                        End If

                        If Desinenza = "" Then
                            Radice = Parola.Substring(0, Parola.Length - 1)
                            Select Case Parola.Substring(Parola.Length - 1).ToUpper
                                Case "A"
                                    Desinenza = "E"
                                Case "O", "E"
                                    Desinenza = "I"
                                ' A final "um" becomes "a". Any other final m, and any final
                                ' letter not listed, leaves the word unchanged.
                                Case "M"
                                    If Parola.Length - 2 >= 0 AndAlso Parola.Substring(Parola.Length - 2).ToUpper = "UM" Then
                                        Radice = Parola.Substring(0, Parola.Length - 2)
                                        Desinenza = "A"
                                    Else
                                        Radice = Parola
                                        Desinenza = ""
                                    End If
                                ' A final T keeps the word and appends S.
                                Case "T"
                                    Radice = Parola
                                    Desinenza = "S"
                                Case Else
                                    Radice = Parola
                                    Desinenza = ""
                            End Select
                        End If

                        'Eccezioni
                        Select Case Parola.ToUpper
                            ' Whole-word exceptions override the suffix rules and are matched
                            ' case-insensitively. Radice is cleared so that Desinenza carries the
                            ' full form.
                            Case "AREATARGET"
                                Radice = ""
                                Desinenza = "AREETARGET"
                            Case "CATALOGOFORMAZIONE"
                                Radice = ""
                                Desinenza = "CATALOGHIFORMAZIONE"
                            Case "SOFTWARE"
                                Radice = ""
                                Desinenza = "SOFTWARE"
                        End Select

                        ' Words are uppercased here and re-cased by Componi with ProperCase, so
                        ' capitals inside a word are lost.
                        PartiPlurale.Add((Radice & Desinenza).ToUpper)
                    Else
                        PartiPlurale.Add(Parola.ToUpper)
                    End If
                    I += 1
                Next
                Return Componi(PartiPlurale, "", VbStrConv.ProperCase)
            Catch ex As Exception
                ' Any exception returns "", including the one Scomponi raises on a one-character
                ' name.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Ritorna il singolare dell'ultima parola del nome composto
        ''' </summary>
        ''' <param name="Plurale"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Singolare(ByVal Plurale As String) As String
            Dim Radice As String = ""
            Dim Desinenza As String = ""
            Dim Parti As List(Of String) = Nothing
            Dim PartiSingolare As List(Of String) = Nothing
            Dim I As Integer = 0

            Try
                ' Works like Plurale in reverse: only the first word of the compound is changed,
                ' trying three-letter plural endings, then two-letter, then the last letter. For
                ' example, "RigheOrdine" becomes "RI"+"GA", giving "RigaOrdine".
                If Plurale = "" Then Return ""
                Parti = Scomponi(Plurale)
                PartiSingolare = New List(Of String)
                For Each Parola As String In Parti
                    If I = Parti.Count - 1 Then
                        ' Radice is set before the match. When nothing matches, Desinenza stays ""
                        ' and the later blocks recompute Radice.
                        If Parola.Length > 3 Then
                            Radice = Parola.Substring(0, Parola.Length - 3)
                            Select Case Parola.Substring(Parola.Length - 3).ToUpper
                                Case "CHI"
                                    Desinenza = "CO"
                                Case "CHE"
                                    Desinenza = "CA"
                                Case "GLI"
                                    Desinenza = "GLIO"
                                Case "GHI"
                                    Desinenza = "GO"
                                Case "GHE"
                                    Desinenza = "GA"
                                Case Else
                                    Desinenza = ""
                            End Select
                        End If

                        ' "TS" drops the S. "ES" leaves Desinenza empty, so the last-letter rule
                        ' below still runs.
                        If Desinenza = "" And Parola.Length > 2 Then
                            Radice = Parola.Substring(0, Parola.Length - 2)
                            Select Case Parola.Substring(Parola.Length - 2).ToUpper
                                Case "TS"
                                    Desinenza = "T"
                                Case "ES"
                                    Desinenza = ""
                            End Select
                        End If

                        If Desinenza = "" Then
                            Radice = Parola.Substring(0, Parola.Length - 1)
                            Select Case Parola.Substring(Parola.Length - 1).ToUpper
                                Case "I"
                                    Desinenza = "O"
                                Case "E"
                                    Desinenza = "A"
                                Case Else
                                    Radice = Parola
                                    Desinenza = ""
                            End Select
                        End If

                        'Eccezioni
                        Select Case Parola.ToUpper
                            Case "CANI"
                                Radice = ""
                                Desinenza = "Cane"
                            Case "FORMAZIONI"
                                Radice = ""
                                Desinenza = "Formazione"
                            Case "SYSUTENTI"
                                Radice = ""
                                Desinenza = "sysUtente"
                            Case "SYSFUNZIONI"
                                Radice = ""
                                Desinenza = "sysFunzione"
                            Case "UTENTI"
                                Radice = ""
                                Desinenza = "Utente"
                            Case "FUNZIONI"
                                Radice = ""
                                Desinenza = "Funzione"
                            Case "AREETARGET"
                                Radice = ""
                                Desinenza = "AREATARGET"
                            Case "CATALOGHIFORMAZIONE"
                                Radice = ""
                                Desinenza = "CATALOGOFORMAZIONE"
                            Case "SOFTWARE"
                                Radice = ""
                                Desinenza = "SOFTWARE"
                        End Select

                        PartiSingolare.Add((Radice & Desinenza).ToUpper)
                    Else
                        PartiSingolare.Add(Parola.ToUpper)
                    End If
                    I += 1
                Next
                Return Componi(PartiSingolare, "", VbStrConv.ProperCase)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Scompone il nome composto nelle sue parole (dall'ultima alla prima)
        ''' </summary>
        ''' <param name="Testo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Scomponi(ByVal Testo As String) As List(Of String)
            Dim Parti As List(Of String) = New List(Of String)
            Dim I As Integer = 0
            Dim Lunghezza As Integer = 0

            ' A leading "Id" is dropped and never restored, so "IdCliente" is handled as
            ' "Cliente", and a bare "Id" returns the single word "ID". Testo needs at least two
            ' characters or Substring throws.
            If Testo.Substring(0, 2).ToUpper = "ID" Then
                Testo = Testo.Substring(2)
                If Testo = "" Then
                    Parti.Add("ID")
                    Return Parti
                End If
            End If

            Dim Caratteri As Char() = Testo.ToCharArray
            Dim Car As String = ""
            Lunghezza = 1
            ' Scans right to left. Any character equal to its uppercase form closes a word, which
            ' includes capitals but also digits and punctuation. Lunghezza counts the characters
            ' since the last cut. For example, "RigaOrdine" yields "Ordine", then "Riga".
            For I = Caratteri.Length - 1 To 0 Step -1
                Car = Caratteri(I)
                If Asc(Car) = Asc(Car.ToUpper) And Lunghezza > 0 Then
                    If Parti Is Nothing Then Parti = New List(Of String)
                    Parti.Add(Testo.Substring(I, Lunghezza))
                    Lunghezza = 0
                End If
                Lunghezza += 1
            Next
            ' The first word, when it starts in lower case, is what is left before the capitals.
            If Lunghezza > 1 Then Parti.Add(Testo.Substring(0, Lunghezza - 1))
            If Parti.Count = 0 Then Parti.Add(Testo)
            Return Parti
        End Function

        ''' <summary>
        ''' Ricompone le parole scomposte
        ''' </summary>
        ''' <param name="Testo"></param>
        ''' <param name="Separatore"></param>
        ''' <param name="Format"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Componi(ByVal Testo As List(Of String), Optional ByVal Separatore As String = "", Optional ByVal Format As VbStrConv = VbStrConv.ProperCase) As String
            Dim Risultato As String = ""
            ' Walks the list backwards because Scomponi stores words last-first, applying Format
            ' to each word. With the default empty separator the words are simply concatenated.
            For I As Integer = Testo.Count - 1 To 0 Step -1
                Dim Parola As String = Testo(I)
                Risultato = Risultato & Separatore & StrConv(Parola, Format)
            Next
            Return Risultato
        End Function
#End Region

#Region "Database"
        ''' <summary>
        ''' Genera il codice successivo al massimo presente nella tabella
        ''' </summary>
        ''' <param name="Tabella"></param>
        ''' <param name="CampoKey"></param>
        ''' <param name="Cnn"></param>
        ''' <param name="Condizione"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GeneraCodice(ByVal Tabella As String, ByVal CampoKey As String, ByVal Cnn As BConnection, Optional ByVal Condizione As String = "") As Long
            Dim Valore As Object
            Dim Sql As String = "Select Max({0}) from {1}"

            Try
                ' When no row matches, MAX returns NULL and the method returns 1. Otherwise it
                ' returns the maximum plus one, so the key column must hold values CLng accepts.
                ' Errors are rethrown to the caller.
                Sql = String.Format(Sql, CampoKey, Tabella)
                If Condizione <> "" Then Sql = Sql & " WHERE " & Condizione
                Valore = Cnn.ExecuteScalar(Sql, CommandType.Text, 30)
                If IsDBNull(Valore) Then Return 1
                Return CLng(Valore) + 1
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Verifica se nella tabella esistono record che soddisfano la condizione
        ''' </summary>
        ''' <param name="Tabella"></param>
        ''' <param name="Cnn"></param>
        ''' <param name="Condizione"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function EsistonoRecord(ByVal Tabella As String, ByVal Cnn As BConnection, Optional ByVal Condizione As String = "") As Boolean
            Dim SqlBase As String = "SELECT COUNT(*) Count FROM {0} {1}"
            Dim SqlWhere As String = " WHERE {0}"
            Dim Sql As String = ""
            Dim Filtro As String = ""
            Dim Risultato As Object = Nothing

            Try
                ' The condition, if any, becomes the WHERE clause. An empty Tabella returns False
                ' without running a query.
                If Condizione <> "" Then Filtro = String.Format(SqlWhere, Condizione)
                If Tabella = "" Then Return False
                Sql = String.Format(SqlBase, Tabella, Filtro)
                Risultato = Cnn.ExecuteScalar(Sql, CommandType.Text, 30)
                ' A positive count means at least one matching row exists.
                If Risultato IsNot Nothing AndAlso CInt(Risultato) > 0 Then Return True
                Return False
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Codice fiscale"
        ''' <summary>
        ''' Calcola il codice fiscale
        ''' </summary>
        ''' <param name="Nome"></param>
        ''' <param name="Cognome"></param>
        ''' <param name="DataNascita">Data nel formato gg/mm/aaaa</param>
        ''' <param name="ComuneNascita">Codice del comune di nascita</param>
        ''' <param name="sesso">True maschio, False femmina</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CalcolaCodiceFiscale(ByVal Nome As String, ByVal Cognome As String, ByVal DataNascita As String, ByVal ComuneNascita As String, ByVal sesso As Boolean) As String
            Dim Giorno As String = ""
            Dim Mese As String = ""
            Dim Anno As String = ""
            Dim PartiData As String()
            Dim CodNome As String = ""

            ' Spaces and apostrophes are removed and the text uppercased before coding, so
            ' "D'Amico" is coded as "DAMICO".
            Nome = Nome.ToUpper.Replace(" ", "")
            Cognome = Cognome.ToUpper.Replace(" ", "")
            Nome = Nome.ToUpper.Replace("'", "")
            Cognome = Cognome.ToUpper.Replace("'", "")

            ' DataNascita must be day/month/year separated by "/". Any other shape leaves the
            ' parts empty, and the conversions below then throw.
            PartiData = DataNascita.Split("/")
            If PartiData.Length = 3 Then
                Giorno = PartiData(0)
                Mese = PartiData(1)
                Anno = PartiData(2)
            End If

            Dim CodData As String
            Dim CodControllo As String

            ' Short years are left-padded so that Substring(2, 2) takes the last two digits: "85"
            ' becomes "0085", giving "85".
            If Anno.Length < 4 Then
                For I As Integer = 1 To 4 - Anno.Length
                    Anno = "0" & Anno
                Next
            End If

            ' For women 40 is added to the day, so 15 becomes 55.
            If Not sesso And Giorno <> "" Then
                Giorno = CStr(CInt(Giorno) + 40)
            End If

            ' The date block is two year digits, the month letter from eCFMesi and the day. For
            ' example, 15/03/1985 for a man gives "85C15".
            CodData = Anno.Substring(2, 2) & CType(CByte(Mese), eCFMesi).ToString & Giorno
            CodNome = CFGetNome(Nome)

            ' Assembles the surname code, name code, date block and the birthplace code exactly as
            ' passed. The check letter is then computed over the first 15 characters.
            Dim Codice As String = CFGetCognome(Cognome) & CodNome & CodData & ComuneNascita
            CodControllo = CFGetCodiceControllo(Codice)
            Return Codice & CodControllo
        End Function

        ''' <summary>
        ''' Ritorna il numero del mese dalla lettera del codice fiscale
        ''' </summary>
        ''' <param name="MeseCF"></param>
        ''' <returns>Numero del mese, -1 se la lettera non è valida</returns>
        ''' <remarks></remarks>
        Public Function GetMeseNumericoDaCodiceFiscale(ByVal MeseCF As String) As Integer
            ' Inverse of eCFMesi. Any text other than the twelve month letters returns -1.
            Dim Mese As Integer
            Select Case MeseCF
                Case "A" : Mese = 1
                Case "B" : Mese = 2
                Case "C" : Mese = 3
                Case "D" : Mese = 4
                Case "E" : Mese = 5
                Case "H" : Mese = 6
                Case "L" : Mese = 7
                Case "M" : Mese = 8
                Case "P" : Mese = 9
                Case "R" : Mese = 10
                Case "S" : Mese = 11
                Case "T" : Mese = 12
                Case Else : Mese = -1
            End Select
            Return Mese
        End Function

        Private Function CFGetNome(ByVal nome As String) As String
            Dim Codice As String = ""
            Dim Vocali As String()
            Dim NumConsonanti As Integer = 0

            ' Consonants are counted first because a name with more than three consonants uses the
            ' 1st, 3rd and 4th.
            Vocali = New String() {"A", "E", "I", "O", "U"}

            Dim Car As Char
            For Each Car In nome.ToCharArray
                If Not Vocali.Contains(CStr(Car)) Then NumConsonanti += 1
            Next

            For Each Consonante As Char In nome.ToCharArray
                If Not Vocali.Contains(CStr(Consonante)) Then
                    ' When the code holds one letter and there are more than three consonants, the
                    ' next consonant (the second) is skipped. Resetting the count makes the skip
                    ' happen only once. For example, "GIANFRANCO" gives G, skips N, then takes F
                    ' and R for "GFR".
                    If NumConsonanti > 3 And Codice.Length = 1 Then
                        NumConsonanti = 0
                    Else
                        Codice &= CStr(Consonante)
                    End If
                End If
                If Codice.Length = 3 Then Exit For
            Next

            ' Too few consonants are completed with vowels in order, then with X. For example,
            ' "MARIO" gives "MR" + "A" → "MRA", and "LI" gives "LIX".
            If Codice.Length <> 3 Then
                For Each Vocale As Char In nome.ToCharArray
                    If Vocali.Contains(CStr(Vocale)) Then Codice &= CStr(Vocale)
                    If Codice.Length = 3 Then Exit For
                Next
            End If

            If Codice.Length <> 3 Then
                For I As Integer = 1 To 3 - Codice.Length
                    Codice &= "X"
                Next
            End If
            Return Codice
        End Function

        Private Function CFGetCognome(ByVal Cognome As String) As String
            Dim Codice As String = ""
            Dim Vocali As String() = New String() {"A", "E", "I", "O", "U"}

            ' The surname takes its first three consonants with no skipping, so "ROSSI" gives
            ' "RSS". Short ones are completed the same way as names: "FO" gives "F" + "O" + "X" →
            ' "FOX".
            For Each Consonante As Char In Cognome.ToCharArray
                If Not Vocali.Contains(CStr(Consonante)) Then Codice &= CStr(Consonante)
                If Codice.Length = 3 Then Exit For
            Next

            If Codice.Length <> 3 Then
                For Each Vocale As Char In Cognome.ToCharArray
                    If Vocali.Contains(CStr(Vocale)) Then Codice &= CStr(Vocale)
                    If Codice.Length = 3 Then Exit For
                Next
            End If

            If Codice.Length <> 3 Then
                For I As Integer = 1 To 3 - Codice.Length
                    Codice &= "X"
                Next
            End If
            Return Codice
        End Function

        Private Function CFGetCodiceControllo(ByVal Cf As String) As String
            Dim Caratteri As Char()
            Dim Valori As Integer()
            Dim Somma As Integer = 0

            ' Cf needs at least 15 characters. Indexes 0, 2, …, 14 use the odd table and indexes
            ' 1, 3, …, 13 the even table. The sum modulo 26 then picks the letter from
            ' eCFControllo, where A is 0.
            Caratteri = Cf.ToCharArray
            Valori = New Integer(14) {}

            Dim I As Integer = 0
            For I = 0 To 14 Step 2
                Valori(I) = CFConvertiDispari(CStr(Caratteri(I)))
            Next
            For I = 1 To 14 Step 2
                Valori(I) = CFConvertiPari(CStr(Caratteri(I)))
            Next

            For Each Valore As Integer In Valori
                Somma += Valore
            Next
            Return CType(CByte(Somma Mod 26), eCFControllo).ToString
        End Function

        Private Function CFConvertiPari(ByVal v As String) As Integer
            Dim Valore As Integer
            ' Digits score their own value and letters A to Z score 0 to 25. Any other character
            ' scores 0.
            Select Case v
                Case "0" : Valore = 0
                Case "1" : Valore = 1
                Case "2" : Valore = 2
                Case "3" : Valore = 3
                Case "4" : Valore = 4
                Case "5" : Valore = 5
                Case "6" : Valore = 6
                Case "7" : Valore = 7
                Case "8" : Valore = 8
                Case "9" : Valore = 9
                Case "A" : Valore = 0
                Case "B" : Valore = 1
                Case "C" : Valore = 2
                Case "D" : Valore = 3
                Case "E" : Valore = 4
                Case "F" : Valore = 5
                Case "G" : Valore = 6
                Case "H" : Valore = 7
                Case "I" : Valore = 8
                Case "J" : Valore = 9
                Case "K" : Valore = 10
                Case "L" : Valore = 11
                Case "M" : Valore = 12
                Case "N" : Valore = 13
                Case "O" : Valore = 14
                Case "P" : Valore = 15
                Case "Q" : Valore = 16
                Case "R" : Valore = 17
                Case "S" : Valore = 18
                Case "T" : Valore = 19
                Case "U" : Valore = 20
                Case "V" : Valore = 21
                Case "W" : Valore = 22
                Case "X" : Valore = 23
                Case "Y" : Valore = 24
                Case "Z" : Valore = 25
                Case Else : Valore = 0
            End Select
            Return Valore
        End Function

        Private Function CFConvertiDispari(ByVal v As String) As Integer
            Dim Valore As Integer
            ' In this table each digit scores the same as the letter in the same alphabet
            ' position, so 0 and A both score 1 and 9 and J both score 21. Any other character
            ' scores 0.
            Select Case v
                Case "0" : Valore = 1
                Case "1" : Valore = 0
                Case "2" : Valore = 5
                Case "3" : Valore = 7
                Case "4" : Valore = 9
                Case "5" : Valore = 13
                Case "6" : Valore = 15
                Case "7" : Valore = 17
                Case "8" : Valore = 19
                Case "9" : Valore = 21
                Case "A" : Valore = 1
                Case "B" : Valore = 0
                Case "C" : Valore = 5
                Case "D" : Valore = 7
                Case "E" : Valore = 9
                Case "F" : Valore = 13
                Case "G" : Valore = 15
                Case "H" : Valore = 17
                Case "I" : Valore = 19
                Case "J" : Valore = 21
                Case "K" : Valore = 2
                Case "L" : Valore = 4
                Case "M" : Valore = 18
                Case "N" : Valore = 20
                Case "O" : Valore = 11
                Case "P" : Valore = 3
                Case "Q" : Valore = 6
                Case "R" : Valore = 8
                Case "S" : Valore = 12
                Case "T" : Valore = 14
                Case "U" : Valore = 16
                Case "V" : Valore = 10
                Case "W" : Valore = 22
                Case "X" : Valore = 25
                Case "Y" : Valore = 24
                Case "Z" : Valore = 23
                Case Else : Valore = 0
            End Select
            Return Valore
        End Function
#End Region

    End Module

End Namespace
