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
		' Returns only the folder part of the assembly's CodeBase; the file name is dropped.
		Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
	End Function
End Module
