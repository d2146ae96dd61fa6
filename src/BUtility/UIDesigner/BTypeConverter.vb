Imports System.ComponentModel

Namespace BUtility.UIDesigner
    ''' <summary>
    ''' Expandable designer converter: it shows the sub-properties and an empty text summary.
    ''' </summary>
    Public Class BTypeConverter
        Inherits ExpandableObjectConverter

        Public Sub New()
        End Sub


        Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean


            If destinationType Is GetType(BTypeConverter) Then
                Return True
            End If

            ' Asks CanConvertFrom on purpose: it answers False for String, and Newtonsoft.Json
            ' serializes a type whose converter converts to String as that string, so ToJson and
            ' BBaseSetting.Update would write "" instead of the object.
            Return MyBase.CanConvertFrom(context, destinationType)
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object


            ' The objects that carry this converter get the empty text; other conversions use
            ' the base one.
            If destinationType Is GetType(String) AndAlso value IsNot Nothing Then
                'ritorno nullo poichè utilizzata la descrizione personalizzata del tipo
                Return ""
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

    End Class
End Namespace
