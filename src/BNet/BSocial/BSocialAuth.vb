Imports System.Web
Imports Newtonsoft.Json

Namespace BNet.BSocial

    ''' <summary>
    ''' Facebook client on top of BBaseSocialAuth. GetToken stores the token in Me.Token and GetUser
    ''' stores the profile in Me.User. LogOut reads both, so the calls must run in the order
    ''' GetUrlAuthentication, GetToken, GetUser, LogOut.
    ''' </summary>
    <Serializable()> Public Class BFacebookSocialAuth
        Inherits BBaseSocialAuth

        Public Sub New(ByVal IDClient As String, ByVal ClientSercret As String, ByVal CallbackUrl As String)
            MyBase.New(IDClient, ClientSercret, CallbackUrl)
        End Sub

        ''' <summary>
        ''' Only the callback is URL-encoded, so a "?" in it becomes "%3f" and stays inside
        ''' redirect_uri. The client id and scope are inserted as given, and the default empty scope
        ''' yields a bare "scope=".
        ''' </summary>
        Public Overrides Function GetUrlAuthentication(Optional ByVal scope As String = "") As String
            Dim url_facebook As String = "https://www.facebook.com/v5.0/dialog/oauth"
            ' A fresh state from the base class goes into the URL, and the provider sends it back
            ' to the callback together with the code.
            Dim state As String = Me.NuovoState()

            Return String.Format("{0}?client_id={1}&state={2}&redirect_uri={3}&scope={4}", url_facebook, Me.IDClient, state, HttpUtility.UrlEncode(Me.CallbackUrl), scope)
        End Function

        Public Overrides Function GetToken(ByVal code As String) As BSocialToken
            Dim url_token As String = "https://graph.facebook.com/v5.0/oauth/access_token"

            ' In Visual Basic a Nothing string also equals "", so a missing code returns Nothing
            ' without any request.
            If code = "" Then
                Return Nothing
            Else
                ' Each value is URL-encoded into a form body. redirect_uri must match the one sent
                ' in the authorization URL. No grant_type is sent here, unlike the Google client.
                Dim post = "code=" & HttpUtility.UrlEncode(code) & "&" & _
                           "client_id=" & HttpUtility.UrlEncode(Me.IDClient) & "&" & _
                           "client_secret=" & HttpUtility.UrlEncode(Me.SecretClient) & "&" & _
                           "redirect_uri=" & HttpUtility.UrlEncode(Me.CallbackUrl)

                Dim data As String = BHttp.Post(url_token, post)

                ' Json.NET matches keys to BSocialToken's property names. Absent keys keep their
                ' defaults (Nothing, or 0 for expires_in), and keys with no matching property are
                ' dropped.
                Me.Token = JsonConvert.DeserializeObject(Of BSocialToken)(data)

                Return Me.Token
            End If

        End Function


        Public Overrides Function GetUser(ByVal token As String) As BSocialUser
            ' The token is appended without encoding. Of the requested fields, only id, name,
            ' email and picture match BSocialUser properties, so first_name, last_name and the
            ' rest are discarded when deserialized.
            Dim url_userinfo = "https://graph.facebook.com/me?" & _
                               "access_token=" & token & "&" & _
                               "fields=id,first_name,last_name,middle_name,name,name_format,picture,short_name,email"


            Dim data As String = BHttp.BGet(url_userinfo)
            ' Keeping the profile in Me.User is what gives LogOut the id it puts in the
            ' permissions URL.
            Me.User = JsonConvert.DeserializeObject(Of BSocialUser)(data)

            Return Me.User

        End Function


        ''' <summary>
        ''' Returns False instead of throwing. If GetToken or GetUser has not run, Me.Token or
        ''' Me.User is Nothing, and the resulting exception is caught here.
        ''' </summary>
        Public Overrides Function LogOut(ByVal token As String) As Boolean

            Try
                Dim url_logout As String = "https://graph.facebook.com/v5.0/" & Me.User.id & "/permissions?" & _
                    "access_token=" & Me.Token.access_token

                ' A Nothing Result counts as failure. Any other result gives True, whatever the
                ' server answered.
                If BHttp.BDelete(url_logout).Result Is Nothing Then Return False
                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Google client with the same call order as the Facebook one. It differs in its default scope,
    ''' its grant_type on the token request, and a LogOut that revokes the token it is given.
    ''' </summary>
    <Serializable()> Public Class BGoogleSocialAuth
        Inherits BBaseSocialAuth

        Public Sub New(ByVal IDClient As String, ByVal ClientSercret As String, ByVal CallbackUrl As String)
            MyBase.New(IDClient, ClientSercret, CallbackUrl)
        End Sub

        Public Overrides Function GetUrlAuthentication(Optional ByVal scope As String = "") As String
            Dim url_google As String = "https://accounts.google.com/o/oauth2/v2/auth"
            ' The default scope is already percent-encoded. A caller's scope replaces it verbatim,
            ' so spaces in it must be encoded by the caller, for example "openid%20email".
            Dim scope_google As String = "openid%20profile%20email"
            Dim state As String = Me.NuovoState()
            Dim response_type As String = "code"
            ' include_granted_scopes=true asks Google to add scopes the user granted before to the
            ' new grant, and response_type=code selects the authorization-code flow.
            Dim include_granted_scopes As String = "true"

            If scope <> "" Then
                scope_google = scope
            End If

            Return String.Format("{0}?scope={1}&include_granted_scopes={2}&state={3}&redirect_uri={4}&response_type={5}&client_id={6}", _
                                 url_google, scope_google, include_granted_scopes, state, HttpUtility.UrlEncode(Me.CallbackUrl), response_type, Me.IDClient)
        End Function

        Public Overrides Function GetToken(ByVal code As String) As BSocialToken
            Dim url_token As String = "https://accounts.google.com/o/oauth2/token"

            If code = "" Then
                Return Nothing
            Else
                ' grant_type=authorization_code tells the token endpoint that a code is being
                ' exchanged, as the OAuth 2.0 code flow requires.
                Dim post = "code=" & HttpUtility.UrlEncode(code) & "&" & _
                           "client_id=" & HttpUtility.UrlEncode(Me.IDClient) & "&" & _
                           "client_secret=" & HttpUtility.UrlEncode(Me.SecretClient) & "&" & _
                           "redirect_uri=" & HttpUtility.UrlEncode(Me.CallbackUrl) & "&" & _
                           "grant_type=authorization_code"

                Dim data As String = BHttp.Post(url_token, post)

                Me.Token = JsonConvert.DeserializeObject(Of BSocialToken)(data)

                Return Me.Token
            End If

        End Function

        Public Overrides Function GetUser(ByVal token As String) As BSocialUser

            ' The userinfo endpoint takes the access token as a query parameter, appended here
            ' unencoded.
            Dim url_userinfo = "https://www.googleapis.com/oauth2/v2/userinfo?" & _
                               "access_token=" & token

            Dim data As String = BHttp.BGet(url_userinfo)

            Me.User = JsonConvert.DeserializeObject(Of BSocialUser)(data)

            ' Debug.Print is conditional on the DEBUG symbol, so release builds drop this line
            ' entirely.
            Debug.Print(Me.User.name)

            Return Me.User

        End Function


        ''' <summary>
        ''' Posts the token argument to the revoke endpoint rather than using Me.Token, so it does
        ''' not depend on GetToken or GetUser. True means only that Post did not throw.
        ''' </summary>
        Public Overrides Function LogOut(ByVal token As String) As Boolean

            Try
                Dim url_logout As String = "https://accounts.google.com/o/oauth2/revoke"

                Dim post = "token=" & HttpUtility.UrlEncode(token)

                BHttp.Post(url_logout, post)

                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Instagram client built like the Facebook one: the scope is inserted raw, the token request
    ''' has no grant_type, and LogOut relies on Me.User and Me.Token set by earlier calls.
    ''' </summary>
    <Serializable()> Public Class BInstagramSocialAuth
        Inherits BBaseSocialAuth

        Public Sub New(ByVal IDClient As String, ByVal ClientSercret As String, ByVal CallbackUrl As String)
            MyBase.New(IDClient, ClientSercret, CallbackUrl)
        End Sub

        Public Overrides Function GetUrlAuthentication(Optional ByVal scope As String = "") As String
            Dim url_instagram As String = "https://api.instagram.com/oauth/authorize/"

            Dim state As String = Me.NuovoState()

            Return String.Format("{0}?client_id={1}&state={2}&redirect_uri={3}&scope={4}", url_instagram, Me.IDClient, state, HttpUtility.UrlEncode(Me.CallbackUrl), scope)
        End Function

        Public Overrides Function GetToken(ByVal code As String) As BSocialToken
            Dim url_token As String = "https://api.instagram.com/oauth/access_token"

            If code = "" Then
                Return Nothing
            Else
                Dim post = "code=" & HttpUtility.UrlEncode(code) & "&" & _
                           "client_id=" & HttpUtility.UrlEncode(Me.IDClient) & "&" & _
                           "client_secret=" & HttpUtility.UrlEncode(Me.SecretClient) & "&" & _
                           "redirect_uri=" & HttpUtility.UrlEncode(Me.CallbackUrl)

                Dim data As String = BHttp.Post(url_token, post)

                Me.Token = JsonConvert.DeserializeObject(Of BSocialToken)(data)

                Return Me.Token
            End If

        End Function

        Public Overrides Function GetUser(ByVal token As String) As BSocialUser

            ' The same field list as Facebook is requested, and only keys matching BSocialUser
            ' properties survive deserialization.
            Dim url_userinfo = "https://graph.instagram.com/me?" & _
                              "access_token=" & token & "&" & _
                              "fields=id,first_name,last_name,middle_name,name,name_format,picture,short_name,email"

            Dim data As String = BHttp.BGet(url_userinfo)
            Me.User = JsonConvert.DeserializeObject(Of BSocialUser)(data)

            Return Me.User

        End Function

        Public Overrides Function LogOut(ByVal token As String) As Boolean

            Try
                ' Me.User.id and Me.Token.access_token must both be set, or the exception falls to
                ' the catch and False is returned.
                Dim url_logout As String = "https://graph.instagram.com/v5.0/" & Me.User.id & "/permissions?" & _
                    "access_token=" & Me.Token.access_token

                If BHttp.BDelete(url_logout).Result Is Nothing Then Return False
                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Lowercase names with underscores mirror the JSON keys of an OAuth 2.0 token response, so
    ''' Json.NET fills them without attributes. expires_in holds seconds, and id_token stays Nothing
    ''' unless the provider returns one.
    ''' </summary>
    <Serializable()> Public Class BSocialToken

        Private _access_token As String
        Public Property access_token() As String
            Get
                Return _access_token
            End Get
            Set(ByVal Value As String)
                _access_token = Value
            End Set
        End Property

        Private _token_type As String
        Public Property token_type() As String
            Get
                Return _token_type
            End Get
            Set(ByVal Value As String)
                _token_type = Value
            End Set
        End Property

        Private _expires_in As Integer
        Public Property expires_in() As Integer
            Get
                Return _expires_in
            End Get
            Set(ByVal Value As Integer)
                _expires_in = Value
            End Set
        End Property

        Private _id_token As String
        Public Property id_token() As String
            Get
                Return _id_token
            End Get
            Set(ByVal Value As String)
                _id_token = Value
            End Set
        End Property

        Private _refresh_token As String
        Public Property refresh_token() As String
            Get
                Return _refresh_token
            End Get
            Set(ByVal Value As String)
                _refresh_token = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Holds the one profile shape shared by all three providers. Any response key other than id,
    ''' name, given_name, email or picture is dropped.
    ''' </summary>
    <Serializable()> Public Class BSocialUser

        Private _id As String
        Public Property id() As String
            Get
                Return _id
            End Get
            Set(ByVal Value As String)
                _id = Value
            End Set
        End Property

        Private _name As String
        Public Property name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property

        Private _given_name As String
        Public Property given_name() As String
            Get
                Return _given_name
            End Get
            Set(ByVal Value As String)
                _given_name = Value
            End Set
        End Property

        Private _email As String
        Public Property email() As String
            Get
                Return _email
            End Get
            Set(ByVal Value As String)
                _email = Value
            End Set
        End Property

        ''' <summary>
        ''' picture expects a nested object whose data member holds the image details, as in
        ''' {"data":{"url":...}}.
        ''' </summary>
        Private _picture As PictureFacebook
        Public Property picture() As PictureFacebook
            Get
                Return _picture
            End Get
            Set(ByVal Value As PictureFacebook)
                _picture = Value
            End Set
        End Property

    End Class

    <Serializable()> Public Class PictureFacebook
        Private _data As PictureDataFacebook
        Public Property data() As PictureDataFacebook
            Get
                Return _data
            End Get
            Set(ByVal Value As PictureDataFacebook)
                _data = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' height and width are Strings, and Json.NET turns a numeric JSON value such as 50 into "50"
    ''' when filling them.
    ''' </summary>
    <Serializable()> Public Class PictureDataFacebook
        Private _height As String
        Public Property height() As String
            Get
                Return _height
            End Get
            Set(ByVal Value As String)
                _height = Value
            End Set
        End Property

        Private _is_silhouette As Boolean
        Public Property is_silhouette() As Boolean
            Get
                Return _is_silhouette
            End Get
            Set(ByVal Value As Boolean)
                _is_silhouette = Value
            End Set
        End Property

        Private _url As String
        Public Property url() As String
            Get
                Return _url
            End Get
            Set(ByVal Value As String)
                _url = Value
            End Set
        End Property

        Private _width As String
        Public Property width() As String
            Get
                Return _width
            End Get
            Set(ByVal Value As String)
                _width = Value
            End Set
        End Property

    End Class

End Namespace
