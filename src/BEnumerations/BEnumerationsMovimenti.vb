' Declares enumerations for connection kind, view or edit mode, cost kind, movement kind, and
' three load or save operations whose Description attributes give each member its display text.
Namespace BEnumerations
    Public Enum eTipoConnection
        CLI
        CON
    End Enum
    Public Enum eMode
        View
        Edit
    End Enum
    Public Enum eTipoCostoRic
        Contanti
        Ricavo
        Impegnato
    End Enum
    Public Enum eTipoMovimentazione
        Acquisto
        Vendita
        Carico
        Scarico
    End Enum
    Public Enum eDetOmagMov
        <ComponentModel.Description("Carica Omag/Omissioni")> CaricaOmagOmissioni
        <ComponentModel.Description("Salva Omag/Omissioni")> SalvaOmagOmissioni
        <ComponentModel.Description("Salva Carichi/Scarichi")> SalvaCaricoScarico           'v1.0.0
    End Enum
End Namespace
