' Declares five exception types derived from SystemException, each with only a parameterless
' constructor and a Message override that returns a fixed Italian text. Because the message never
' varies, callers tell these errors apart by their type, and these constructors cannot attach any
' inner exception or extra detail.
Namespace BExceptions
    Public Class BErrorSettingDB
        Inherits SystemException
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The override supplies the only text that Message can return, whatever the base class
        ''' holds.
        ''' </summary>
        Public Overrides ReadOnly Property Message As String
            Get
                Return "Oggetto ClsMBSettingDatabase non inizializzato!!"
            End Get
        End Property
    End Class
    Public Class BErrorProviderDB
        Inherits SystemException
        Public Sub New()
        End Sub
        Public Overrides ReadOnly Property Message As String
            Get
                Return "Oggetto Connection diverso da Provider!!"
            End Get
        End Property
    End Class

    Public Class BErrorReadOnlyDataTable
        Inherits SystemException
        Public Sub New()
        End Sub
        Public Overrides ReadOnly Property Message As String
            Get
                Return "L'oggetto MBDataTable è di sola lettura!!"
            End Get
        End Property
    End Class
    Public Class BErrorPrimaryKeyDuplicate
        Inherits SystemException
        Public Sub New()
        End Sub
        Public Overrides ReadOnly Property Message As String
            Get
                Return "Chiave duplicata!!"
            End Get
        End Property
    End Class
    Public Class BErrorRelationRow
        Inherits SystemException
        Public Sub New()
        End Sub
        Public Overrides ReadOnly Property Message As String
            Get
                Return "Tentativo di rimozione di un campo relazionato!!"
            End Get
        End Property
    End Class


End Namespace
