Imports System
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Stands in for a reflected field, with only a name to go on, wherever a FieldInfo is expected.
''' </summary>
Public Class BFieldInfo
    Inherits FieldInfo

    Dim _FieldAttributes As FieldAttributes
    Dim _DeclaringType As Type
    Dim _RuntimeFieldHandle As RuntimeFieldHandle
    Dim _FieldType As Type
    Dim _FiledName As String
    Dim _ReflectedType As Type

    ''' <summary>
    ''' The constructor sets only the name, so the other backing fields keep their defaults: the
    ''' type properties return Nothing and FieldHandle returns a default handle.
    ''' </summary>
    Public Sub New(FiledName As String)
        _FiledName = FiledName
    End Sub

    Public Overrides ReadOnly Property Attributes As FieldAttributes
        Get
            Return _FieldAttributes
        End Get
    End Property

    Public Overrides ReadOnly Property DeclaringType As Type
        Get
            Return _DeclaringType
        End Get
    End Property

    Public Overrides ReadOnly Property FieldHandle As RuntimeFieldHandle
        Get
            Return _RuntimeFieldHandle
        End Get
    End Property

    Public Overrides ReadOnly Property FieldType As Type
        Get
            Return _FieldType
        End Get
    End Property

    ''' <summary>
    ''' Both GetCustomAttributes overloads return Nothing rather than an empty array, so callers
    ''' must test for Nothing before iterating.
    ''' </summary>
    Public Overrides Function GetCustomAttributes(inherit As Boolean) As Object()

        Return Nothing
    End Function

    Public Overrides Function GetCustomAttributes(attributeType As Type, inherit As Boolean) As Object()
        Return Nothing
    End Function

    Public Overrides Function GetValue(obj As Object) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing converted to Boolean is False, so IsDefined reports False for every attribute type.
    ''' </summary>
    Public Overrides Function IsDefined(attributeType As Type, inherit As Boolean) As Boolean
        Return Nothing
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return _FiledName
        End Get
    End Property

    Public Overrides ReadOnly Property ReflectedType As Type
        Get
            Return _ReflectedType
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so any value passed in is discarded and GetValue still returns Nothing.
    ''' </summary>
    Public Overrides Sub SetValue(obj As Object, value As Object, invokeAttr As BindingFlags, binder As Binder, culture As CultureInfo)

    End Sub

End Class
