Namespace BNet.BSocial
''' <summary>
''' Classe base per l'accesso ai servizi di SocialNetwork (Facebook,LinkedIn,Google,Twitter,..)
''' </summary>
''' <remarks></remarks>
<Serializable()> Public MustInherit Class BBaseSocialAuth
    '
    Public Property IDClient As String
    ''' <summary>
    ''' Subclasses send the user to the GetUrlAuthentication address, exchange the returned code
    ''' through GetToken, then read the user with GetUser. Serializable covers every field, so a
    ''' serialized instance carries SecretClient and any Token along with the rest.
    ''' </summary>
    Public Property SecretClient As String
    Public Property CallbackUrl As String
    ''' <summary>
    ''' The base never assigns Token or User, so they stay Nothing until a subclass does.
    ''' </summary>
    Public Property Token As BSocialToken
    Public Property User As BSocialUser
    ''' <summary>
    ''' The unguessable state sent by the last GetUrlAuthentication: the caller checks that the
    ''' callback brings back this same value before it passes the code to GetToken.
    ''' </summary>
    Public Property State As String
    '
    Public Sub New(ByVal IDClient As String, ByVal ClientSercret As String, ByVal CallbackUrl As String)
        ' Values are stored as given, with no validation.
        Me.IDClient = IDClient
        Me.SecretClient = ClientSercret
        Me.CallbackUrl = CallbackUrl
    End Sub
    ''' <summary>
    ''' Otteniamo l'url per il login.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Function GetUrlAuthentication(Optional ByVal scope As String = "") As String
    ''' <summary>
    ''' A new state for one login, kept in State.
    ''' </summary>
    Protected Function NuovoState() As String
        Me.State = Guid.NewGuid().ToString("N")
        Return Me.State
    End Function
    ''' <summary>
    ''' Richiediamo il token dato il code ottenuto in autenticazione
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetToken(ByVal code As String) As BSocialToken
    ''' <summary>
    ''' Prendiamo le informazioni dell'utente.
    ''' </summary>
    ''' <param name="token"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetUser(ByVal token As String) As BSocialUser
    ''' <summary>
    ''' Per uscire dalla sessione attiva
    ''' </summary>
    ''' <param name="token"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function LogOut(ByVal token As String) As Boolean

End Class
End Namespace
