' Contract for a logged-in user, adding account data to the IBClassBase members. CheckLogin
' returns an outcome code for a chosen authentication type, and there are hooks for
' password-change checks and for entry and exit records.
Namespace BInterface
    Public Interface IBUtenteEntrato
        Inherits IBClassBase
#Region "Enums"
        ''' <summary>
        ''' Authentication kinds passed to CheckLogin; with no explicit values, WINDOWS is 0 and
        ''' NONE is 1.
        ''' </summary>
        Enum eAuthType As Byte
            [WINDOWS]
            [NONE]
        End Enum
        ''' <summary>
        ''' Outcome codes returned by CheckLogin, with bOk as the only success value.
        ''' </summary>
        Enum eEsitoLogin
            bOk
            bLoginFallito
            bPwdScaduta
            bNonAttivo
            bOtherBefore
        End Enum
#End Region
#Region "Properties"
        ReadOnly Property IDAccesso As Integer
        Property Username As String
        Property Password As String
        Property Attivo As Boolean
        Property IDSistema As Integer
        Property IDProfilo As Integer
        Property IDPolicyPwd As Integer
        Property DataCreazione As Nullable(Of Date)
        Property DataScadenza As Nullable(Of Date)
        Property DataUltimoCambioPwd As Nullable(Of Date)
        Property Developer As Boolean
        ''' <summary>
        ''' Links to another user of the same contract.
        ''' </summary>
        Property UtentePadre As IBUtenteEntrato
        Property Dominio As String
#End Region

#Region "Functions"
        Function OtherCheckBefore() As Boolean
        Function CheckLogin(ByVal username As String, ByVal password As String, ByVal tipoLogin As eAuthType) As eEsitoLogin
        Function CheckChangePwd() As Boolean
        Function WriteEntry() As Boolean
        Function WriteExit() As Boolean
#End Region
    End Interface
End Namespace
