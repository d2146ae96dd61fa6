' Holds plain data carriers and one database settings object, all marked Serializable. BItem
' parses a "code~description" string, BItemField pairs a code and a value with a SQL type,
' BItemMenu nests menu entries through its Childs list, and BParameter names a value with a
' DbType. BSettingDatabase keeps the delimiters, LIKE wildcards, boolean texts and date and time
' formats used when writing SQL, plus the connection fields. Setting the server, database or user
' rebuilds ConnectionString through SetConnectionString, so the string follows the latest of those
' three values.
Imports EllaNix.BEnumerations

Namespace BData

    <Serializable()>
    Public Class BItem
        ''' <summary>
        ''' Both fields start as empty strings rather than Nothing, so callers can compare them with
        ''' "" without a null check.
        ''' </summary>
        Public Sub New()
            Me.Codice = ""
            Me.Descrizione = ""
        End Sub
        ''' <summary>
        ''' Splits on "~": the first part becomes Codice and the second Descrizione, and any further
        ''' parts are dropped. For example "A01~Bolt" gives Codice "A01" and Descrizione "Bolt",
        ''' while "A01" with no separator gives two empty strings. A Nothing item throws when Split
        ''' is called on it.
        ''' </summary>
        Public Sub New(ByVal item As String)
            Dim s() As String = item.Split("~")
            If s.Length > 1 Then
                Me.Codice = s(0)
                Me.Descrizione = s(1)
            Else
                Me.Codice = ""
                Me.Descrizione = ""
            End If
        End Sub
        Public Property Codice As String
        Public Property Descrizione As String
    End Class
    <Serializable()>
    Public Class BItemField
        ''' <summary>
        ''' Every constructor funnels into _New, so the defaults live in one place: Descrizione
        ''' falls back to Codice, Tipo falls back to VarChar, and Tag always starts as Nothing.
        ''' </summary>
        Public Sub New()
            Me._New("", Nothing, "", Data.SqlDbType.VarChar)
        End Sub
        Public Sub New(ByVal Codice As String, ByVal Valore As Object)
            Me._New(Codice, Valore, Codice, Data.SqlDbType.VarChar)
        End Sub
        Public Sub New(ByVal Codice As String, ByVal Valore As Object, ByVal Tipo As Data.SqlDbType)
            Me._New(Codice, Valore, Codice, Tipo)
        End Sub
        ''' <summary>
        ''' With a third argument, a String picks this Descrizione overload and an SqlDbType value
        ''' picks the Tipo overload above.
        ''' </summary>
        Public Sub New(ByVal Codice As String, ByVal Valore As Object, ByVal Descrizione As String)
            Me._New(Codice, Valore, Descrizione, Data.SqlDbType.VarChar)
        End Sub
        Public Sub New(ByVal Codice As String, ByVal Valore As Object, ByVal Descrizione As String, ByVal Tipo As Data.SqlDbType)
            Me._New(Codice, Valore, Descrizione, Tipo)
        End Sub
        Private Sub _New(ByVal Codice As String, ByVal Valore As Object, ByVal Descrizione As String, ByVal Tipo As Data.SqlDbType)
            Me.Codice = Codice
            Me.Valore = Valore
            Me.Descrizione = Descrizione
            Me.Tipo = Tipo
            Me.Tag = Nothing
        End Sub
        Public Property Codice As String
        Public Property Descrizione As String
        Public Property Valore As Object
        Public Property Tipo As Data.SqlDbType
        ''' <summary>
        ''' Free slot for caller data; nothing in this class reads it.
        ''' </summary>
        Public Property Tag As Object
    End Class
    <Serializable()>
    Public Class BItemMenu
        ''' <summary>
        ''' Leaves every property unset, so Childs is Nothing until a list is assigned and HasChild
        ''' is not tied to it; code that walks the tree has to handle a Nothing Childs.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Property Key As String
        Public Property Text As String
        Public Property ToolTip As String
        Public Property Comando As String
        Public Property ImageUrl As String
        Public Property ImageByte As String
        Public Property HasChild As Boolean
        Public Property Childs As List(Of BItemMenu)
    End Class
    <Serializable()>
    Public Class BParameter
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Value is typed Object but these constructors accept only a String; this one leaves
        ''' DBType at the enum's default value.
        ''' </summary>
        Sub New(ByVal Name As String, ByVal Value As String)
            Me.Name = Name
            Me.Value = Value
        End Sub
        Sub New(ByVal Name As String, ByVal Value As String, ByVal DBType As DbType)
            Me.Name = Name
            Me.Value = Value
            Me.DBType = DBType
        End Sub

        Public Property Name As String
        Public Property Value As Object
        Public Property DBType As DbType
    End Class
    <Serializable()>
    Public Class BSettingDatabase
        ''' <summary>
        ''' These defaults apply to the parameterless constructor: OLE DB provider, a quote around
        ''' string values, "#" around date values, "%" and "_" as LIKE wildcards, and a month-first
        ''' date format.
        ''' </summary>
        Private m_Provider As eDataProvider = eDataProvider.OLEDB_PROVIDER
        Private m_NomeDatabase As String = "MSSQLSERVER"
        Private m_NomeServer As String = ""
        Private m_Utente As String = ""
        Private m_Password As String = ""
        Private m_CarattereConfrontoStringa As String = "'"
        Private m_CarattereConfrontoData As String = "#"
        Private m_CarattereLike As String = "%"
        Private m_CarattereLikeSingolo As String = "_"
        ''' <summary>
        ''' Public fields that are also exposed through C_TrueBool and C_FalseBool; they hold the
        ''' text used for True and False.
        ''' </summary>
        Public m_C_TrueBool As String = "True"
        Public m_C_FalseBool As String = "False"
        Private m_FormatoConfrontoData As String = "MM/dd/yyyy"
        Private m_FormatoConfrontoOra As String = "HH:mm"
        ''' <summary>
        ''' Stays Nothing until SetConnectionString runs or a value is assigned; of the
        ''' constructors, only the server, database, user and password one builds it.
        ''' </summary>
        Private m_ConnectionString As String
        Private m_Message As Boolean = False

        Public Sub New()
        End Sub
        Public Sub New(ByVal Database As String, ByVal Provider As eDataProvider)
            Me.m_NomeDatabase = Database
            Me.m_Provider = Provider
        End Sub
        ''' <summary>
        ''' Sets only the name, provider and three delimiters; the single-character wildcard and
        ''' both formats keep their field defaults.
        ''' </summary>
        Public Sub New(ByVal Database As String, ByVal Provider As eDataProvider, ByVal C_S As String, ByVal C_D As String, ByVal C_Like As String)
            Me.m_NomeDatabase = Database
            Me.m_Provider = Provider
            Me.m_CarattereConfrontoStringa = C_S
            Me.m_CarattereConfrontoData = C_D
            Me.m_CarattereLike = C_Like
        End Sub
        ''' <summary>
        ''' No property setter is called here, so the assignment order does not matter and
        ''' ConnectionString is not built.
        ''' </summary>
        Public Sub New(ByVal Database As String, ByVal Provider As eDataProvider, ByVal C_S As String, ByVal C_D As String, ByVal C_Like As String, ByVal C_LikeSing As String, ByVal F_Data As String, ByVal F_Ora As String)
            Me.m_CarattereConfrontoData = C_D
            Me.m_CarattereConfrontoStringa = C_S
            Me.m_CarattereLike = C_Like
            Me.m_CarattereLikeSingolo = C_LikeSing
            Me.m_FormatoConfrontoData = F_Data
            Me.m_FormatoConfrontoOra = F_Ora
            Me.m_NomeDatabase = Database
            Me.m_Provider = Provider
        End Sub
        ''' <summary>
        ''' Sets a fixed SQL OLE DB profile: a quote delimits both strings and dates, and "_" is the
        ''' single-character wildcard. SetConnectionString runs last, so all four connection fields
        ''' are already filled.
        ''' </summary>
        Public Sub New(ByVal NomeServer As String, ByVal NomeDB As String, ByVal Utente As String, ByVal Password As String)
            Me.m_Provider = eDataProvider.SQL_OLEDB_PROVIDER
            Me.m_CarattereConfrontoData = "'"
            Me.m_CarattereConfrontoStringa = "'"
            Me.m_CarattereLike = "%"
            Me.m_CarattereLikeSingolo = "_"
            Me.m_FormatoConfrontoData = "MM/dd/yyyy"
            Me.m_FormatoConfrontoOra = "HH.mm"
            Me.m_NomeDatabase = NomeDB
            Me.m_NomeServer = NomeServer
            Me.m_Utente = Utente
            Me.m_Password = Password
            ' The Integer literals are converted to strings, so the boolean texts become "0" and
            ' "1" instead of "False" and "True".
            Me.m_C_FalseBool = 0
            Me.m_C_TrueBool = 1
            SetConnectionString()
        End Sub
        ''' <summary>
        ''' Changing the provider leaves ConnectionString as it is; the provider is not part of that
        ''' string.
        ''' </summary>
        Public Property Provider() As eDataProvider
            Get
                Return m_Provider
            End Get
            Set(ByVal value As eDataProvider)
                m_Provider = value
            End Set
        End Property
        Public Property NomeDatabase() As String
            Get
                Return m_NomeDatabase
            End Get
            Set(ByVal value As String)
                m_NomeDatabase = value
                ' Rebuilds the connection string from the current server, database, user and
                ' password; the NomeServer and Utente setters do the same.
                SetConnectionString()
            End Set
        End Property
        Public Property NomeServer() As String
            Get
                Return m_NomeServer
            End Get
            Set(ByVal value As String)
                m_NomeServer = value
                SetConnectionString()
            End Set
        End Property
        Public Property Utente() As String
            Get
                Return m_Utente
            End Get
            Set(ByVal value As String)
                m_Utente = value
                SetConnectionString()
            End Set
        End Property
        Public Property Password() As String
            Get
                Return m_Password
            End Get
            Set(ByVal value As String)
                ' Unlike the database, server and user setters, this one does not rebuild
                ' ConnectionString; the new password appears there at the next SetConnectionString
                ' call or at the next rebuild by one of those setters.
                m_Password = value
            End Set
        End Property
        ''' <summary>
        ''' C_S and C_D are the characters that delimit string and date values; C_Like and
        ''' C_LikeSing are the multi-character and single-character LIKE wildcards.
        ''' </summary>
        Public Property C_S() As String
            Get
                Return m_CarattereConfrontoStringa
            End Get
            Set(ByVal value As String)
                m_CarattereConfrontoStringa = value
            End Set
        End Property
        Public Property C_D() As String
            Get
                Return m_CarattereConfrontoData
            End Get
            Set(ByVal value As String)
                m_CarattereConfrontoData = value
            End Set
        End Property
        Public Property C_Like() As String
            Get
                Return m_CarattereLike
            End Get
            Set(ByVal value As String)
                m_CarattereLike = value
            End Set
        End Property
        Public Property C_LikeSing() As String
            Get
                Return m_CarattereLikeSingolo
            End Get
            Set(ByVal value As String)
                m_CarattereLikeSingolo = value
            End Set
        End Property
        Public Property C_TrueBool() As String
            Get
                Return m_C_TrueBool
            End Get
            Set(ByVal value As String)
                m_C_TrueBool = value
            End Set
        End Property
        Public Property C_FalseBool() As String
            Get
                Return m_C_FalseBool
            End Get
            Set(ByVal value As String)
                m_C_FalseBool = value
            End Set
        End Property
        ''' <summary>
        ''' F_Data and F_Ora are .NET format strings; the default "MM/dd/yyyy" puts the month before
        ''' the day.
        ''' </summary>
        Public Property F_Data() As String
            Get
                Return m_FormatoConfrontoData
            End Get
            Set(ByVal value As String)
                m_FormatoConfrontoData = value
            End Set
        End Property
        Public Property F_Ora() As String
            Get
                Return m_FormatoConfrontoOra
            End Get
            Set(ByVal value As String)
                m_FormatoConfrontoOra = value
            End Set
        End Property
        ''' <summary>
        ''' Assigning here replaces the built string, but any later NomeDatabase, NomeServer or
        ''' Utente assignment, or a SetConnectionString call, overwrites it again.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal value As String)
                m_ConnectionString = value
            End Set
        End Property
        Public Property Message As Boolean
            Get
                Return m_Message
            End Get
            Set(ByVal value As Boolean)
                m_Message = value
            End Set
        End Property
        ''' <summary>
        ''' Concatenates the values as they are into keyword=value pairs, without the provider. With
        ''' server "SRV1", database "Sales", user "app" and password "x", the result is "DATA
        ''' SOURCE=SRV1; INITIAL CATALOG=Sales; USER ID =app; PASSWORD=x".
        ''' </summary>
        Public Sub SetConnectionString()
            m_ConnectionString = "DATA SOURCE=" & Me.NomeServer & "; INITIAL CATALOG=" & Me.m_NomeDatabase & "; USER ID =" & Me.Utente & "; PASSWORD=" & Me.Password
        End Sub
        ''' <summary>
        ''' The copied ConnectionString is assigned last, after the NomeDatabase, NomeServer and
        ''' Utente setters have rebuilt it, so the clone keeps the source's string.
        ''' </summary>
        Public Function Clone() As BSettingDatabase
            Return New BSettingDatabase With {
                .C_D = Me.C_D, .C_FalseBool = Me.C_FalseBool,
                .C_Like = Me.C_Like, .C_LikeSing = Me.C_LikeSing, .C_S = Me.C_S, .C_TrueBool = Me.C_TrueBool,
                .F_Data = Me.F_Data, .F_Ora = Me.F_Ora, .Message = Me.Message,
                .NomeDatabase = Me.NomeDatabase, .NomeServer = Me.NomeServer, .Password = Me.Password,
                .Provider = Me.Provider, .Utente = Me.Utente, .ConnectionString = Me.ConnectionString}
        End Function
    End Class
End Namespace
