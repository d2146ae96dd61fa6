' Pairs a source column name with a destination column name; the parameterless constructor sets
' both to empty strings.
Namespace BData
<Serializable()> Public Class BColumnBind
    Public Sub New()
        ColumnSource = ""
        ColumnDestination = ""
    End Sub
    Public Sub New(ColSource As String, ColDestination As String)
        ColumnSource = ColSource
        ColumnDestination = ColDestination
    End Sub
    Public Property ColumnSource As String
    Public Property ColumnDestination As String


End Class
End Namespace
