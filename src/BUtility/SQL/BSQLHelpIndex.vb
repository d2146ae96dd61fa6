' Maps one index row, taking its name, description and key list as plain text.
Imports EllaNix.BBaseClass

Namespace BUtility.SQL

    Public Class BSQLHelpIndex
        Inherits BBaseObject
        Sub New(dr As System.Data.DataRow)
            MyBase.New("")
            m_IsNothing = Not MappingData(dr)
        End Sub
        Public Property Name As String
        Public Property keys As String
        ''' <summary>
        ''' This has no error handling, so a missing column throws out of the constructor; otherwise
        ''' it returns True and the object is never marked empty.
        ''' </summary>
        Public Overrides Function MappingData(dr As System.Data.DataRow) As Boolean
            Me.Name = dr("index_Name") & ""
            Me.Descrizione = dr("index_description") & ""
            Me.keys = dr("index_keys") & ""
            Return True
        End Function
    End Class


End Namespace
