Namespace BUtility

    ''' <summary>
    ''' Classe per effettuare le principali operazioni sui file compressi (.zip)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BZip

#Region "Membri"
        ''' <summary>
        ''' The constructor always ends this with ".zip"; the File setter stores any value
        ''' unchanged.
        ''' </summary>
        Private m_file As String
        ''' <summary>
        ''' Kept only when the constructor gets an empty PathFileRarExe.
        ''' </summary>
        Private m_PathRar As String = "C:\PROGRAMMI\WINRAR\rar.exe"
#End Region

#Region "Costruttori"
        ''' <summary>
        ''' Crea un oggetto di utilita per lo zip dei file rispetto al file specificato come argomento 
        ''' </summary>
        ''' <param name="FileZip">Percorso completo del file .zip da creare</param>
        ''' <param name="PathFileRarExe" >Percorso completo dell'eseguibile per la compressione/decompressione dei file</param>
        ''' <remarks>
        ''' Il PathFileRarExe deve contenere la versione per il sistema a 32 bit, anche in caso di sistemi a 64 bit
        ''' </remarks>
        Public Sub New(ByVal FileZip As String, ByVal PathFileRarExe As String)
            Dim posPuntoEstensione As Integer
            ' Replaces the text after the last dot of the file name: "report.txt" gives "report.zip",
            ' and "report" gives "report.zip"; a dot in a folder name is left alone.
            posPuntoEstensione = InStrRev(FileZip, ".")
            If posPuntoEstensione > InStrRev(FileZip.Replace("/", "\"), "\") Then
                'Rimuovo estensione già presente
                FileZip = Mid(FileZip, 1, posPuntoEstensione - 1)
            End If
            FileZip &= ".zip"
            m_file = FileZip
            If Not PathFileRarExe = "" Then
                'Imposto il path dell'eseguibile
                m_PathRar = (PathFileRarExe & "\rar.exe").Replace("\\", "\")
            End If
        End Sub
#End Region

#Region "Proprietà"
        ''' <summary>
        ''' File .zip da gestire
        ''' </summary>
        ''' <value>Percorso completo del file compresso (.zip)</value>
        ''' <remarks></remarks>
        Public Property File() As String
            Get
                Return m_file
            End Get
            Set(ByVal Value As String)
                m_file = Value
            End Set
        End Property

        ''' <summary>
        ''' File eseguibile per la gestione dei file .zip
        ''' </summary>
        ''' <value>Percorso completo del file eseguibile</value>
        ''' <remarks></remarks>
        Public Property PathRar() As String
            Get
                Return m_PathRar
            End Get
            Set(ByVal Value As String)
                m_PathRar = Value
            End Set
        End Property
#End Region

#Region "Metodi"

        ';Tutte le funzioni impiegano eseguibile rar.exe per importare le funzionalità
        ';Valori di ritorno
        ';Successo     True
        ';Insuccesso   False

        ''' <summary>
        ''' Aggiunge il file specificato al file compresso 
        ''' </summary>
        ''' <param name="PathFile">Path completo del file da comprimere</param>
        ''' <returns>True se la compressione va a buon termine, False in caso contrario</returns>
        ''' <remarks></remarks>
        Public Function AddFile(ByVal PathFile As String) As Boolean
            ' rar "a" adds files, and -ep stores only the file name without its folder; both paths
            ' are quoted to allow spaces.
            Const Command As String = " a -ep ""{0}"" ""{1}"""
            Dim Cmd As String
            Dim ProRar As Process = Nothing
            Try
                ' A missing source file returns False without starting rar.
                If IO.File.Exists(PathFile) Then
                    Cmd = String.Format(Command, m_file, PathFile)
                    ProRar = Process.Start(PathRar, Cmd)
                    ' Waits for rar to exit; the exit code is not read, so True only means the
                    ' process finished.
                    Do Until ProRar.HasExited

                    Loop
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw ex
            Finally
                ' Releases the process handle on success, on False and on exceptions.
                If Not ProRar Is Nothing Then
                    ProRar.Dispose()
                End If
                ProRar = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Crea un file zip autoestraente senza commento e senza destinazione automatica di estrazione
        ''' </summary>
        ''' <returns>True se la creazione va a buon termine. False in caso contrario</returns>
        ''' <remarks></remarks>
        Public Function CreaAutoestraente() As Boolean
            Return CreaAutoestraente("", "")
        End Function
        ''' <summary>
        ''' Crea un file zip autoestraente impostando anche un commento interno al file compresso
        ''' </summary>
        ''' <param name="FileCommento">Percorso completo del file contenente le informazioni da impostare come Commento </param>
        ''' <param name="ExtractionPath">Path di destinazione automatica per l'estrazione del file compresso </param>
        ''' <returns>True se la creazione va a buon termine. False in caso contrario</returns>
        ''' <remarks></remarks>
        Public Function CreaAutoestraente(ByVal FileCommento As String, ByVal ExtractionPath As String) As Boolean
            ' rar "s" turns the archive into a self-extracting one, and -z<file> adds the comment
            ' file, quoted as one argument; with no comment both slots are empty.
            Const Command As String = " s ""{0}"" {1} {2}"
            Dim Cmd As String
            Dim TextMemo As String
            Dim ProRar As Process = Nothing
            Dim W As IO.TextWriter = Nothing

            Try
                If FileCommento <> "" Then
                    ' With ExtractionPath set, FileCommento is overwritten with a single "path="
                    ' line, which sets the extraction folder.
                    If ExtractionPath <> "" Then
                        TextMemo = "path=" & ExtractionPath
                        Try
                            W = IO.File.CreateText(FileCommento)
                            W.WriteLine(TextMemo)
                            W.Flush()
                        Catch ex As Exception
                            Throw ex
                        Finally
                            ' The writer is closed before rar starts, so rar reads the complete
                            ' file.
                            If Not W Is Nothing Then
                                W.Close()
                                W = Nothing
                            End If
                        End Try

                    End If
                    ' Without ExtractionPath, FileCommento is passed to rar as it stands.
                    Cmd = String.Format(Command, m_file, """-z" & FileCommento & """", "")
                    ProRar = Process.Start(PathRar, Cmd)
                    Do Until ProRar.HasExited

                    Loop

                Else
                    Cmd = String.Format(Command, m_file, "", "")
                    ProRar = Process.Start(PathRar, Cmd)
                    Do Until ProRar.HasExited

                    Loop
                End If
                ' Exit codes are not read; True means only that rar finished.
                Return True
            Catch ex As Exception
                Throw ex
            Finally
                If Not ProRar Is Nothing Then
                    ProRar.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Chiude il processo Rar.exe
        ''' </summary>
        ''' <returns>True se il processo viene completato. False in caso contrario</returns>
        ''' <remarks></remarks>
        Public Function ProcessKill() As Boolean
            Try
                ' Matches every process with this name, including ones this object did not start.
                Dim appProcesses() As Process = Process.GetProcessesByName("RAR")
                If appProcesses.Length = 0 Then Return True

                Dim app As Process
                For Each app In appProcesses
                    app.Kill()
                Next app
                appProcesses = Nothing
                Return True
            Catch
                Return False
            End Try
        End Function

#End Region

    End Class
End Namespace
