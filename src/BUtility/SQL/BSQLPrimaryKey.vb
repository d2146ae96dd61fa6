' Maps one constraint row to text fields and splits its comma-separated key list into key entries.
' The constructor creates Keys, maps the row, and then fills Keys from constraint_keys.
Imports EllaNix.BBaseClass

Namespace BUtility.SQL

    Public Class BSQLPrimaryKey
        Inherits BBaseObject

        Sub New(dr As System.Data.DataRow)
            MyBase.New("")
            Me.Keys = New List(Of tCampiChiave)
            m_IsNothing = Not MappingData(dr)
            'Load Keys
            Call LoadKeys()
        End Sub

        Public Property constraint_type As String
        Public Property constraint_name As String
        Public Property constraint_keys As String
        Public Property delete_action As String
        Public Property status_enabled As String
        Public Property status_for_replication As String

        ''' <summary>
        ''' Holds one key column; LoadKeys fills only Nome, so Tipo stays Nothing.
        ''' </summary>
        Public Structure tCampiChiave
            Public Nome As String
            Public Tipo As String
        End Structure
        Public Property Keys As IList(Of tCampiChiave)

        Public Overrides Function MappingData(dr As System.Data.DataRow) As Boolean
            Me.constraint_name = dr("constraint_name") & ""
            Me.constraint_type = dr("constraint_type") & ""
            Me.constraint_keys = dr("constraint_keys") & ""
            Me.delete_action = dr("delete_action") & ""
            Me.status_enabled = dr("status_enabled") & ""
            Me.status_for_replication = dr("status_for_replication") & ""
            Return True
        End Function
        ''' <summary>
        ''' Rebuilds Keys from constraint_keys: it recreates the list if Keys was set to Nothing and
        ''' clears it so repeated calls add no duplicates. It then adds one trimmed name per
        ''' comma-separated part, so "ID, Codice" gives ID and Codice.
        ''' </summary>
        Private Function LoadKeys() As Boolean
            Dim esito As Boolean
            Dim chiavi() As String = Nothing
            Dim i As Integer

            Try
                If Me.Keys Is Nothing Then
                    Me.Keys = New List(Of tCampiChiave)
                End If


                ' An empty constraint_keys still splits into one empty part, giving a single key
                ' with an empty name.
                chiavi = Me.constraint_keys.Split(",")
                Me.Keys.Clear()
                For i = 0 To chiavi.Length - 1
                    Dim Chiave As New tCampiChiave
                    Chiave.Nome = chiavi(i).ToString.Trim()
                    Me.Keys.Add(Chiave)
                Next

                esito = True
            Catch ex As Exception
                ' Any error while splitting or adding is caught and reported as False; the
                ' constructor does not check this result.
                esito = False
            End Try
            Return esito

        End Function
    End Class


End Namespace
