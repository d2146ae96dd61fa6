Namespace BReflections

    ''' <summary>
    ''' Orders PropertyInfo objects for List.Sort, either by name alone or, when OrderByCategory is
    ''' True, by Category attribute, then BOrderPosition attribute, then name.
    ''' </summary>
    Public Class BListCompareProperty
        Implements IComparer(Of Reflection.PropertyInfo)

#Region "Definitions"
        ''' <summary>
        ''' Compare only tests for equality with Crescente, so any other value reverses the name and
        ''' category order, including 0, the default of an unassigned field.
        ''' </summary>
        Enum eTypeOrder As Integer
            Crescente = 1
            Decrescente = -1
        End Enum

        Private _TypeOrder As eTypeOrder
        ''' <summary>
        ''' Indica in che senso va capovolto il Comparatore dell'IComparer(Of)
        ''' '</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TypeOrder() As eTypeOrder
            Get
                Return _TypeOrder
            End Get
            Set(ByVal Value As eTypeOrder)
                _TypeOrder = Value
            End Set
        End Property

        Private _OrderByCategory As Boolean = False
        ''' <summary>
        ''' Indica il tipo di ordinamento. Questa proprietà va valorizzata prima della chiamata a 
        ''' System.Collections.Generic.List`1.Sort(System.Collections.Generic.IComparer`1). Pertanto
        ''' il Costruttore specifico della classe pone questa proprietà al valore <b>True</b>
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OrderByCategory() As Boolean
            Get
                Return _OrderByCategory
            End Get
            Set(ByVal Value As Boolean)
                _OrderByCategory = Value
            End Set
        End Property

#End Region

#Region "Costructor"

        ''' <summary>
        ''' OrderByCategory is cleared first and then set from the argument, whose default is False,
        ''' so a comparer built with one argument orders by name only.
        ''' </summary>
        Public Sub New(ByVal TypeOrder As eTypeOrder, Optional ByVal OrderByCategory As Boolean = False)

            Me.OrderByCategory = False
            Me.TypeOrder = TypeOrder
            Me.OrderByCategory = OrderByCategory

        End Sub

#End Region

#Region "Compare"

        Public Function Compare(ByVal x As System.Reflection.PropertyInfo, ByVal y As System.Reflection.PropertyInfo) As Integer Implements IComparer(Of System.Reflection.PropertyInfo).Compare

            Dim l_Result As Integer = 0

            Dim l_CatX As String = ""
            Dim l_CatY As String = ""
            ' Integer.MaxValue is the position of a property with no BOrderPosition attribute, so
            ' such properties sort after positioned ones in the same category.
            Dim l_PositionX As Integer = Integer.MaxValue
            Dim l_PositionY As Integer = Integer.MaxValue
            Dim oValue As Object = Nothing

            ' In this branch neither position is ever read from attributes, so both stay
            ' Integer.MaxValue and the outcome rests on the name comparison alone.
            If Not OrderByCategory Then
                If l_PositionX > l_PositionY Then
                    l_Result = 1
                ElseIf l_PositionX < l_PositionY Then
                    l_Result = -1
                ElseIf x.Name > y.Name Then
                    If Me.TypeOrder = eTypeOrder.Crescente Then
                        l_Result = 1
                    Else
                        l_Result = -1
                    End If
                ElseIf x.Name < y.Name Then
                    If Me.TypeOrder = eTypeOrder.Crescente Then
                        l_Result = -1
                    Else
                        l_Result = 1
                    End If
                Else
                    l_Result = 0
                End If

            Else
                ' A property without a Category attribute keeps the empty string, which compares
                ' below any non-empty category, so uncategorized properties come first in
                ' ascending order and last in descending order.
                oValue = BReflection.GetAttribute(x, BAttributes.ModBAttributes.eBAttributes.Category)
                If oValue IsNot Nothing Then
                    l_CatX = oValue.ToString
                End If
                oValue = BReflection.GetAttribute(y, BAttributes.ModBAttributes.eBAttributes.Category)
                If oValue IsNot Nothing Then
                    l_CatY = oValue.ToString
                End If

                oValue = BReflection.GetAttribute(x, BAttributes.ModBAttributes.eBAttributes.BOrderPosition)
                If oValue IsNot Nothing Then
                    ' CType raises InvalidCastException if the attribute value cannot be converted
                    ' to Integer.
                    l_PositionX = CType(oValue, Integer)
                End If
                oValue = BReflection.GetAttribute(y, BAttributes.ModBAttributes.eBAttributes.BOrderPosition)
                If oValue IsNot Nothing Then
                    l_PositionY = CType(oValue, Integer)
                End If

                ' Categories are compared with the Visual Basic string operators, and TypeOrder
                ' decides the direction; for example, "A" against "B" in descending order gives 1,
                ' so "B" is placed first.
                If l_CatX > l_CatY Then
                    If Me.TypeOrder = eTypeOrder.Crescente Then
                        l_Result = 1
                    Else
                        l_Result = -1
                    End If
                ElseIf l_CatX < l_CatY Then
                    If Me.TypeOrder = eTypeOrder.Crescente Then
                        l_Result = -1
                    Else
                        l_Result = 1
                    End If
                Else
                    ' Position order is not reversed by TypeOrder; for example, position 2 against
                    ' a missing position (MaxValue) gives -1 in both directions.
                    If l_PositionX > l_PositionY Then
                        l_Result = 1
                    ElseIf l_PositionX < l_PositionY Then
                        l_Result = -1
                    ElseIf x.Name > y.Name Then
                        If Me.TypeOrder = eTypeOrder.Crescente Then
                            l_Result = 1
                        Else
                            l_Result = -1
                        End If
                    ElseIf x.Name < y.Name Then
                        If Me.TypeOrder = eTypeOrder.Crescente Then
                            l_Result = -1
                        Else
                            l_Result = 1
                        End If
                    Else
                        ' Equal names with equal positions give 0, and List.Sort is not stable, so
                        ' the relative order of such pairs can change.
                        l_Result = 0
                    End If
                End If


            End If

            ' The result is always -1, 0 or 1.
            Return l_Result

        End Function

#End Region

    End Class

End Namespace
