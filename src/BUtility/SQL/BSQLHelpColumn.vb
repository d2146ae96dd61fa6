' Turns rows shaped like sp_help's column result set, plus an optional identity row, into a column
' description that can rebuild its SQL type text. The constructor maps the column row first and
' marks the object empty if that fails; only a mapped column goes on to read the identity row.
' GetFullType then builds the declared type from Type, Length, Prec and Scale, optionally in the
' form used for a SQL parameter.
Imports EllaNix.BBaseClass
Imports EllaNix.BGlobal

Namespace BUtility.SQL

    Public Class BSQLHelpColumn
        Inherits BBaseObject

        ''' <summary>
        ''' A Nothing drIdentity leaves Identity False, Seed and Increment at zero and
        ''' Not_For_Replication False.
        ''' </summary>
        Sub New(dr As System.Data.DataRow, drIdentity As System.Data.DataRow)
            MyBase.New("")
            m_IsNothing = Not MappingData(dr)
            If Not m_IsNothing Then
                'Sempre presente solo singola colonna Identity. La tabella ne può avere al max 1 a testa
                Call MappingDataIdentity(drIdentity)
            End If
        End Sub

        Public Property Column_Name As String
        Public Property Type As String
        Public Property Computed As Boolean ' Determina se è un campo calcolato!!!
        Public Property Length As Double
        Public Property Prec As Integer
        Public Property Scale As Integer
        Public Property Nullable As Boolean
        Public Property TrimTrailingBlanks As String
        Public Property FixedLenNullInSource As String
        Public Property Collation As String
        'SQL
        Public Property Identity As Boolean
        Public Property Seed As Integer
        Public Property Increment As Integer
        Public Property Not_For_Replication As Boolean

        ''' <summary>
        ''' Any failure while reading, such as a column name missing from the row, is caught and
        ''' reported as False; fields read before the failure keep their values.
        ''' </summary>
        Public Overrides Function MappingData(dr As System.Data.DataRow) As Boolean
            Dim esito As Boolean
            Try
                Me.Column_Name = dr("Column_Name") & ""
                Me.Type = dr("Type") & ""
                ' Computed and Nullable arrive as text; GetBool reads only a case-insensitive YES
                ' as True.
                Me.Computed = Me.GetBool(dr("Computed") & "")
                Me.Length = PrendiNumero(dr("Length") & "")
                Me.Prec = CInt(PrendiNumero(dr("Prec") & ""))
                Me.Scale = CInt(PrendiNumero(dr("Scale") & ""))
                Me.Nullable = Me.GetBool(dr("Nullable") & "")
                Me.TrimTrailingBlanks = dr("TrimTrailingBlanks") & ""
                Me.FixedLenNullInSource = dr("FixedLenNullInSource") & ""
                Me.Collation = dr("Collation") & ""

                esito = True
            Catch ex As Exception
                esito = False
            End Try
            Return esito
        End Function
        ''' <summary>
        ''' A Nothing row clears all four identity fields; a real row sets Identity to True and
        ''' reads Seed, Increment and the Not For Replication value, and a failed conversion makes
        ''' the result False.
        ''' </summary>
        Public Function MappingDataIdentity(dr As System.Data.DataRow) As Boolean
            Dim esito As Boolean
            Try
                If dr Is Nothing Then 'Se è Nothing non ce ne sono
                    Me.Identity = False
                    Me.Seed = 0
                    Me.Increment = 0
                    Me.Not_For_Replication = False
                Else
                    Me.Identity = True
                    Me.Seed = CInt(PrendiNumero(dr("Seed") & ""))
                    Me.Increment = CInt(PrendiNumero(dr("Increment") & ""))
                    Me.Not_For_Replication = CType(dr("Not For Replication"), Boolean)
                End If
                esito = True
            Catch ex As Exception
                esito = False
            End Try
            Return esito
        End Function
        Public Function GetFullType(Optional ForSqlParameter As Boolean = False) As String
            Dim FullType As String

            ' The match uses the upper-cased type, but the output keeps Type's own casing unless
            ' ForSqlParameter swaps the name.
            Select Case Me.Type.ToUpper
                Case "NVARCHAR", "NCHAR"
                    ' A Length of -1 stands for MAX, so nvarchar with -1 gives nvarchar(MAX).
                    If Length = -1 Then 'MAX
                        If ForSqlParameter Then
                            FullType = "NVARCHAR(MAX)"
                        Else
                            FullType = Me.Type & "(" & "MAX" & ")"
                        End If
                    Else
                        ' Length counts bytes and each N-character takes two, so Length 100 gives
                        ' NVARCHAR(50); with ForSqlParameter an NCHAR is also written as NVARCHAR.
                        If ForSqlParameter Then
                            FullType = "NVARCHAR" & "(" & CStr(Me.Length / 2) & ")"
                        Else
                            FullType = Me.Type & "(" & CStr(Me.Length / 2) & ")"
                        End If
                    End If
                Case "TIME"
                    ' sp_help's Length is the storage in bytes; the precision is in Scale.
                    FullType = Me.Type & "(" & CStr(Me.Scale) & ")"
                Case "VARCHAR", "CHAR", "BINARY", "VARBINARY"
                    If Length = -1 Then 'MAX
                        ' Only CHAR is renamed for parameters, to VARCHAR; VARCHAR, BINARY and
                        ' VARBINARY keep their name and use Length unchanged, e.g. varbinary with
                        ' Length 16 gives varbinary(16).
                        If ForSqlParameter And Me.Type.ToUpper = "CHAR" Then
                            FullType = "VARCHAR" & "(" & "MAX" & ")"
                        Else
                            FullType = Me.Type & "(" & "MAX" & ")"
                        End If
                    Else
                        If ForSqlParameter And Me.Type.ToUpper = "CHAR" Then
                            FullType = "VARCHAR" & "(" & CStr(Me.Length) & ")"
                        Else
                            FullType = Me.Type & "(" & CStr(Me.Length) & ")"
                        End If
                    End If
                Case "DECIMAL", "NUMERIC"
                    ' Precision then scale, e.g. Prec 18 and Scale 2 give DECIMAL(18,2) when Type
                    ' is DECIMAL.
                    FullType = Me.Type & "(" & CStr(Me.Prec) & "," & CStr(Me.Scale) & ")"
                Case Else
                    ' Any other type, such as INT or DATETIME, is returned bare with no size.
                    FullType = Me.Type
            End Select
            Return FullType
        End Function
        Private Function GetBool(ByVal b As String) As Boolean
            Dim esito As Boolean
            ' Nothing, an empty string and any text other than YES all give False.
            If (b Is Nothing OrElse b.ToString().ToUpper() <> "YES") Then
                esito = False
            Else
                esito = True
            End If
            Return esito
        End Function
    End Class

End Namespace
