Namespace BSecurity
Public Class BLicense
    ''' <summary>
    ''' The constructor compares its argument with this value, and only an exact match unlocks the
    ''' public methods.
    ''' </summary>
    Private Const K_PwdKey = "dES3D9GKqo22hbKGwmtl2xMHfn2vqSuyspMb98M9ERs="
    ''' <summary>
    ''' This is the file name that CreaFileLicenza writes inside the target folder.
    ''' </summary>
    Private Const K_NomeFileKey = "SupportKey.fxk"

    Private KC(15) As Boolean
    ''' <summary>
    ''' It is set once in the constructor. With a wrong password, GeneraCodice, CheckLic, GetRagSoc
    ''' and GetModuli throw, while CreaFileLicenza returns False because its check sits inside the
    ''' Try.
    ''' </summary>
    Private IsAutenticated As Boolean

    Sub New(Password As String)
        If Password = K_PwdKey Then
            IsAutenticated = True
        Else
            IsAutenticated = False
        End If

    End Sub
    ''' <summary>
    ''' Builds a key in four dash-separated groups from three fragments. PrendiXXXX works on the
    ''' software name and ID, PrendiYYYY on the company name and licence ID, and PrendiZZZZKKKK on
    ''' the word "License" and the licence ID. VerMag feeds each fragment and also picks the final
    ''' shuffle.
    ''' </summary>
    Public Function GeneraCodice(RagSoc As String, NomeSoftware As String, IDSoft As Long, VerMag As Byte, IDLic As Long) As String
        If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
        Dim Codice As String = ""

        ' Empty names or non-positive IDs produce an empty key rather than an exception.
        If RagSoc = "" Or NomeSoftware = "" Or IDSoft < 1 Or IDLic < 1 Then
            GeneraCodice = ""
            Exit Function
        End If


        Dim Tmp1 As String = PrendiXXXX(IDSoft, NomeSoftware, VerMag)
        Dim Tmp2 As String = PrendiYYYY(IDLic, RagSoc, VerMag)
        ' Worked example: in "License" the vowels give A3 = "7" and the consonants L, C, N, S give
        ' "76677883", so B3 = "8". With licence ID 42 and VerMag 1 the letter is D (7 + 8/√15 + 1
        ' ≈ 10.07), and the fragment "00D00482" splits into "00D0" and "0482".
        Dim Tmp4 As String = PrendiZZZZKKKK(IDLic, "License", VerMag)
        Dim Tmp6 As String = Mid(Tmp4, 1, 4)
        Dim Tmp7 As String = Mid(Tmp4, 5, 4)
        Dim I As Integer

        ' Each pass takes one character from every fragment, reading Tmp1 and Tmp6 forward and
        ' Tmp2 and Tmp7 backward. With the values above, the first group therefore ends in "0"
        ' then "2".
        For I = 1 To 4
            Codice = Codice & Mid(Tmp1, I, 1) & Mid(Tmp2, 5 - I, 1) & Mid(Tmp6, I, 1) & Mid(Tmp7, 5 - I, 1)
        Next I

        ' Any odd VerMag reverses everything, then each half, then each quarter, so quarters q1 q2
        ' q3 q4 become rev(q3) rev(q4) rev(q1) rev(q2). An even VerMag reverses each quarter, then
        ' each half, giving q2 q1 q4 q3, and its third pass changes nothing. For
        ' "ABCDEFGHIJKLMNOP", odd gives "LKJIPONMDCBAHGFE" and even gives "EFGHABCDMNOPIJKL".
        For I = 1 To 3
            If VerMag Mod 2 Then
                Select Case I
                    Case 1
                        Codice = StrReverse(Codice)
                    Case 2
                        Codice = StrReverse(Mid(Codice, 1, 8)) & StrReverse(Mid(Codice, 9))
                    Case 3
                        Codice = StrReverse(Mid(Codice, 1, 4)) & StrReverse(Mid(Codice, 5, 4)) & StrReverse(Mid(Codice, 9, 4)) & StrReverse(Mid(Codice, 13, 4))
                End Select
            Else
                Select Case I
                    Case 1
                        Codice = StrReverse(Mid(Codice, 1, 4)) & StrReverse(Mid(Codice, 5, 4)) & StrReverse(Mid(Codice, 9, 4)) & StrReverse(Mid(Codice, 13, 4))
                    Case 2
                        Codice = StrReverse(Mid(Codice, 1, 8)) & StrReverse(Mid(Codice, 9))
                    Case 3
                        Codice = Codice
                End Select
            End If
        Next

        ' CheckLic compares the stored Key with this dashed form, so a key must be saved with its
        ' dashes.
        Codice = Mid(Codice, 1, 4) & "-" & Mid(Codice, 5, 4) & "-" & Mid(Codice, 9, 4) & "-" & Mid(Codice, 13, 4)
        GeneraCodice = Codice
    End Function
    ''' <summary>
    ''' Writes a one-row XML file holding ID, company name, key and modules, each passed through
    ''' BCrypter.Encrypt. It returns False when the folder is missing or anything throws.
    ''' </summary>
    Public Function CreaFileLicenza(Path As String, ID As Long, RagSoc As String, Key As String, Moduli As String) As Boolean
        Dim DataTable As DataTable = Nothing
        Dim DataRow As DataRow = Nothing
        Dim FullPath As String
        Try
            If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
            If IO.Directory.Exists(Path) = False Then
                Return False
            Else
                ' Joining with "\" and then collapsing "\\" lets Path end with or without a
                ' trailing backslash.
                FullPath = Replace(Path & "\" & K_NomeFileKey, "\\", "\",,, CompareMethod.Binary)
                If IO.File.Exists(FullPath) Then IO.File.Delete(FullPath)

                DataTable = CreaDTLic()
                DataTable.Clear()
                DataRow = DataTable.NewRow
                ' The ID is left-padded to five digits (42 becomes "00042"). CheckLic converts it
                ' back to a number, so the padding does not change the key. An ID longer than five
                ' digits makes the pad count negative, StrDup raises and the method returns False.
                DataRow("ID") = BCrypter.Encrypt(AggiungiCaratteri("0", 5, ID.ToString))
                DataRow("RagSoc") = BCrypter.Encrypt(RagSoc)
                DataRow("Key") = BCrypter.Encrypt(Key)
                DataRow("Moduli") = BCrypter.Encrypt(Moduli)
                DataTable.Rows.Add(DataRow)
                ' The schema is omitted, so any reader must first build the same columns through
                ' CreaDTLic before calling ReadXml.
                DataTable.WriteXml(FullPath, XmlWriteMode.IgnoreSchema)
                Return True
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        Finally
            If DataTable IsNot Nothing Then
                DataTable.Dispose()
            End If
            DataTable = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recomputes the key from the decrypted ID and company name plus the caller's software ID,
    ''' name and major version, then compares it with the stored key. A missing file, an empty table
    ''' or any exception while reading, decrypting or generating gives False. Moduli is not checked.
    ''' </summary>
    Public Function CheckLic(FileLic As String, IDSoft As String, DescrSoft As String, VerMag As Byte) As Boolean
        Dim DataTable As DataTable = Nothing
        Dim DataRow As DataRow
        Dim IDLic As String
        Dim RagSoc As String
        Dim Key As String
        Dim KeyGenerata As String
        If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
        Try
            If IO.File.Exists(FileLic) Then
                DataTable = CreaDTLic()
                DataTable.ReadXml(FileLic)
                If DataTable.Rows.Count > 0 Then
                    DataRow = DataTable.Rows(0)
                    ' Only the first row is read.
                    IDLic = BCrypter.Decrypt(DataRow.Item("ID"))
                    RagSoc = BCrypter.Decrypt(DataRow.Item("RagSoc"))
                    Key = BCrypter.Decrypt(DataRow.Item("Key"))

                    ' IDSoft and the decrypted IDLic are strings, converted implicitly to Long, so
                    ' "00042" becomes 42.
                    KeyGenerata = GeneraCodice(RagSoc, DescrSoft, IDSoft, VerMag, IDLic)
                    If KeyGenerata = Key Then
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
    ''' Returns the decrypted company name from the first row, or "" when the file is missing or has
    ''' no rows.
    ''' </summary>
    Public Function GetRagSoc(FileLic As String) As String
        Dim DataTable As DataTable = Nothing
        If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
        Try
            If IO.File.Exists(FileLic) Then
                DataTable = CreaDTLic()
                DataTable.ReadXml(FileLic)
                If DataTable.Rows.Count > 0 Then
                    Return BCrypter.Decrypt(DataTable.Rows(0).Item("RagSoc"))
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
    ''' Follows the same reading path as GetRagSoc, but returns the Moduli column.
    ''' </summary>
    Public Function GetModuli(FileLic As String) As String
        Dim DataTable As DataTable = Nothing
        If Not IsAutenticated Then Throw New Exception("Violazione dei diritti di copyright")
        Try
            If IO.File.Exists(FileLic) Then
                DataTable = CreaDTLic()
                DataTable.ReadXml(FileLic)
                If DataTable.Rows.Count > 0 Then
                    Return BCrypter.Decrypt(DataTable.Rows(0).Item("Moduli"))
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
    ''' Expects a single upper-case character, and callers apply UCase first. Anything else,
    ''' including digits and spaces, counts as a consonant.
    ''' </summary>
    Private Function Vocale(C As String) As Boolean
        Select Case C
            Case "A", "E", "I", "O", "U" : Return True
            Case Else : Return False
        End Select
    End Function
    ''' <summary>
    ''' Concatenates each character's decimal code with no separator, so "AE" becomes "6569".
    ''' </summary>
    Private Function DammiAscii(S As String) As String
        Dim NewStr As String = ""
        For I As Long = 1 To Len(S)
            Dim Tmp As String = Mid(S, I, 1)
            NewStr &= Trim(Str(Asc(Tmp)))
        Next
        Return NewStr
    End Function
    ''' <summary>
    ''' Maps a number into 26 unit-wide bands: below 1 is B, 24 up to 25 is J, and 25 or more is K.
    ''' NaN matches no band and also lands on K.
    ''' </summary>
    Private Function PrendiLettera(n As Double) As String
        Select Case n
            Case Is < 1 : Return "B"
            Case Is < 2 : Return "P"
            Case Is < 3 : Return "C"
            Case Is < 4 : Return "M"
            Case Is < 5 : Return "U"
            Case Is < 6 : Return "F"
            Case Is < 7 : Return "O"
            Case Is < 8 : Return "H"
            Case Is < 9 : Return "R"
            Case Is < 10 : Return "L"
            Case Is < 11 : Return "D"
            Case Is < 12 : Return "N"
            Case Is < 13 : Return "G"
            Case Is < 14 : Return "A"
            Case Is < 15 : Return "Q"
            Case Is < 16 : Return "I"
            Case Is < 17 : Return "S"
            Case Is < 18 : Return "Z"
            Case Is < 19 : Return "E"
            Case Is < 20 : Return "V"
            Case Is < 21 : Return "T"
            Case Is < 22 : Return "X"
            Case Is < 23 : Return "Y"
            Case Is < 24 : Return "W"
            Case Is < 25 : Return "J"
            Case Else : Return "K"
        End Select
    End Function
    ''' <summary>
    ''' Produces A3, a letter, B3 and the first ID digit. Unlike the other two builders, B3 comes
    ''' from the consonant code multiplied by v, and the letter ignores v.
    ''' </summary>
    Private Function PrendiYYYY(ID As Long, Text As String, v As Byte) As String
        Dim A2 As String = ""
        Dim B2 As String = ""
        Dim A3 As String = ""
        Dim B3 As String = ""
        Dim CC As String = ""
        Dim Lettera As String

        Dim S As String = UCase(Text)
        ' Only the leading ID digit is kept, so 42 and 4999 both contribute "4".
        Dim StrID As String = Mid(Trim(Str(ID)), 1, 1)
        Dim NumB3 As Double
        Dim I As Integer
        For I = 1 To Len(S)
            CC = Mid(S, I, 1)
            If Vocale(CC) Then
                A2 = A2 & CC
            Else
                B2 = B2 & CC
            End If
        Next
        A3 = Mid(DammiAscii(A2), 1, 1)
        NumB3 = DammiAscii(B2)
        If Len(NumB3) > 1 Then
            ' Len and Mid treat the number as text, so B3 is the second-to-last digit of the
            ' product; for example, 76677883 × 1 gives "8".
            B3 = Mid(NumB3 * v, Len(NumB3) - 1, 1)
        Else
            B3 = NumB3 / v
        End If

        Dim RisNum As Double
        ' Guards the square root so that a zero sum never divides zero by zero.
        If Val(A3) + Val(B3) = 0 Then
            RisNum = 0
        Else
            RisNum = Val(A3) + Val(B3) / Math.Sqrt(Val(A3) + Val(B3))
        End If
        Lettera = PrendiLettera(RisNum)
        Dim StrCodice As String
        StrCodice = A3
        StrCodice = StrCodice & Lettera
        StrCodice = StrCodice & B3
        StrCodice = StrCodice & StrID

        PrendiYYYY = StrCodice
    End Function
    ''' <summary>
    ''' When the name contains a vowel, builds four characters: A3, a letter derived from A3, B3 and
    ''' v, then two ID digits.
    ''' </summary>
    Private Function PrendiXXXX(ID As Long, Text As String, v As Byte) As String
        Dim A2 As String = ""
        Dim B2 As String = ""
        Dim A3 As String = ""
        Dim B3 As String = ""
        Dim CC As String = ""
        Dim Lettera As String
        Dim StrCodice As String
        Dim RisNum As Double


        Dim S As String = UCase(Text)
        ' Takes the first two ID digits, zero-padded, so 7 becomes "07" and 1234 becomes "12".
        Dim StrID As String = AggiungiCaratteri("0", 2, Mid(Trim(Str(ID)), 1, 2))
        Dim NumB3 As Double

        For I = 1 To Len(S)
            CC = Mid(S, I, 1)
            If Vocale(CC) Then
                A2 = A2 & CC
            Else
                B2 = B2 & CC
            End If
        Next
        A3 = Mid(DammiAscii(A2), 1, 1)
        NumB3 = DammiAscii(B2)
        If Len(NumB3) > 1 Then
            B3 = Mid(NumB3, Len(NumB3) - 1, 1)
        Else
            B3 = NumB3
        End If

        ' There is no zero guard here, so a zero sum gives NaN, which stays NaN after v is added
        ' and selects K.
        RisNum = Val(A3) + Val(B3) / Math.Sqrt(Val(A3) + Val(B3))
        ' Adding v shifts the letter band by v. When the sum would exceed 27, v is subtracted
        ' instead; for example, 9.07 with v = 20 becomes -10.93, which is band B.
        If RisNum + v > 27 Then
            RisNum = RisNum - v
        Else
            RisNum = RisNum + v
        End If
        Lettera = PrendiLettera(RisNum)
        StrCodice = A3
        StrCodice = StrCodice & Lettera
        StrCodice = StrCodice & StrID
        PrendiXXXX = StrCodice
    End Function
    ''' <summary>
    ''' Yields eight characters: the six padded ID digits, with the letter inserted after the second
    ''' digit and B3 after the fifth. GeneraCodice calls it only with "License", so only ID and v
    ''' vary.
    ''' </summary>
    Private Function PrendiZZZZKKKK(ID As Long, Text As String, v As Byte) As String
        Dim A2 As String = ""
        Dim B2 As String = ""
        Dim A3 As String = ""
        Dim B3 As String = ""
        Dim CC As String = ""
        Dim Lettera As String
        Dim StrCodice As String
        Dim RisNum As Double

        Dim S As String = UCase(Text)
        ' Keeps the first six ID digits and left-pads shorter IDs, so 42 becomes "000042" and
        ' 1234567 becomes "123456".
        Dim StrID As String = AggiungiCaratteri("0", 6, Mid(Trim(Str(ID)), 1, 6))
        Dim NumB3 As Double

        For I = 1 To Len(S)
            CC = Mid(S, I, 1)
            If Vocale(CC) Then
                A2 = A2 & CC
            Else
                B2 = B2 & CC
            End If
        Next
        A3 = Mid(DammiAscii(A2), 1, 1)
        NumB3 = DammiAscii(B2)
        If Len(NumB3) > 1 Then
            B3 = Mid(NumB3, Len(NumB3) - 1, 1)
        Else
            B3 = NumB3
        End If

        RisNum = Val(A3) + Val(B3) / Math.Sqrt(Val(A3) + Val(B3))
        If RisNum + v > 27 Then
            RisNum = RisNum - v
        Else
            RisNum = RisNum + v
        End If
        Lettera = PrendiLettera(RisNum)
        StrCodice = Mid(StrID, 1, 2)
        StrCodice = StrCodice & Lettera
        StrCodice = StrCodice & Mid(StrID, 3, 1)
        StrCodice = StrCodice & Mid(StrID, 4, 2)
        StrCodice = StrCodice & B3
        StrCodice = StrCodice & Mid(StrID, 6, 1)
        PrendiZZZZKKKK = StrCodice
    End Function

    ''' <summary>
    ''' Left-pads Testo with Carattere up to NumCarattere characters. A longer Testo gives a
    ''' negative count and StrDup raises, which is why the fragment builders cut the text to length
    ''' first.
    ''' </summary>
    Private Function AggiungiCaratteri(Carattere As String, NumCarattere As Byte, Testo As String) As String
        Return StrDup(NumCarattere - Len(Testo), Carattere) & Testo
    End Function
    ''' <summary>
    ''' Creates a fresh table named License with four string columns. Both writing and reading
    ''' depend on this shape, because the XML carries no schema.
    ''' </summary>
    Private Function CreaDTLic() As DataTable
        Dim DT As DataTable
        Try
            DT = New DataTable With {.TableName = "License"}
            DT.Columns.Add(New DataColumn("ID", GetType(String)))
            DT.Columns.Add(New DataColumn("RagSoc", GetType(String)))
            DT.Columns.Add(New DataColumn("Key", GetType(String)))
            DT.Columns.Add(New DataColumn("Moduli", GetType(String)))
            Return DT
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function
End Class
End Namespace
