Imports System.ComponentModel
Imports System.Reflection
Imports EllaNix.BAttributes

Namespace BReflections

    ''' <summary>
    ''' Accesso per reflection a un tipo di un assembly e agli attributi delle sue proprietà
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BReflection

        Private _Type As Type = Nothing

        ''' <summary>
        ''' Cerca il tipo indicato nell'assembly
        ''' </summary>
        Public Sub New(ByVal TypeName As String, ByVal Ass As Assembly)
            If Ass IsNot Nothing Then _Type = Ass.GetType(TypeName, False)
        End Sub

        ''' <summary>
        ''' True se il tipo non è stato trovato
        ''' </summary>
        Public ReadOnly Property IsNothing As Boolean
            Get
                Return _Type Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Proprietà pubbliche del tipo
        ''' </summary>
        Public ReadOnly Property Properties As PropertyInfo()
            Get
                Return _Type.GetProperties()
            End Get
        End Property

        Public Function GetProperty(ByVal Name As String) As PropertyInfo
            Return _Type.GetProperty(Name)
        End Function

        ''' <summary>
        ''' Valore dell'attributo indicato sulla proprietà; Nothing se la proprietà non lo ha
        ''' </summary>
        Public Shared Function GetAttribute(ByVal pInfo As PropertyInfo, ByVal Attr As ModBAttributes.eBAttributes) As Object
            Select Case Attr
                Case ModBAttributes.eBAttributes.Description
                    Dim a As DescriptionAttribute = Attribute.GetCustomAttribute(pInfo, GetType(DescriptionAttribute))
                    If a IsNot Nothing Then Return a.Description
                Case ModBAttributes.eBAttributes.Category
                    Dim a As CategoryAttribute = Attribute.GetCustomAttribute(pInfo, GetType(CategoryAttribute))
                    If a IsNot Nothing Then Return a.Category
                Case ModBAttributes.eBAttributes.BCaptionAttribute
                    Dim a As BCaptionAttribute = Attribute.GetCustomAttribute(pInfo, GetType(BCaptionAttribute))
                    If a IsNot Nothing Then Return a.Caption
                Case ModBAttributes.eBAttributes.BOrderPosition
                    Dim a As BOrderAttribute = Attribute.GetCustomAttribute(pInfo, GetType(BOrderAttribute))
                    If a IsNot Nothing Then Return a.OrderPosition
                Case ModBAttributes.eBAttributes.BFieldSettingAttribute
                    Dim a As BFieldSettingAttribute = Attribute.GetCustomAttribute(pInfo, GetType(BFieldSettingAttribute))
                    If a IsNot Nothing Then Return a.IsSettingField
            End Select
            Return Nothing
        End Function

    End Class

End Namespace
