Imports System.Data
Imports EllaNix.BConstants
Imports EllaNix.BEnumerators
Imports EllaNix.BGlobal

Namespace BSecurity
    ''' <summary>
    ''' Generates 16-character license keys and stores or reads license data, each field encrypted
    ''' through BCrypter, in an XML file. Every public method needs an instance built with the
    ''' matching password.
    ''' </summary>
    Public Class BLicenseWeb
        Private Const K_PwdKey As String = "PLACEHOLDER_PASSWORD_KEY"
        Private Const K_NomeFileKey As String = "SupportKey.bsk"
        Private KC(15) As Boolean
        ''' <summary>
        ''' Set only by the constructor. Each public method checks it before its Try block and
        ''' throws, so the exception reaches the caller instead of becoming a False or empty result.
        ''' </summary>
        Private IsAutenticated As Boolean
        ''' <summary>
        ''' The password must equal what BCrypter.GetSecurePassword returns for the class key
        ''' constant; any other value leaves the instance unable to run its public methods.
        ''' </summary>
        Public Sub New(ByVal Password As String)
            If Password = BCrypter.GetSecurePassword(K_PwdKey) Then
                IsAutenticated = True
            Else
                IsAutenticated = False
            End If
        End Sub
        ''' <summary>
        ''' Writes one license row to SupportKey.bsk inside the folder Path, replacing any existing
        ''' file. Returns False when the folder does not exist or when any step throws, with the
        ''' message written to the console. Moduli is stored but is not part of the key check in
        ''' CheckLic.
        ''' </summary>
        Public Function CreaFileLicenza(ByVal Path As String, ByVal ID As Long, ByVal RagSoc As String, ByVal Key As String, ByVal Moduli As String) As Boolean
            Dim FilePath As String
            Dim dtLic As DataTable = Nothing
            Dim drLic As DataRow = Nothing
            Try
                If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
                If Not System.IO.Directory.Exists(Path) Then Return False
                ' Collapses doubled separators, so a Path ending in a backslash, such as C:\Lic\,
                ' still gives C:\Lic\SupportKey.bsk.
                FilePath = Replace(Path & "\" & K_NomeFileKey, "\\", "\")
                ' The old file is deleted before any value is encrypted, so a failure in a later
                ' step leaves no license file at all rather than the previous one.
                If System.IO.File.Exists(FilePath) Then System.IO.File.Delete(FilePath)
                ' The table comes from CreaDTLic, so its name and columns match what CheckLic,
                ' GetRagSoc and GetModuli rebuild when they read the file back.
                dtLic = CreaDTLic()
                dtLic.Clear()
                drLic = dtLic.NewRow
                ' CheckLic later passes the decrypted ID where a Long is expected, so the text
                ' stored here must convert to a number or the check ends as False.
                drLic("ID") = BCrypter.Encrypt(AggiungiCaratteri("0", 7, ID.ToString))
                drLic("RagSoc") = BCrypter.Encrypt(RagSoc)
                drLic("Key") = BCrypter.Encrypt(Key)
                drLic("Moduli") = BCrypter.Encrypt(Moduli)
                dtLic.Rows.Add(drLic)
                ' IgnoreSchema writes only the data rows, so every reader calls CreaDTLic to
                ' rebuild the columns before ReadXml.
                dtLic.WriteXml(FilePath, XmlWriteMode.IgnoreSchema)
                Return True
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return False
            Finally
                If dtLic IsNot Nothing Then dtLic.Dispose()
                dtLic = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds the key from three parts: XXXX from IDSoft and NomeSoftware, YYYY from IDLic and
        ''' RagSoc, and an eight-character ZZZZKKKK from IDLic and the fixed text "License". VerMag
        ''' enters all three parts and also chooses the scrambling below. A blank company or
        ''' software name, or either ID below 1, returns an empty string.
        ''' </summary>
        Public Function GeneraCodice(ByVal RagSoc As String, ByVal NomeSoftware As String, ByVal IDSoft As Long, ByVal VerMag As Byte, ByVal IDLic As Long) As String
            Dim XXXX As String
            Dim YYYY As String
            Dim ZZZZKKKK As String
            Dim sZZZZ As String
            Dim sKKKK As String
            Dim key As String
            If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")

            If RagSoc = "" Or NomeSoftware = "" Or IDSoft < 1 Or IDLic < 1 Then Return ""

            XXXX = PrendiXXXX(IDSoft, NomeSoftware, VerMag)
            YYYY = PrendiYYYY(IDLic, RagSoc, VerMag)
            ' Because the text is fixed, only IDLic and VerMag change this part. Tracing
            ' "LICENSE": the vowels give L = "7" and the consonants give 76677883, so N = "8" and
            ' Valore = 7 + 8 / Sqrt(15) ≈ 9.07 before VerMag is applied.
            ZZZZKKKK = PrendiZZZZKKKK(IDLic, "License", VerMag)
            sZZZZ = Mid(ZZZZKKKK, 1, 4)
            sKKKK = Mid(ZZZZKKKK, 5, 4)
            key = ""
            ' Interleaves the parts column by column, reading XXXX and ZZZZ forwards and YYYY and
            ' KKKK backwards. With parts ABCD, EFGH, IJKL and MNOP the key is AHIPBGJOCFKNDELM.
            ' Mid returns an empty string past the end, so any part shorter than four characters
            ' makes the key shorter.
            For E As Integer = 1 To 4
                key = key & Mid(XXXX, E, 1) & Mid(YYYY, 5 - E, 1) & Mid(sZZZZ, E, 1) & Mid(sKKKK, 5 - E, 1)
            Next
            ' For odd VerMag the three steps together swap the halves and reverse each quarter, so
            ' positions 1 to 16 end as 12 11 10 9 16 15 14 13 4 3 2 1 8 7 6 5. For even VerMag
            ' they swap the quarters inside each half, giving 5 6 7 8 1 2 3 4 13 14 15 16 9 10 11
            ' 12.
            For A As Integer = 1 To 3
                If VerMag Mod 2 <> 0 Then
                    'False
                    Select Case A
                        Case 1 'Inverti tutto
                            key = StrReverse(key)
                        Case 2 'Inverti la prima e la seconda metà
                            key = StrReverse(Mid(key, 1, 8)) & StrReverse(Mid(key, 9))
                        Case 3 'Inverti le metà interne XXXX - YYYY - ZZZZ - KKKK
                            key = StrReverse(Mid(key, 1, 4)) & StrReverse(Mid(key, 5, 4)) & StrReverse(Mid(key, 9, 4)) & StrReverse(Mid(key, 13, 4))
                    End Select
                Else
                    'True
                    Select Case A
                        Case 1 'Inverti le quarti
                            key = StrReverse(Mid(key, 1, 4)) & StrReverse(Mid(key, 5, 4)) & StrReverse(Mid(key, 9, 4)) & StrReverse(Mid(key, 13, 4))
                        Case 2 'Inverti le metà
                            key = StrReverse(Mid(key, 1, 8)) & StrReverse(Mid(key, 9))
                        Case 3
                            key = key
                    End Select
                End If
            Next
            ' Groups the 16 characters into four blocks joined by dashes, giving a 19-character
            ' key. CheckLic compares this exact string with the stored key.
            key = Mid(key, 1, 4) & "-" & Mid(key, 5, 4) & "-" & Mid(key, 9, 4) & "-" & Mid(key, 13, 4)
            Return key
        End Function
        ''' <summary>
        ''' Decrypts ID, company name and key from the first row of the file. It regenerates the key
        ''' from them plus the caller's software ID, name and VerMag, and returns True only on an
        ''' exact match. A missing file, an empty table, a failed decryption or an ID that does not
        ''' convert to Long all end as False.
        ''' </summary>
        Public Function CheckLic(ByVal FileLic As String, ByVal IDSoft As String, ByVal DescrSoft As String, ByVal VerMag As Byte) As Boolean
            Dim dtLic As DataTable = Nothing
            Dim drLic As DataRow
            Dim pID As String = ""
            Dim pRagSoc As String = ""
            Dim pKey As String = ""
            If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")

            Try
                If System.IO.File.Exists(FileLic) Then
                    dtLic = CreaDTLic()
                    dtLic.ReadXml(FileLic)
                    If dtLic.Rows.Count > 0 Then
                        drLic = dtLic.Rows.Item(0)
                        pID = BCrypter.Decrypt(drLic("ID"))
                        pRagSoc = BCrypter.Decrypt(drLic("RagSoc"))
                        pKey = BCrypter.Decrypt(drLic("Key"))
                        ' IDSoft and the decrypted ID are strings here and are converted to Long
                        ' for GeneraCodice; a conversion failure lands in the Catch below.
                        If GeneraCodice(pRagSoc, DescrSoft, IDSoft, VerMag, pID) = pKey Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns the decrypted company name from the first row, or an empty string when the file
        ''' is missing or has no rows.
        ''' </summary>
        Public Function GetRagSoc(ByVal FileLic As String) As String
            Dim dtLic As DataTable = Nothing
            If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
            Try
                If System.IO.File.Exists(FileLic) Then
                    dtLic = CreaDTLic()
                    dtLic.ReadXml(FileLic)
                    If dtLic.Rows.Count > 0 Then
                        Return BCrypter.Decrypt(dtLic.Rows(0).Item("RagSoc"))
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Works like GetRagSoc but reads the Moduli column, which CreaFileLicenza stores and
        ''' CheckLic does not verify.
        ''' </summary>
        Public Function GetModuli(ByVal FileLic As String) As String
            Dim dtLic As DataTable = Nothing
            If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
            Try
                If System.IO.File.Exists(FileLic) Then
                    dtLic = CreaDTLic()
                    dtLic.ReadXml(FileLic)
                    If dtLic.Rows.Count > 0 Then
                        Return BCrypter.Decrypt(dtLic.Rows(0).Item("Moduli"))
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function
#Region "Privates"
        ''' <summary>
        ''' Only uppercase vowels match, so callers pass text through UCase first. Every other
        ''' character, including spaces and digits, goes to the consonant side.
        ''' </summary>
        Private Function Vocale(ByVal C As String) As Boolean
            Select Case C
                Case "A", "E", "I", "O", "U"
                    Return True
                Case Else
                    Return False
            End Select
        End Function
        ''' <summary>
        ''' Joins the decimal character codes with no separator: "AB" gives "6566", and an empty
        ''' string gives an empty string.
        ''' </summary>
        Private Function DammiAscii(ByVal S As String) As String
            Dim C As String
            Dim Tmp As String = ""
            Dim A As Long
            For A = 1 To Len(S)
                C = Mid(S, A, 1)
                Tmp = Tmp & Trim(Str(Asc(C)))
            Next A
            Return Tmp
        End Function
        ''' <summary>
        ''' Chooses a letter by the unit band the value falls in. Anything below 1, negatives
        ''' included, gives B; 3.5 gives M; 9.07 gives L; 25 or more gives K.
        ''' </summary>
        Private Function PrendiLettera(ByVal n As Double) As String
            Dim L As String
            Select Case n
                Case Is < 1
                    L = "B"
                Case Is < 2
                    L = "P"
                Case Is < 3
                    L = "C"
                Case Is < 4
                    L = "M"
                Case Is < 5
                    L = "U"
                Case Is < 6
                    L = "F"
                Case Is < 7
                    L = "O"
                Case Is < 8
                    L = "H"
                Case Is < 9
                    L = "R"
                Case Is < 10
                    L = "L"
                Case Is < 11
                    L = "D"
                Case Is < 12
                    L = "N"
                Case Is < 13
                    L = "G"
                Case Is < 14
                    L = "A"
                Case Is < 15
                    L = "Q"
                Case Is < 16
                    L = "I"
                Case Is < 17
                    L = "S"
                Case Is < 18
                    L = "Z"
                Case Is < 19
                    L = "E"
                Case Is < 20
                    L = "V"
                Case Is < 21
                    L = "T"
                Case Is < 22
                    L = "X"
                Case Is < 23
                    L = "Y"
                Case Is < 24
                    L = "W"
                Case Is < 25
                    L = "J"
                Case Else
                    L = "K"
            End Select
            Return L

        End Function
        ''' <summary>
        ''' Returns the vowel digit, a letter, a consonant digit N and the first digit of ID. Unlike
        ''' PrendiXXXX, N comes from the consonant number multiplied by v, and v does not shift the
        ''' letter.
        ''' </summary>
        Private Function PrendiYYYY(ByVal ID As Long, ByVal Text As String, ByVal v As Byte) As String
            Dim C As String
            Dim CC As String
            Dim L As String
            Dim N As String
            Dim B As Double
            Dim Carattere As String
            Dim Valore As Double
            Dim N2 As Integer
            Dim lettera As String

            Text = UCase(Text)
            Dim StringID As String = Mid(Trim(Str(ID)), 1, 1)

            C = ""
            CC = ""
            For N2 = 1 To Len(Text)
                Carattere = Mid(Text, N2, 1)
                If Vocale(Carattere) Then
                    C = C & Carattere
                Else
                    CC = CC & Carattere
                End If
            Next
            L = Mid(DammiAscii(C), 1, 1)
            ' The joined codes are held as a Double. Len on a Double returns its storage size, 8,
            ' so the first branch runs and N is the seventh character of the printed number, for
            ' example "8" from 76677883.
            B = DammiAscii(CC)
            If Len(B) > 1 Then
                N = Mid(CStr(B * v), Len(B) - 1, 1)
            Else
                N = CStr(B / v)
            End If
            ' Keeps the square root away from a zero sum. For L = 7 and N = 2 the value is 7 + 2 /
            ' 3 ≈ 7.67, which PrendiLettera turns into H.
            If Val(L) + Val(N) = 0 Then
                Valore = 0
            Else
                Valore = Val(L) + (Val(N) / Math.Sqrt(Val(L) + Val(N)))
            End If
            lettera = PrendiLettera(Valore)
            Return L & lettera & N & StringID
        End Function
        ''' <summary>
        ''' Returns the vowel digit, a letter shifted by v, and the first two digits of ID passed
        ''' through AggiungiCaratteri with "0" and 2.
        ''' </summary>
        Private Function PrendiXXXX(ByVal ID As Long, ByVal Text As String, ByVal v As Byte) As String
            Dim C As String
            Dim CC As String
            Dim L As String
            Dim N As String
            Dim B As Double
            Dim Carattere As String
            Dim Valore As Double
            Dim N2 As Integer
            Dim lettera As String

            Text = UCase(Text)
            Dim StringID As String = AggiungiCaratteri("0", 2, (Mid$(Trim$(Str$(ID)), 1, 2)))

            C = ""
            CC = ""
            For N2 = 1 To Len(Text)
                Carattere = Mid(Text, N2, 1)
                If Vocale(Carattere) Then
                    C = C & Carattere
                Else
                    CC = CC & Carattere
                End If
            Next
            L = Mid(DammiAscii(C), 1, 1)
            B = DammiAscii(CC)
            If Len(B) > 1 Then
                N = Mid(CStr(B), Len(B) - 1, 1)
            Else
                N = CStr(B)
            End If
            Valore = Val(L) + (Val(N) / Math.Sqrt(Val(L) + Val(N)))
            ' Adds v unless the sum would pass 27, and subtracts it otherwise. With L = 7, N = 2
            ' and v = 3, the value 7.67 becomes 10.67, which PrendiLettera turns into the letter
            ' N.
            If Valore + v > 27 Then Valore = Valore - v Else Valore = Valore + v
            lettera = PrendiLettera(Valore)
            Return L & lettera & StringID
        End Function
        ''' <summary>
        ''' Takes the first six digits of ID through AggiungiCaratteri with "0" and 6, then places
        ''' the letter after the second digit and N before the sixth. If StringID is 123456, the
        ''' letter is D and N is 8, the result is 12D34586, which GeneraCodice splits into 12D3 and
        ''' 4586.
        ''' </summary>
        Private Function PrendiZZZZKKKK(ByVal ID As Long, ByVal Text As String, ByVal v As Byte) As String
            Dim C As String
            Dim CC As String
            Dim L As String
            Dim N As String
            Dim B As Double
            Dim Carattere As String
            Dim Valore As Double
            Dim N2 As Integer
            Dim lettera As String

            Text = UCase(Text)
            Dim StringID As String = AggiungiCaratteri("0", 6, (Mid$(Trim$(Str$(ID)), 1, 6)))

            C = ""
            CC = ""
            For N2 = 1 To Len(Text)
                Carattere = Mid(Text, N2, 1)
                If Vocale(Carattere) Then
                    C = C & Carattere
                Else
                    CC = CC & Carattere
                End If
            Next
            L = Mid(DammiAscii(C), 1, 1)
            B = DammiAscii(CC)
            If Len(B) > 1 Then
                N = Mid(CStr(B), Len(B) - 1, 1)
            Else
                N = CStr(B)
            End If
            Valore = Val(L) + (Val(N) / Math.Sqrt(Val(L) + Val(N)))
            If Valore + v > 27 Then Valore = Valore - v Else Valore = Valore + v
            lettera = PrendiLettera(Valore)
            Return Mid(StringID, 1, 2) & lettera & Mid(StringID, 3, 1) & Mid(StringID, 4, 2) & N & Mid(StringID, 6, 1)
        End Function
        ''' <summary>
        ''' Builds the empty String table named License with four columns, shared by the writer and
        ''' the readers. ReadXml matches file elements to this table name and these column names.
        ''' </summary>
        Private Function CreaDTLic() As DataTable
            Try
                Dim dtLic As New DataTable With {.TableName = "License"}
                dtLic.Columns.Add(New DataColumn("ID", GetType(String)))
                dtLic.Columns.Add(New DataColumn("RagSoc", GetType(String)))
                dtLic.Columns.Add(New DataColumn("Key", GetType(String)))
                dtLic.Columns.Add(New DataColumn("Moduli", GetType(String)))
                Return dtLic
            Catch ex As Exception
                Return Nothing
            Finally

            End Try
        End Function
#End Region
    End Class
End Namespace
