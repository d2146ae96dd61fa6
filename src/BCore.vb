''' <summary>
''' Elenco Metodi Generici disponibili nel Namespace
''' </summary>
''' <remarks></remarks>
Public Module BCore

	''' <summary>
	''' Restituisce il PATH dove è residente l'assembly
	''' </summary>
	''' <returns></returns>
	Public Function GetApplicationPath() As String
		' Returns the folder on disk that holds the assembly; the file name is dropped.
		Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
	End Function
End Module
