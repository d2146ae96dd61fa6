' Routes a log record to the Windows event log, to text files and optionally to e-mail. WriteLog
' is the config-driven entry point; WriteOnFile, WriteOnEventLog, SendMail and WriteAllLog can
' also be called on their own. WriteLog first filters by level through CheckLevelLog, then builds
' one record line that every destination shares. It appends that line to an events file and, for
' errors, to an errors file, and mails it when configured. WriteLog collects failures as
' exceptions instead of throwing, while WriteOnFile and SendMail report caught exceptions to the
' event log and return False.
Imports EllaNix.BMail
Imports EllaNix.BGlobal
Imports EllaNix.BConfigurations
Imports EllaNix.BEnumerations


Namespace BLog
Public Module BLogTracer

    ''' <summary>
    ''' Returns Nothing when every enabled step succeeds or the level filter skips the call, and
    ''' otherwise a list of the exceptions met, so callers must test for Nothing before reading it.
    ''' A null Config yields a one-item list without touching any destination.
    ''' </summary>
    Public Function WriteLog(ByVal Severity As eSeverity, _
                           ByVal Source As String, _
                           ByVal Message As String, _
                           ByVal Config As BLogTracerConfig, _
                           Optional ByVal LevelLog As Integer = 0) As List(Of Exception)

        Dim Eccezioni As New List(Of Exception)
        Dim PathFileErrors As String = ""
        Dim PathFileEvents As String = ""
        Dim FileErrors As String = ""
        Dim FileEvents As String = ""
        Dim RecordLog As String = ""

        Try

            If Config Is Nothing Then
                Eccezioni.Add(New Exception("BLogTracerConfig is nothing"))
                WriteLog = Eccezioni
                Exit Function
            End If

            ' Example: Config.Levellog 2 with LevelLog 1 gives 2 <= 1, which is false, so nothing
            ' is written; with the defaults (both 0) the record passes.
            If Not CheckLevelLog(Config, LevelLog) Then
                WriteLog = Nothing
                Exit Function
            End If

            If Config.WriteOnEventLog = True Then
                ' The Boolean result is not checked, so an event-log failure never appears in the
                ' returned list.
                WriteOnEventLog(Severity, Source, Message)
            End If

            ' Built once so the files and the mail body carry identical text: a timestamp, then
            ' [ERROR]:  Source - Message.
            RecordLog = Date.Now.ToString() & "[" & Severity.ToString.ToUpper & "]:  " & Source & " - " & Message

            If Config.WriteOnFile = True Then

                PathFileErrors = Config.PathFileErrors
                PathFileEvents = Config.PathFileEvents

                ' Empty folders fall back to the application path. A relative folder such as the
                ' default Log is resolved against the current directory by the System.IO calls,
                ' and missing folders are created before any write.
                If PathFileErrors = "" Then
                    PathFileErrors = BCore.GetApplicationPath()
                End If
                If Not (System.IO.Directory.Exists(PathFileErrors)) Then
                    System.IO.Directory.CreateDirectory(PathFileErrors)
                End If

                If PathFileEvents = "" Then
                    PathFileEvents = BCore.GetApplicationPath()
                End If
                If Not (System.IO.Directory.Exists(PathFileEvents)) Then
                    System.IO.Directory.CreateDirectory(PathFileEvents)
                End If

                FileErrors = Config.FileErrors
                FileEvents = Config.FileEvents
                If FileErrors = "" Then
                    FileErrors = "B_ArtsFramework_FileLog.log"
                End If
                If FileEvents = "" Then
                    FileEvents = "B_ArtsFramework_FileEvent.log"
                End If

                ' Full file paths are built by CreatePathFile from each folder and file name.
                PathFileErrors = CreatePathFile(PathFileErrors, FileErrors)
                PathFileEvents = CreatePathFile(PathFileEvents, FileEvents)

                ' The errors file is written only after the events write succeeded, only for ERROR
                ' severity and only when WriteOnlyEvents is off, so a WARNING lands in the events
                ' file alone.
                If ScriviFile(PathFileEvents, RecordLog, IO.FileMode.Append) = True Then
                    If Config.WriteOnlyEvents = False And Severity = eSeverity.ERROR Then
                        If ScriviFile(PathFileErrors, RecordLog, IO.FileMode.Append) = False Then
                            Eccezioni.Add(New Exception("Scrittura file errors fallito"))
                        End If
                    End If
                Else
                    Eccezioni.Add(New Exception("Scrittura file eventi fallito"))
                End If
            End If

            ' If SenderMailConfig is Nothing, SendMail catches the null reference and returns
            ' False, which surfaces here as a failed-mail exception.
            If Config.SendMailOnErrors = True And Severity = eSeverity.ERROR Then
                If SendMail(Config.SenderMailConfig, Config.OggettoEmail, RecordLog) = False Then
                    Eccezioni.Add(New Exception("Invio email segnalazione fallito."))
                End If
            End If

            If Eccezioni.Count > 0 Then
                WriteLog = Eccezioni
            Else
                WriteLog = Nothing
            End If

        Catch ex As Exception
            ' An unexpected exception, such as a folder that cannot be created, stops the
            ' remaining steps and is returned together with any earlier ones.
            Eccezioni.Add(ex)
            WriteLog = Eccezioni
        End Try

    End Function

    ''' <summary>
    ''' Unlike WriteLog it reads no config object: empty file names come from application settings,
    ''' and the folder is only checked, never created.
    ''' </summary>
    Public Function WriteOnFile(ByVal Severity As eSeverity, _
                                ByVal Source As String, _
                                ByVal Message As String, _
                                Optional ByVal PathFile As String = "", _
                                Optional ByVal FileErrors As String = "", _
                                Optional ByVal FileEvents As String = "", _
                                Optional ByVal WriteOnlyFileEvents As Boolean = False) As Boolean

        Dim PathFileErrors As String = ""
        Dim PathFileEvents As String = ""
        Dim RecordLog As String = ""

        Try
            If PathFile = "" Then
                PathFile = BCore.GetApplicationPath()
            End If

            If System.IO.Directory.Exists(PathFile) Then
                If String.IsNullOrEmpty(FileErrors) Then
                    FileErrors = BConfigurationManager.BAppSettings(BConstants.K_FILELOG)
                End If
                If String.IsNullOrEmpty(FileEvents) Then
                    FileEvents = BConfigurationManager.BAppSettings(BConstants.K_FILEEVENT)
                End If

                PathFileErrors = CreatePathFile(PathFile, FileErrors)
                PathFileEvents = CreatePathFile(PathFile, FileEvents)

                RecordLog = Date.Now.ToString() & "[" & Severity.ToString.ToUpper & "]:  " & Source & " - " & Message

                ' Returns False as soon as the events write fails, so the errors file is skipped.
                If ScriviFile(PathFileEvents, RecordLog, IO.FileMode.Append) = False Then Return False
                If WriteOnlyFileEvents = False Then
                    If Severity = eSeverity.ERROR Then
                        If ScriviFile(PathFileErrors, RecordLog, IO.FileMode.Append) = False Then Return False
                    End If
                End If

            Else
                ' A missing folder is reported to the event log under the caller's Source, and the
                ' function still returns True.
                WriteOnEventLog(eSeverity.ERROR, Source, "Percorso non trovato: <<" & PathFile & ">>")
            End If

            WriteOnFile = True

        Catch ex As Exception
            ' Exceptions are reported to the event log, whose own result is ignored, and become
            ' False.
            WriteOnEventLog(eSeverity.ERROR, Source, ex.Source & " - " & ex.Message)
            WriteOnFile = False
        End Try

    End Function

    Public Function WriteOnEventLog(ByVal Severity As eSeverity, _
                                     ByVal Source As String, _
                                     ByVal Message As String) As Boolean

        Try

            ' EventLog.WriteEntry uses Source as the event source name, which must be registered
            ' or registrable by the process; any exception, such as a permission failure, becomes
            ' False.
            EventLog.WriteEntry(Source, Message, CSeverityEventLog(Severity))
            WriteOnEventLog = True

        Catch ex As Exception
            WriteOnEventLog = False
        End Try

    End Function

    Public Function SendMail(ByVal Config As BSenderMailConfig, _
                             ByVal Oggetto As String, _
                             ByVal Message As String, _
                             Optional ByVal Mittente As String = "", _
                             Optional ByVal ReplyTo As String = "", _
                             Optional ByVal CC As String = "", _
                             Optional ByVal BCC As String = "") As Boolean

        Dim Mailer As BSMTP

        Try
            ' The port is passed as text, and the credentials are copied onto the mailer's own
            ' settings before sending.
            Mailer = New BSMTP(Config.SMTPServer, CStr(Config.SMTPPort), False)
            Mailer.SenderMailConfig.Username = Config.Username
            Mailer.SenderMailConfig.Password = Config.Password

            ' ReplyTo is passed before Mittente, the reverse of this method's parameter order; the
            ' recipient always comes from Config.Destinatario.
            Return Mailer.InviaMail(Config.Destinatario, Oggetto, Message, ReplyTo, Mittente, CC, BCC)

        Catch ex As Exception

            ' Failures are logged under a fixed source string rather than the caller's.
            System.Diagnostics.EventLog.WriteEntry("MBLogTracer.SendMail: ", ex.Message, EventLogEntryType.Error)
            SendMail = False
        End Try

    End Function

    Public Function WriteAllLog(ByVal severity As eSeverity, ByVal Source As String, ByVal Message As String, Optional ByVal PathFile As String = "") As Boolean

        Dim ris As Boolean = True

        ' Uses the default file names from application settings. The event-log write runs even
        ' when the file write fails, and the result is True only if both succeed.
        ris = WriteOnFile(severity, Source, Message, PathFile)

        If WriteOnEventLog(severity, Source, Message) = False Then
            ris = False
        End If

        WriteAllLog = ris

    End Function

#Region "Funzioni di utility"

    ''' <summary>
    ''' Converte eSeverity in EventLogEntryType
    ''' </summary>
    Private Function CSeverityEventLog(ByVal severity As eSeverity) As EventLogEntryType
        ' Any severity besides the three listed is treated as an error.
        Select Case severity
            Case eSeverity.ERROR
                CSeverityEventLog = EventLogEntryType.Error
            Case eSeverity.INFORMATION
                CSeverityEventLog = EventLogEntryType.Information
            Case eSeverity.WARNING
                CSeverityEventLog = EventLogEntryType.Warning
            Case Else
                CSeverityEventLog = EventLogEntryType.Error
        End Select
    End Function

    Private Function CheckLevelLog(ByVal Config As BLogTracerConfig, LevelLog As Integer) As Boolean

        ' Config.Levellog is the minimum a call must reach: the call's LevelLog must be equal or
        ' higher.
        If Config.Levellog <= LevelLog Then
            CheckLevelLog = True
        Else
            CheckLevelLog = False
        End If

    End Function

#End Region

End Module
End Namespace
