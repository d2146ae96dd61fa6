Imports System.IO

Namespace BIO

    ''' <summary>
    ''' File su disco con il suo contenuto, in byte e come testo (UTF-8)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BFile

#Region "Definitions"
        Private _Filename As String = ""

        ''' <summary>
        ''' Nome del file
        ''' </summary>
        Public Property Nome As String = ""

        ''' <summary>
        ''' Contenuto del file in byte
        ''' </summary>
        Public Property Content As Byte() = Nothing

        ''' <summary>
        ''' Contenuto del file come testo
        ''' </summary>
        Public Property ContentString As String = ""

        ''' <summary>
        ''' True se il file esiste su disco
        ''' </summary>
        Public ReadOnly Property Exist As Boolean
            Get
                Return _Filename <> "" AndAlso File.Exists(_Filename)
            End Get
        End Property

        ''' <summary>
        ''' True se l'oggetto non è utilizzabile (nessun file indicato e nessun contenuto)
        ''' </summary>
        Public ReadOnly Property IsNothing As Boolean
            Get
                Return _Filename = "" AndAlso Content Is Nothing
            End Get
        End Property
#End Region

#Region "Costructor"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Carica il file indicato se esiste
        ''' </summary>
        Public Sub New(ByVal Filename As String)
            _Filename = If(Filename, "")
            Nome = Path.GetFileName(_Filename)
            If Exist Then
                Content = File.ReadAllBytes(_Filename)
                ContentString = Text.Encoding.UTF8.GetString(Content)
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Scrive ContentString nel file
        ''' </summary>
        ''' <returns>True se la scrittura è riuscita</returns>
        Public Function WriteContentString() As Boolean
            Try
                Content = Text.Encoding.UTF8.GetBytes(ContentString)
                File.WriteAllBytes(_Filename, Content)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
