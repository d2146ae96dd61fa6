Namespace BEnumerations
Public Module BEnumerations
#Region "Enum"
    ''' <summary>
    ''' Values rise with severity; keep this order if severities are compared numerically.
    ''' </summary>
    Public Enum eSeverity As Byte
        INFORMATION = 0
        WARNING = 1
        [ERROR] = 2
        DEBUG = 3
    End Enum
#Region "Enum DataBase"
    Public Enum eTipoDatoCodificaTracciato
        TESTO
        NUMERICO
        [DATA]
    End Enum
    ''' <summary>
    ''' Enumeration che identifica la configurazione impostata nel file Web o App Configu
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum eDataProvider As Byte
        ''' <summary>
        ''' OLEDB_PROVIDER is 0, so an unset eDataProvider field reads as OLEDB_PROVIDER.
        ''' </summary>
        OLEDB_PROVIDER
        SQL_OLEDB_PROVIDER
        ODBC_PROVIDER
        ORACLE_PROVIDER
    End Enum
    '''<summary>Enum che Identifica i formati dei campi all'interno dei tracciati per il Transito dati.</summary>
    Public Enum eFormatoCampoCodificaTracciato
        SPAZI_FINALI = 0
        SPAZI_INIZIALI = 1
        ZERI_INIZIALI = 2
        ZERI_INIZIALI_VIRGOLA_VIRTUALE = 3
        FORMATO_DATA_ORA = 4
    End Enum
#End Region
#Region "Utility"
    ''' <summary>
    ''' Follows the usual compare convention: 0 equal, 1 when X is greater, -1 when X is
    ''' smaller.
    ''' </summary>
    Public Enum eComparer
        UGUALI = 0
        X_MAGGIORE = 1
        X_MINORE = -1
    End Enum
    ''' <summary>
    '''   Mesi dell'anno
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum eMesi As Byte
        ''' <summary>
        ''' Starts at 1, so a value casts directly to and from Date.Month.
        ''' </summary>
        GENNAIO = 1
        FEBBRAIO = 2
        MARZO = 3
        APRILE = 4
        MAGGIO = 5
        GIUGNO = 6
        LUGLIO = 7
        AGOSTO = 8
        SETTEMBRE = 9
        OTTOBRE = 10
        NOVEMBRE = 11
        DICEMBRE = 12
    End Enum
#End Region
#End Region
End Module
End Namespace
