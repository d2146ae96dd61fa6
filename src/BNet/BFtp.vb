' Lists, downloads, uploads, sizes and deletes files on one FTP server through FtpWebRequest. Each
' public call builds its URL with GetFullPath, gets a fresh request from GetFTPReq, and stores the
' server status in ResultText. Errors are caught and passed to WriteLog, which fills LogText and
' ExceptionList, so callers see only False, Nothing or -1. The calls share Folder: Read, Download,
' Upload and GetFileSize replace it, while DeleteFile builds on it, so call order decides which
' path a delete targets. Read turns each listing line into a BFtpItem, parsed by the fixed columns
' that ServerSO selects.
Imports System.IO
Imports System.Net
Imports EllaNix.BIO
Imports EllaNix.BLog

Namespace BNet
''' <summary>
''' Gestione del protocollo FTP per Windows e Linux.
''' </summary>
''' <remarks></remarks>
Public Class BFtp
    ''' <summary>
    ''' Passed unchanged to each BFtpItem, where it chooses between the two fixed-column listing
    ''' layouts and date formats.
    ''' </summary>
    Enum eServerSO As Byte
        WINDOWS = 0
        LINUX = 1
    End Enum
    '
    Private Const K_READERROR As String = "**READ FAILED**"
    '
    Public Property ServerSO As eServerSO
    Public Property ServerName As String = ""
    ''' <summary>
    ''' The only constructor always sets this, to 21 unless another port is given, so the
    ''' initializer value is never seen.
    ''' </summary>
    Public Property Port As Integer = 25
    Public Property User As String = ""
    Public Property Pwd As String = ""
    ''' <summary>
    ''' Replaced by every GetFullPath call made with OverwriteFolder True. DeleteFile uses it as its
    ''' base, and ReadResponse gives it to each item as ParentFolder. For example, after
    ''' GetFileSize("pub/a.txt") it holds the file path itself.
    ''' </summary>
    Public Property Folder As String = ""
    ''' <summary>
    ''' Created on the first ERROR log and only appended to afterward, so it gathers failures from
    ''' every call on this instance.
    ''' </summary>
    Public Property ExceptionList As List(Of Exception)
    Public Property Configlog As EllaNix.BLog.BLogTracerConfig
    Public Property KeepAlive As Boolean = False
    Public Property UsePassive As Boolean = True
    Public Property EnabledSSL As Boolean = False
    ''' <summary>
    ''' FtpWebRequest reads this in milliseconds, so the default waits 100 seconds.
    ''' </summary>
    Public Property Timeout As Integer = 100000
    ''' <summary>
    ''' Overwritten by each call with the numeric status code and its description, for example "226
    ''' Transfer complete".
    ''' </summary>
    Public Property ResultText As String = ""
    ''' <summary>
    ''' Holds only the most recent log line, because WriteLog replaces it rather than appending.
    ''' </summary>
    Public Property LogText As String = ""
    ''' <summary>
    ''' Stays Nothing until the first Read. After that, each Read clears it and fills it again.
    ''' </summary>
    Public Property Items As List(Of BFtpItem)
    '
    Public Sub New(ByVal FtpServer As String, ByVal FtpUser As String, ByVal FtpPassword As String, Optional ByVal FtpPort As Integer = 21, Optional ConfigLog As BLogTracerConfig = Nothing, Optional ServerSO As eServerSO = eServerSO.WINDOWS)
        Me.ServerName = FtpServer
        Me.Port = FtpPort
        Me.User = FtpUser
        Me.Pwd = FtpPassword
        Me.Configlog = ConfigLog
        Me.ServerSO = ServerSO
    End Sub
    ''' <summary>
    ''' Legge l'elenco di file presenti nella cartella corrente.
    ''' Nella lista Items si trova l'elenco di file letti.
    ''' </summary>
    ''' <param name="SourceFolder">Cartella Sorgente da cui leggere gli item.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Read(Optional SourceFolder As String = "") As Boolean
        Dim SourceFtpFile As String = ""
        Dim reqFtp As FtpWebRequest = Nothing
        Dim respFTP As FtpWebResponse = Nothing
        Try
            SourceFtpFile = GetFullPath(SourceFolder)
            reqFtp = GetFTPReq(SourceFtpFile, WebRequestMethods.Ftp.ListDirectoryDetails)
            respFTP = reqFtp.GetResponse
            Me.ResultText = respFTP.StatusCode & " " & respFTP.StatusDescription & vbCrLf
            ' An empty listing returns "" and counts as success. Only a caught parse or stream
            ' error gives the marker.
            If ReadResponse(respFTP) = K_READERROR Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' FtpWebRequest raises a WebException when the server answers with an error status, so
            ' a missing folder also lands here.
            WriteLog(BEnumerations.eSeverity.ERROR, ex.Source, ex.Message)
            Return False
        Finally
            If (Not respFTP Is Nothing) Then
                respFTP.Close()
                respFTP.Dispose()
                respFTP = Nothing
            End If

            If Not (reqFtp Is Nothing) Then
                reqFtp = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Scarica il File dal Server Ftp
    ''' </summary>
    ''' <param name="Itm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Download(ByVal Itm As BFtpItem) As BFile

        ' This runs outside the Try, so a Nothing item throws to the caller. It also replaces
        ' Folder with the item's parent folder.
        Dim SourceFtpFile As String = GetFullPath(Itm.ParentFolder)
        Dim reqFtp As FtpWebRequest = Nothing
        Dim respFTP As FtpWebResponse = Nothing
        Try
            SourceFtpFile = BGlobal.BGlobal.CreatePathFileWeb(SourceFtpFile, Itm.Name)
            reqFtp = GetFTPReq(SourceFtpFile, WebRequestMethods.Ftp.DownloadFile)
            respFTP = reqFtp.GetResponse
            Me.ResultText = respFTP.StatusCode & " " & respFTP.StatusDescription & vbCrLf
            ' If GetBFile fails it returns Nothing. Setting Nome then throws, and the Catch turns
            ' that into a Nothing result as well.
            Dim f As BFile = GetBFile(respFTP)
            f.Nome = Itm.Name
            Return f
        Catch ex As Exception
            WriteLog(BEnumerations.eSeverity.ERROR, ex.Source, ex.Message)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Carica il file all'interno del server Ftp
    ''' </summary>
    ''' <param name="f"></param>
    ''' <param name="DestinationFolder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Upload(ByVal f As BFile, ByVal DestinationFolder As String) As Boolean
        Dim sDestinationFile As String = ""
        Dim reqFtp As FtpWebRequest
        Dim respFTP As FtpWebResponse = Nothing
        Dim strm As Stream = Nothing
        Try
            ' DestinationFolder becomes the new Folder before the file name is appended.
            sDestinationFile = GetFullPath(DestinationFolder)
            ' Without Exist or Content no name is appended, so the upload target is
            ' DestinationFolder exactly as given.
            If f.Exist AndAlso (Not f.Content Is Nothing) Then
                'Selezionato file da file in locale.
                sDestinationFile = BGlobal.BGlobal.CreatePathFileWeb(sDestinationFile, f.Nome)
            End If
            reqFtp = GetFTPReq(sDestinationFile, WebRequestMethods.Ftp.UploadFile)
            ' If Content is Nothing this throws, and the Catch returns False. The length must
            ' match the bytes written below.
            reqFtp.ContentLength = f.Content.Length
            strm = reqFtp.GetRequestStream()
            strm.Write(f.Content, 0, f.Content.Length)
            strm.Close() : strm.Dispose()

            ' The transfer finishes when the request stream closes, so the status is read only
            ' after the stream is closed.
            respFTP = reqFtp.GetResponse
            Me.ResultText = respFTP.StatusCode & " " & respFTP.StatusDescription & vbCrLf
            'Va bene anche una delle tre condizione sottostanti
            Select Case respFTP.StatusCode
                ' 200, 226 and 250 all mean the server accepted the file.
                Case FtpStatusCode.CommandOK, FtpStatusCode.ClosingData, FtpStatusCode.FileActionOK
                    WriteLog(BEnumerations.eSeverity.INFORMATION, "Upload", "Upload Completed. " & respFTP.StatusDescription)
                    Return True
                Case Else
                    WriteLog(BEnumerations.eSeverity.ERROR, "Upload", "Upload failed. " & respFTP.StatusDescription)
                    Return False
            End Select
        Catch ex As Exception
            WriteLog(BEnumerations.eSeverity.ERROR, "Upload", ex.Source & " " & ex.Message)
            Return False
        Finally
            If Not strm Is Nothing Then
                strm.Close()
                strm.Dispose()
                strm = Nothing
            End If
            If Not respFTP Is Nothing Then
                respFTP.Close()
                respFTP = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Legge da FTP la dimensione del file (In byte)
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFileSize(ByVal FileName As String) As Integer
        Dim SourceFtpFile As String = ""
        Dim reqFtp As FtpWebRequest = Nothing
        Dim respFTP As FtpWebResponse = Nothing
        Try
            ' The file path replaces Folder, so a later DeleteFile("b.txt") builds on "pub/a.txt"
            ' rather than on "pub".
            SourceFtpFile = GetFullPath(FileName)
            reqFtp = GetFTPReq(SourceFtpFile, WebRequestMethods.Ftp.GetFileSize)
            respFTP = reqFtp.GetResponse
            Me.ResultText = respFTP.StatusCode & " " & respFTP.StatusDescription & vbCrLf
            ' ContentLength is a Long. A size above Integer.MaxValue fails the narrowing
            ' conversion, and the Catch returns -1.
            Return respFTP.ContentLength
        Catch ex As Exception
            WriteLog(BEnumerations.eSeverity.ERROR, ex.Source, ex.Message)
            Return -1
        Finally
            If Not respFTP Is Nothing Then
                respFTP.Close()
                respFTP.Dispose()
                respFTP = Nothing
            End If
            If Not reqFtp Is Nothing Then
                reqFtp = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Cancella il File Dal Server Ftp.
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteFile(ByVal FileName As String) As Boolean
        Dim SourceFtpFile As String = ""
        Dim reqFtp As FtpWebRequest = Nothing
        Dim respFTP As FtpWebResponse = Nothing
        Try
            ' With OverwriteFolder False, FileName is joined to the current Folder, which stays
            ' as it is for the next call.
            SourceFtpFile = GetFullPath(FileName, False)
            reqFtp = GetFTPReq(SourceFtpFile, WebRequestMethods.Ftp.DeleteFile)
            respFTP = reqFtp.GetResponse
            Me.ResultText = respFTP.StatusCode & " " & respFTP.StatusDescription & vbCrLf
            Select Case respFTP.StatusCode
                ' As in Upload, any of 200, 226 or 250 counts as deleted. Any other status returns
                ' False without a log entry.
                Case FtpStatusCode.CommandOK, FtpStatusCode.ClosingData, FtpStatusCode.FileActionOK
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            WriteLog(BEnumerations.eSeverity.ERROR, ex.Source, ex.Message)
            Return False
        Finally
            If Not respFTP Is Nothing Then
                respFTP.Close()
                respFTP.Dispose()
                respFTP = Nothing
            End If
            If Not reqFtp Is Nothing Then
                reqFtp = Nothing
            End If
        End Try
    End Function
    '
    Private Function GetFTPReq(ByVal ftpFullPath As String, ByVal Method As String) As FtpWebRequest
        ' A new request is built on every call, so changes to KeepAlive, UsePassive, EnabledSSL,
        ' Timeout or the credentials apply to the next operation.
        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ftpFullPath), FtpWebRequest)
        request.Method = Method
        request.Credentials = New NetworkCredential(User, Pwd)
        request.KeepAlive = KeepAlive
        request.UsePassive = UsePassive
        request.EnableSsl = EnabledSSL
        request.Timeout = Timeout
        Return request
    End Function

    Private Function ReadResponse(ByVal FTPRes As FtpWebResponse) As String
        Dim sReadData As Stream = Nothing
        Dim sRead As StreamReader = Nothing
        Dim sLine As String = ""
        Dim ResultString As String = ""
        Try
            If FTPRes Is Nothing Then Return K_READERROR
            sReadData = FTPRes.GetResponseStream
            Me.ResultText = FTPRes.StatusCode & " " & FTPRes.StatusDescription & vbCrLf
            '
            sRead = New StreamReader(sReadData)
            ' Items is cleared before parsing. If a line fails, Items keeps the lines parsed
            ' before it while Read returns False.
            If (Me.Items Is Nothing) Then Me.Items = New List(Of BFtpItem)
            Me.Items.Clear()
            sLine = sRead.ReadLine
            ResultString = ""
            ' ReadLine returns Nothing at the end of the stream, and Visual Basic compares Nothing
            ' equal to "", so the loop stops at the end or at the first blank line.
            Do While sLine <> ""
                ' BFtpItem slices the line at fixed offsets, so a line shorter than its layout
                ' throws in Substring. The Catch then returns the error marker.
                Me.Items.Add(New BFtpItem(sLine, Me.ServerSO, Me.Folder))
                ' The lines are joined with no separator. The result is only compared with
                ' K_READERROR.
                ResultString = ResultString & sLine
                sLine = sRead.ReadLine
            Loop
            Return ResultString
        Catch ex As Exception
            WriteLog(BEnumerations.eSeverity.ERROR, ex.Source, ex.Message)
            Return K_READERROR
        Finally
            If Not sReadData Is Nothing Then
                sReadData.Close()
                sReadData.Dispose()
                sReadData = Nothing
            End If

            If Not sRead Is Nothing Then
                sRead.Close()
                sRead.Dispose()
                sRead = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Legge lo Stream dal FtpReponse e lo carica all'interno di un oggetto BFile
    ''' </summary>
    ''' <param name="FTPRes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBFile(ByVal FTPRes As FtpWebResponse) As BFile
        Dim ftpStream As Stream = Nothing
        Dim f As New BFile

        Try
            ftpStream = FTPRes.GetResponseStream
            Dim bufferDownload As New List(Of Byte)
            ' Bytes are read one at a time into a growing list until ReadByte returns -1. A 1 MB
            ' file therefore takes a million calls.
            While ftpStream.CanRead
                Try
                    ' -1 is the end of the stream; a read error ends the download as a failure.
                    Dim b As Integer = ftpStream.ReadByte
                    If b = -1 Then Exit While
                    bufferDownload.Add(CByte(b))
                Catch ex As Exception
                    ' The rethrow reaches the outer Catch, so any read error gives Nothing rather
                    ' than a partial file.
                    Throw ex
                End Try
            End While
            f.Content = bufferDownload.ToArray
            ' Content keeps the raw bytes. ContentString is the text form produced by
            ' GetStringFromByte.
            f.ContentString = BGlobal.BGlobal.GetStringFromByte(f.Content)
            Return f

        Catch ex As Exception
            WriteLog(BEnumerations.eSeverity.ERROR, ex.Source, ex.Message)
            Return Nothing
        Finally
            If (ftpStream IsNot Nothing) Then
                ftpStream.Close()
                ftpStream.Dispose()
                ftpStream = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Imposta il Percorso reale da poter utilizzare come percorso del server. Se sovrascrive é true allora non prende il percorso precedente incrementandolo, ma sostituendolo.
    ''' </summary>
    ''' <param name="SourceFolder"></param>
    ''' <param name="OverwriteFolder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFullPath(SourceFolder As String, Optional ByVal OverwriteFolder As Boolean = True) As String
        '
        Dim CompleteFolder As String = "ftp://"
        ' With OverwriteFolder False the argument is relative to Folder. For example, Folder "pub"
        ' and SourceFolder "a.txt" give a path joining "pub" and "a.txt".
        Dim Percorso As String = SourceFolder
        ' An overwriting call replaces Folder; otherwise the path is built on Folder, which stays.
        If OverwriteFolder = True Then
            Me.Folder = SourceFolder
        Else
            Percorso = BGlobal.BGlobal.CreatePathFileWeb(Me.Folder, SourceFolder)
        End If

        ' The scheme is joined to ServerName and Port first and then to the path.
        Return BGlobal.BGlobal.CreatePathFileWeb(BGlobal.BGlobal.CreatePathFileWeb(CompleteFolder, Me.ServerName & ":" & Me.Port), Percorso)
    End Function
    ''' <summary>
    ''' Permette di generare un log sia all'interno della propiretá LogText che su Configlog se é specificata.
    ''' </summary>
    ''' <param name="Severity"></param>
    ''' <param name="Source"></param>
    ''' <param name="Message"></param>
    ''' <param name="LevelLog"></param>
    ''' <remarks></remarks>
    Private Function WriteLog(ByVal Severity As BEnumerations.eSeverity, ByVal Source As String, ByVal Message As String, Optional LevelLog As Integer = 0) As List(Of Exception)
        ' Only ERROR entries go into ExceptionList. INFORMATION entries, such as a completed
        ' upload, reach only LogText and the tracer.
        If Severity = BEnumerations.eSeverity.ERROR Then
            If Me.ExceptionList Is Nothing Then Me.ExceptionList = New List(Of Exception)
            Me.ExceptionList.Add(New Exception(Source & " " & Message))
        End If
        ' Example: "[ERROR]:  System - message" follows the local date text. The severity name is
        ' written in upper case.
        Me.LogText = Date.Now.ToString & "[" & Severity.ToString.ToUpper & "]:  " & Source & " - " & Message & vbCrLf
        ' Each caller in this class ignores the returned list and relies on ExceptionList instead.
        Return BLogTracer.WriteLog(Severity, Source, Message, Me.Configlog, LevelLog)
    End Function
End Class
End Namespace
