' Minimal shared contract: an integer ID, a description and a read-only IsNothing flag.
Namespace BInterface
    Public Interface IBClassBase
        Property ID As Integer
        Property Descrizione As String
        ReadOnly Property IsNothing As Boolean
    End Interface
End Namespace
