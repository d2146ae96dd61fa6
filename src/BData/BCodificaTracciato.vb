' Keeps an ordered set of BCodificaTracciatoCampo field definitions, keyed by field name, together
' with record-level settings for the field separator, row prefix and empty-row flag. Every
' AggiungiCampo overload builds or accepts a field and passes it to _AggiungiCampo, so each insert
' uses NomeCampo as the collection key. Fields are read back through the default Campi property,
' either by 1-based position or by name.
Imports EllaNix.BEnumerations
Imports EllaNix.BExceptions

Namespace BData
Public Class BCodificaTracciato
    ''' <summary>
    ''' Visual Basic Collection: positions start at 1, and keys compare without regard to case.
    ''' </summary>
    Private m_Coll As Collection
    Private m_Sep As String = ""
    Private m_Message As Boolean = True
    Private m_PrefissoRigo As String = ""

    Public Sub New()
        m_Coll = New Collection
    End Sub

    ''' <summary>
    ''' If a field with the same NomeCampo is already present, Collection.Add raises
    ''' ArgumentException and it reaches the caller.
    ''' </summary>
    Private Sub _AggiungiCampo(objCampo As BCodificaTracciatoCampo)
        Try
            m_Coll.Add(objCampo, objCampo.NomeCampo)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub AggiungiCampo(objCampo As BCodificaTracciatoCampo)
        _AggiungiCampo(objCampo)
    End Sub


    '''' <summary>
    ''''     Add field using a collection.
    '''' </summary>
    '''' <param name="NomeCampo">Column Name </param>
    '''' <param name="LungCampo">Column Length</param>

    Public Sub AggiungiCampo(NomeCampo As String, LungCampo As Integer)
        Dim objCampo As New BCodificaTracciatoCampo With {
            .NomeCampo = NomeCampo,
            .LungCampo = LungCampo,
            .FormatoCampo = eFormatoCampoCodificaTracciato.SPAZI_FINALI
        }
        _AggiungiCampo(objCampo)

        objCampo = Nothing
    End Sub

    '''' <summary>
    ''''     Add field using a collection.
    '''' </summary>
    '''' <param name="NomeCampo">Column Name </param>
    '''' <param name="LungCampo">Column Length</param>
    '''' <param name="FormatoCampo">Field Type Format</param>
    Public Sub AggiungiCampo(NomeCampo As String, LungCampo As Integer, FormatoCampo As String)
        ' FormatoCampo must name an enum member, matched ignoring case. An unknown name makes
        ' Enum.Parse throw before anything is added.
        Dim objCampo As New BCodificaTracciatoCampo With {
            .NomeCampo = NomeCampo,
            .LungCampo = LungCampo,
            .FormatoCampo = [Enum].Parse(GetType(eFormatoCampoCodificaTracciato), FormatoCampo, True)
        }
        _AggiungiCampo(objCampo)

        objCampo = Nothing
    End Sub


    '''' <summary>
    ''''     Elemina un campo dalla collection
    '''' </summary>
    '''' <param name="NomeCampo">Field Name</param>
    Public Sub EliminaCampo(NomeCampo As String)
        Try
            ' The field name is the collection key, so removing a name that was never added throws
            ' ArgumentException.
            m_Coll.Remove(NomeCampo)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Public Sub SvuotaCampo()
        Try
            Dim i As Integer
            ' Removal runs from the last index down because each Remove shifts later items one
            ' place left. With three fields, it removes index 3, then 2, then 1.
            For i = m_Coll.Count To 1 Step -1
                m_Coll.Remove(i)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' An Integer argument picks this overload and reads by position starting at 1. A String
    ''' argument goes to the Object overload and looks the field up by name.
    ''' </summary>
    Default Public ReadOnly Property Campi(Index As Integer) As BCodificaTracciatoCampo
        Get
            Return CType(m_Coll.Item(Index), BCodificaTracciatoCampo)
        End Get
    End Property

    Default Public ReadOnly Property Campi(Index As Object) As BCodificaTracciatoCampo
        Get
            Return CType(m_Coll.Item(Index), BCodificaTracciatoCampo)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Coll.Count
        End Get
    End Property


    Public Property SeparatoreCampo() As String
        Get
            Return m_Sep
        End Get


        Set(value As String)
            m_Sep = value
        End Set
    End Property

    Public Property PrefissoRigo() As String
        Get
            Return m_PrefissoRigo
        End Get


        Set(value As String)
            m_PrefissoRigo = value
        End Set
    End Property


    Public Property ClearEmptyRow As Boolean = True

End Class
End Namespace
