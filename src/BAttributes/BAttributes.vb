Namespace BAttributes

#Region "CLASS"

    ''' <summary>
    ''' Attributo da applicare alle properties 
    ''' specifica una lebale caption specifica di una proprieta
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class BCaptionAttribute
        Inherits System.Attribute

        Private _Caption As String

        ''' <summary>
        ''' Caption da dare alla proprieta
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Caption() As String
            Get
                Return _Caption
            End Get
            Set(ByVal value As String)
                _Caption = value
            End Set
        End Property

        ''' <summary>
        ''' Costruttore che fissa la Caption
        ''' </summary>
        ''' <param name="caption"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal caption As String)
            Me.Caption = caption
        End Sub
    End Class

    ''' <summary>
    ''' Attributo da applicare alle properties 
    ''' specifica che il field della classe viene usato come setting 
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class BFieldSettingAttribute
        Inherits Attribute

        Private _IsSettingField As Boolean

        ''' <summary>
        ''' Caption da dare alla proprieta
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsSettingField() As Boolean
            Get
                Return Me._IsSettingField
            End Get
            Set(ByVal value As Boolean)
                Me._IsSettingField = value
            End Set
        End Property

        ''' <summary>
        ''' Costruttore che fissa la Caption
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub New(value As Boolean)
            Me.IsSettingField = value
        End Sub

    End Class

    ''' <summary>
    ''' Attributo da applicare alle properties 
    ''' specifica un ordine specifico alal proprieta
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class BOrderAttribute
        Inherits System.Attribute

        Private _OrderPosition As Integer

        ''' <summary>
        ''' Caption da dare alla proprieta
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OrderPosition() As Integer
            Get
                Return Me._OrderPosition
            End Get
            Set(ByVal value As Integer)
                Me._OrderPosition = value
            End Set
        End Property

        ''' <summary>
        ''' Costruttore che fissa la Caption
        ''' </summary>
        ''' <param name="OrderPosition"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal OrderPosition As Integer)
            Me.OrderPosition = OrderPosition
        End Sub

    End Class

#End Region


End Namespace
