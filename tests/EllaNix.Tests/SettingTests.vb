Imports System.ComponentModel
Imports EllaNix.BAttributes
Imports EllaNix.BBaseClass
Imports EllaNix.BData
Imports EllaNix.BReflections
Imports Newtonsoft.Json.Linq

Public Class SettingTests

    ''' <summary>
    ''' A settings class kept in a JSON file, where only the BFieldSetting properties are read back:
    ''' NonLetto returns to "iniziale" after reloading.
    ''' </summary>
    Public Class MySetting
        Inherits BBaseSetting
        Public Sub New()
            MyBase.New("", GetType(MySetting).Assembly)
        End Sub
        Public Sub New(Filename As String)
            MyBase.New(Filename, GetType(MySetting).Assembly)
        End Sub
        <BFieldSetting(True)> Public Property Server As String
        <BFieldSetting(True)> Public Property Porta As Integer
        Public Property NonLetto As String = "iniziale"
        Public Overrides Sub MappingDataDefault()
            Server = "localhost"
            Porta = 25
        End Sub
        ''' <summary>
        ''' Turns the parsed JSON back into a MySetting.
        ''' </summary>
        Public Overrides Function ToObjType(Obj As JObject) As Object
            Return Obj.ToObject(Of MySetting)()
        End Function
    End Class

    <Fact>
    Sub ItemParsesCodeAndDescription()
        ' "~" separates the code from the description and any third part is ignored; a text with
        ' no "~" leaves both empty.
        Dim i As New BItem("A1~Primo~altro")
        Assert.Equal("A1", i.Codice)
        Assert.Equal("Primo", i.Descrizione)
        Dim v As New BItem("A1")
        Assert.Equal("", v.Codice)
        Assert.Equal("", v.Descrizione)
    End Sub

    <Fact>
    Sub SettingFileReadDefaultsAndUpdate()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
        Try
            ' A path to a file that does not exist yet gives the defaults from MappingDataDefault.
            Dim s As MySetting = BBaseSetting.Initzialize(New MySetting(path))
            Assert.Equal("localhost", s.Server)
            Assert.Equal(25, s.Porta)

            s.Server = "mail.example.it"
            s.Porta = 587
            s.NonLetto = "scritto"
            Assert.True(s.Update())
            Dim json As JObject = JObject.Parse(IO.File.ReadAllText(path))
            Assert.Equal("mail.example.it", json("Server").ToString())
            Assert.Null(json("BFile"))

            Dim r As MySetting = BBaseSetting.Initzialize(New MySetting(path))
            Assert.False(r.IsNothing)
            Assert.Equal("mail.example.it", r.Server)
            Assert.Equal(587, r.Porta)
            ' NonLetto was written but is not restored on reading.
            Assert.Equal("iniziale", r.NonLetto)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' Properties with categories and BOrder values, used to check both sort modes.
    ''' </summary>
    Public Class Ordinabile
        <Category("B"), BOrder(2)> Public Property Zeta As String
        <Category("B"), BOrder(1)> Public Property Alfa As String
        <Category("A")> Public Property Mu As String
        <Category("B"), BOrder(1)> Public Property Beta As String
    End Class

    ''' <summary>
    ''' Sorts the properties with the given comparer and returns their names joined by commas.
    ''' </summary>
    Private Function Ordina(comparer As BListCompareProperty) As String
        Dim l As List(Of Reflection.PropertyInfo) = GetType(Ordinabile).GetProperties().ToList()
        l.Sort(comparer)
        Return String.Join(",", l.Select(Function(p) p.Name))
    End Function

    <Fact>
    Sub PropertiesSortByNameAndByCategoryOrder()
        ' Without the second argument, properties sort by name alone, ascending or descending.
        Assert.Equal("Alfa,Beta,Mu,Zeta", Ordina(New BListCompareProperty(BListCompareProperty.eTypeOrder.Crescente)))
        Assert.Equal("Zeta,Mu,Beta,Alfa", Ordina(New BListCompareProperty(BListCompareProperty.eTypeOrder.Decrescente)))
        ' With True, properties sort by category, then by BOrder, then by name. In ascending order
        ' this gives A:Mu, then B:Alfa(1), Beta(1), Zeta(2).
        Assert.Equal("Mu,Alfa,Beta,Zeta", Ordina(New BListCompareProperty(BListCompareProperty.eTypeOrder.Crescente, True)))
        ' In descending order, the category and the name are reversed but BOrder stays ascending.
        ' This gives B:Beta(1), Alfa(1), Zeta(2), then A:Mu.
        Assert.Equal("Beta,Alfa,Zeta,Mu", Ordina(New BListCompareProperty(BListCompareProperty.eTypeOrder.Decrescente, True)))
    End Sub
End Class
