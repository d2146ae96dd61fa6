' Parses a textual filter expression into a tree. BExpressions uppercases the text, turns each
' parenthesized group into a child BExpressions by recursion, and splits the text outside the
' groups at " AND " and " OR " into BCondition objects. Each BCondition strips a leading or
' trailing conjunction, finds its comparison operator, and splits the text into two operands, each
' with its NOT flag. A condition's Congunzione is the conjunction that follows it, and a group's
' Congunzione is found by searching the parent text around that group.
Namespace BFormule

    Public Class BCondition

        ''' <summary>
        ''' Condition has to be normalized before Decomponi reads it. For "and a &lt;&gt; b", the
        ''' result is Condition "A &lt;&gt; B", Operatore DIVERSO, FieldA "A" and FieldB "B".
        ''' </summary>
        Public Sub New(ByVal cond As String, ByVal Cong As String)
            Condition = CorreggiCondition(cond)
            Congunzione = GetCongiunzione(Cong)
            Decomponi()
        End Sub
        ''' <summary>
        ''' Declared As Byte, with UGUALE as 0, so UGUALE is also the value left when Decomponi
        ''' returns early on an empty condition.
        ''' </summary>
        Public Enum eOperatore As Byte
            UGUALE = 0
            DIVERSO
            MAGGIORE
            MAGGIOREUGUALE
            MINORE
            MINOREUGUALE
            SIMILE
        End Enum
        Public Enum eCongiunzione As Byte
            NESSUNA = 0
            [AND] = 1
            [OR] = 2
        End Enum
        Public Property Condition As String
        Public Property NotFieldA As Boolean
        Public Property FieldA As String
        Public Property NotFieldB As Boolean
        Public Property FieldB As String
        Public Property Operatore As eOperatore
        Public Property Congunzione As eCongiunzione
        ''' <summary>
        ''' Splits Condition around the operator from GetIndexOperatore, with operand A before it
        ''' and operand B after it. Without an operator, the whole text becomes FieldA and FieldB is
        ''' "". An empty Condition returns False and leaves both fields Nothing; the constructor
        ''' ignores the result.
        ''' </summary>
        Private Function Decomponi() As Boolean
            Dim IndexOp As Integer = -1
            Dim FA As String = ""
            Dim FB As String = ""
            Dim LenOp As Integer = 0
            If Condition = "" Then Return False
            IndexOp = GetIndexOperatore(Me.Condition, LenOp)
            If IndexOp <> -1 Then
                FA = Condition.Substring(0, IndexOp)
                FB = Condition.Substring(IndexOp + LenOp)
            Else
                FA = Condition
            End If
            FieldA = GetField(FA, NotFieldA)
            FieldB = GetField(FB, NotFieldB)
            Return True
        End Function
        ''' <summary>
        ''' Uppercases and trims, then removes one leading and one trailing AND, then one leading
        ''' and one trailing OR, each only when a space separates it. " or X = 1 and" becomes "X =
        ''' 1", while "ORDER = 1" stays as it is because no space follows OR.
        ''' </summary>
        Private Function CorreggiCondition(ByVal Cond As String) As String
            Dim c As String = Cond.ToUpper.Trim
            For Each Link As String In {"AND", "OR"}
                If c.StartsWith(Link & " ") Then c = c.Substring(Link.Length + 1).Trim
                If c.EndsWith(" " & Link) Then c = c.Substring(0, c.Length - Link.Length - 1).Trim
            Next
            Return c
        End Function
        ''' <summary>
        ''' Anything other than AND or OR, including the empty string that AddCondition passes for
        ''' the last piece, gives NESSUNA.
        ''' </summary>
        Private Function GetCongiunzione(ByVal v As String) As eCongiunzione
            Select Case v.Trim.ToUpper()
                Case "AND"
                    Return eCongiunzione.And
                Case "OR"
                    Return eCongiunzione.Or
                Case Else
                    Return eCongiunzione.NESSUNA
            End Select
        End Function
        ''' <summary>
        ''' Operators are tried in the order listed, two-character ones first, and the first one
        ''' found wins. Operatore and LOp hold the last operator tried, so with no match the result
        ''' is -1 while Operatore reads SIMILE and LOp is 4.
        ''' </summary>
        Private Function GetIndexOperatore(ByVal cond As String, ByRef LOp As Integer) As Integer
            Dim Ind As Integer = -1
            Dim Op As String = ""
            Operatore = eOperatore.DIVERSO
            Op = "<>"
            LOp = Op.Length
            Ind = cond.IndexOf(Op)
            If Ind <> -1 Then Return Ind
            ' 2
            Operatore = eOperatore.MAGGIOREUGUALE
            Op = ">="
            LOp = Op.Length
            Ind = cond.IndexOf(Op)
            If Ind <> -1 Then Return Ind
            ' 3
            Operatore = eOperatore.MINOREUGUALE
            Op = "<="
            LOp = Op.Length
            Ind = cond.IndexOf(Op)
            If Ind <> -1 Then Return Ind
            ' 4
            Operatore = eOperatore.UGUALE
            Op = "="
            LOp = Op.Length
            Ind = cond.IndexOf(Op)
            If Ind <> -1 Then Return Ind
            ' 5
            Operatore = eOperatore.MAGGIORE
            Op = ">"
            LOp = Op.Length
            Ind = cond.IndexOf(Op)
            If Ind <> -1 Then Return Ind
            ' 6
            Operatore = eOperatore.MINORE
            Op = "<"
            LOp = Op.Length
            Ind = cond.IndexOf(Op)
            If Ind <> -1 Then Return Ind
            ' 7
            Op = "LIKE"
            LOp = Op.Length
            Operatore = eOperatore.SIMILE
            Ind = cond.IndexOf(Op)
            Return Ind
        End Function
        ''' <summary>
        ''' Uppercases the text and drops a NOT that stands between spaces anywhere, or at the start
        ''' followed by a space, setting NotField. "A NOT " from "A NOT LIKE 'X%'" gives "A" with
        ''' NotField True, and "NOT B" gives "B". A text of four characters or fewer, such as "NOT
        ''' ", skips the start check and comes back as "NOT".
        ''' </summary>
        Public Function GetField(ByVal Field As String, ByRef NotField As Boolean) As String
            Field = Field.ToUpper
            ' not in posizione centrale
            If Field.IndexOf(" NOT ") <> -1 Then
                NotField = True
                Field = Field.Replace(" NOT ", "")
            Else
                If Field.Length > 4 Then
                    ' not in posizione iniziale
                    If Field.Substring(0, 4).ToUpper = "NOT " Then
                        NotField = True
                        Field = Field.Substring(4)
                    Else
                        NotField = False
                    End If
                Else
                    NotField = False
                End If
            End If
            Return Field.Trim()
        End Function

    End Class

    Public Class BExpressions

        Public Sub New(ByVal Exp As String)
            ' Expression keeps the form with a space between AND/OR and a parenthesis, which is
            ' the form Decomponi splits and GetCongiunzione searches.
            Expression = CorreggiExpression(Exp)
            IsWrongExpression = False
            Congunzione = BCondition.eCongiunzione.NESSUNA
            Decomponi(Expression)
        End Sub
        Public Property Expression As String
        Public Property IsWrongExpression As Boolean
        Public Property Congunzione As BCondition.eCongiunzione
        ''' <summary>
        ''' Both lists stay Nothing until their first item is added and are set back to Nothing on
        ''' an unclosed group, so readers must check for Nothing.
        ''' </summary>
        Public Property SubExpressions As List(Of BExpressions)
        Public Property Conditions As List(Of BCondition)

        Private Function CorreggiExpression(ByVal Exp As String) As String
            Return Exp.ToUpper.Replace("AND(", "AND (").Replace(")AND", ") AND").Replace("OR(", "OR (").Replace(")OR", ") OR")
        End Function
        Private Sub Decomponi(ByVal Exp As String)
            Dim Subexp As String = ""
            Dim IndPC As Integer = -1
            Dim [Rem] As String = ""
            Dim Ind As Integer = -1
            Dim sb As BExpressions = Nothing

            ' Text before each "(" is split into plain conditions; the group runs to its matching ")".
            Ind = Exp.IndexOf("(")
            If Ind <> -1 Then
                Do While Ind <> -1
                    [Rem] = Exp.Substring(0, Ind)
                    If ([Rem].Trim <> "") Then AddConditions([Rem])
                    Exp = Exp.Substring(Ind + 1)
                    ' An unclosed group marks the whole expression wrong and discards the
                    ' conditions and groups collected so far.
                    IndPC = GetIndexParentClose(Exp)
                    If IndPC = -1 Then
                        'errore
                        Me.IsWrongExpression = True
                        Me.SubExpressions = Nothing
                        Me.Conditions = Nothing
                        Exit Sub
                    End If
                    Subexp = Exp.Substring(0, IndPC)
                    ' The child parses the inner text by recursion, then its NESSUNA is replaced
                    ' by the conjunction that links the group here. For "A=1 AND (B=2 OR C=3)",
                    ' the child gets "B=2 OR C=3", two conditions, and AND.
                    sb = New BExpressions(Subexp)
                    sb.Congunzione = GetCongiunzione(Subexp)
                    If SubExpressions Is Nothing Then SubExpressions = New List(Of BExpressions)
                    SubExpressions.Add(sb)
                    ' Skips the ")" and goes on with the rest, which may hold further conditions
                    ' or groups.
                    Exp = Exp.Substring(IndPC + 1)
                    Ind = Exp.IndexOf("(")
                Loop
                If Exp <> "" Then
                    AddConditions(Exp)
                End If
            Else
                AddConditions(Exp)
            End If
        End Sub
        ''' <summary>
        ''' Cuts Cond at each " AND " or " OR " in turn; each piece takes the conjunction that
        ''' followed it, and the last piece gets "". "A=1 OR B=2 AND C=3" yields A=1 with OR, B=2
        ''' with AND and C=3 with NESSUNA. Blank pieces, such as the empty tail of "A=1 AND " before
        ''' a group, are skipped.
        ''' </summary>
        Private Sub AddConditions(ByVal Cond As String)
            Dim cp As String = ""
            Dim Ind As Integer = -1
            Dim Cong As String = ""
            Ind = GetNextIndexCondition(Cond, Cong)
            If Ind <> -1 Then
                Do While Ind <> -1
                    cp = Cond.Substring(0, Ind)
                    If cp.Trim <> "" Then
                        AddCondition(cp, Cong)
                    End If
                    ' Cong includes its surrounding spaces, so this skips the whole separator.
                    Cond = Cond.Substring(Ind + Cong.Length)
                    Ind = GetNextIndexCondition(Cond, Cong)
                Loop
                If Cond <> "" Then
                    AddCondition(Cond, "")
                End If
            Else
                AddCondition(Cond, Cong)
            End If
        End Sub
        Private Sub AddCondition(ByVal Cond As String, ByVal Cong As String)
            Dim C As BCondition = Nothing
            C = New BCondition(Cond, Cong)
            If Conditions Is Nothing Then Conditions = New List(Of BCondition)
            Conditions.Add(C)
        End Sub
        ''' <summary>
        ''' Returns the position of whichever of " AND " and " OR " comes first and sets Congunzione
        ''' to that text, spaces included; with neither, it returns -1 and "". The two texts differ
        ''' in their second character, so they never match at the same position.
        ''' </summary>
        Private Function GetNextIndexCondition(ByVal s As String, ByRef Congunzione As String) As Integer
            Dim IndA As Integer = -1
            Dim IndO As Integer = -1
            IndA = s.IndexOf(" AND ")
            IndO = s.IndexOf(" OR ")
            If (IndA = -1) And (IndO <> -1) Then
                Congunzione = " OR "
                Return IndO
            End If
            If (IndA <> -1) And (IndO = -1) Then
                Congunzione = " AND "
                Return IndA
            End If
            If (IndA = -1) And (IndO = -1) Then
                Congunzione = ""
                Return -1
            End If
            If (IndA <> -1) And (IndO <> -1) Then
                If IndA < IndO Then
                    Congunzione = " AND "
                    Return IndA
                Else
                    Congunzione = " OR "
                    Return IndO
                End If
            End If
            Congunzione = ""
            Return -1
        End Function
        ''' <summary>
        ''' Index of the ")" that closes a group whose "(" stands just before Exp, passing over
        ''' nested groups; -1 when the group is not closed.
        ''' </summary>
        Private Function GetIndexParentClose(ByVal Exp As String) As Integer
            ' Livello counts groups opened inside Exp, and a ")" met at level 0 closes the outer
            ' group. For "B=(C) OR D) AND E" the result is 10.
            Dim Livello As Integer = 0
            For i As Integer = 0 To Exp.Length - 1
                If Exp(i) = "(" Then Livello += 1
                If Exp(i) = ")" Then
                    If Livello = 0 Then Return i
                    Livello -= 1
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' A group takes the first AND/OR after it in the parent text, or failing that the nearest
        ''' one before it. A group not found in Expression gets NESSUNA.
        ''' </summary>
        Private Function GetCongiunzione(ByVal Exp As String) As BCondition.eCongiunzione
            ' Expression is already uppercase and Exp is a slice of it, so a match is found;
            ' IndexOf takes the first occurrence, so two identical groups both use the text around
            ' the first. For "(B=2 OR C=3)" in "A=1 AND (B=2 OR C=3)", Rem2 is ")" with no
            ' conjunction, and Rem1 "A=1 AND (" has a later AND than OR, giving AND.
            Dim Ind As Integer = Me.Expression.ToUpper.IndexOf(Exp)
            Dim Rem1 As String = ""
            Dim Rem2 As String = ""
            If Ind <> -1 Then
                Rem1 = Me.Expression.ToUpper.Substring(0, Ind)
                Rem2 = Me.Expression.ToUpper.Substring(Ind + Exp.Length)
                Dim Cong As String = ""
                If GetNextIndexCondition(Rem2, Cong) <> -1 Then Return If(Cong = " AND ", BCondition.eCongiunzione.And, BCondition.eCongiunzione.Or)
                If Rem1.LastIndexOf(" AND ") > Rem1.LastIndexOf(" OR ") Then Return BCondition.eCongiunzione.And
                ' When neither conjunction is present, both LastIndexOf calls give -1, the
                ' comparison above fails, and NESSUNA follows.
                If Rem1.IndexOf(" OR ") <> -1 Then Return BCondition.eCongiunzione.Or
                Return BCondition.eCongiunzione.NESSUNA
            Else
                Return BCondition.eCongiunzione.NESSUNA
            End If
        End Function

    End Class
End Namespace
