Imports EllaNix.BConfigurations
Imports EllaNix.BEnumerations
Imports EllaNix.BLog
Imports EllaNix.BMail

''' <summary>
''' Exercises BLogTracer and BSMTP against the SMTP server, the Maildir folder and Mono's
''' folder-based event log named in the environment, and matches results by a per-test id.
''' </summary>
Public Class LogMailTests

    ''' <summary>The messages the SMTP server (aiosmtpd, Maildir) has received that contain the text.</summary>
    Private Function Ricevute(testo As String) As List(Of String)
        ' Delivery to the Maildir happens after the send returns, so this polls for up to 10
        ' seconds. It returns as soon as one message matches, or returns the list, possibly empty,
        ' once the deadline passes, so a caller's Single() fails instead of hanging.
        Dim fine As Date = Now.AddSeconds(10)
        Do
            ' The path is rebuilt on each pass because the Maildir "new" subfolder, where
            ' delivered messages land, may not exist before the first delivery.
            Dim cartella As String = IO.Path.Combine(Env("ELLANIX_MAILDIR"), "new")
            If IO.Directory.Exists(cartella) Then
                ' Each file is read whole and matched by substring, so the unique id inside the
                ' text is what keeps messages from other tests or runs out.
                Dim l = IO.Directory.GetFiles(cartella).Select(Function(f) IO.File.ReadAllText(f)).Where(Function(m) m.Contains(testo)).ToList()
                If l.Count > 0 OrElse Now > fine Then Return l
            End If
            Threading.Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>Entries of Mono's local event log (MONO_EVENTLOG_TYPE=local:folder) that contain the text.</summary>
    Private Function EventiRegistrati(testo As String) As List(Of String)
        ' The variable has the form "local:" followed by a folder, so cutting off the prefix's
        ' length leaves the folder.
        Dim cartella As String = Env("MONO_EVENTLOG_TYPE").Substring("local:".Length)
        ' The search covers all subfolders, so the layout below the root does not matter. Unlike
        ' Ricevute there is no waiting, because entries are expected to be present once the write
        ' call returns.
        Return IO.Directory.GetFiles(cartella, "*", IO.SearchOption.AllDirectories).Select(Function(f) IO.File.ReadAllText(f)).Where(Function(m) m.Contains(testo)).ToList()
    End Function

    Private Function Smtp() As BSenderMailConfig
        Return New BSenderMailConfig("127.0.0.1", CInt(Env("ELLANIX_SMTP_PORT")), "log@ellanix.it", "", False, "admin@ellanix.it")
    End Function

    ''' <summary>
    ''' Covers WriteLog through a configuration, then the app settings, and then the calls that take
    ''' no configuration. The app settings are written before WriteAllLog runs because WriteAllLog
    ''' takes its file names from them.
    ''' </summary>
    <Fact>
    Sub LoggingAndAppSettings()
        ' The 32-hex-digit id tags this run's log lines, events and mail subjects so that
        ' leftovers from earlier runs never match.
        Dim id As String = Guid.NewGuid().ToString("N")
        ' Only a path is made here: the test never creates the folder, the writes below create it,
        ' and Finally deletes it.
        Dim cartella As String = TempFile("")
        ' With Levellog = 1, the calls that pass level 1 and 2 are written, and the one that
        ' passes 0 is dropped even though it is an ERROR.
        Dim cfg As New BLogTracerConfig With {.PathFileEvents = cartella, .PathFileErrors = IO.Path.Combine(cartella, "err"), .Levellog = 1,
            .WriteOnEventLog = True, .SendMailOnErrors = True, .SenderMailConfig = Smtp(), .OggettoEmail = "Log " & id}
        Try
            Assert.Null(BLogTracer.WriteLog(eSeverity.INFORMATION, "Prova", "info " & id, cfg, 1))
            Assert.Null(BLogTracer.WriteLog(eSeverity.ERROR, "Prova", "errore " & id, cfg, 2))
            Assert.Null(BLogTracer.WriteLog(eSeverity.ERROR, "Prova", "filtrato " & id, cfg, 0))
            ' Only folders were set, so the file names come from the configuration's FileEvents
            ' and FileErrors defaults.
            Dim eventi As String = IO.File.ReadAllText(IO.Path.Combine(cartella, cfg.FileEvents))
            Dim errori As String = IO.File.ReadAllText(IO.Path.Combine(cfg.PathFileErrors, cfg.FileErrors))
            ' The two spaces after the colon are part of the written line format.
            Assert.Contains("[INFORMATION]:  Prova - info " & id, eventi)
            Assert.Contains("[ERROR]:  Prova - errore " & id, eventi)
            Assert.DoesNotContain("filtrato", eventi)
            ' The errors file gets only ERROR entries, while the events file gets every entry that
            ' passes the level filter.
            Assert.DoesNotContain("info", errori)
            Assert.Contains("errore " & id, errori)
            ' WriteOnEventLog adds exactly one event entry for the error.
            Assert.Single(EventiRegistrati("errore " & id))
            ' SendMailOnErrors sends the error with OggettoEmail as its subject, and Single shows
            ' that only one mail went out.
            Dim mail As String = Ricevute("Subject: Log " & id).Single()
            Assert.Contains("errore " & id, mail)
            Assert.Contains("admin@ellanix.it", mail)
            ' A Nothing configuration is reported through the returned list rather than thrown,
            ' even when the level argument is left out.
            Assert.Equal("BLogTracerConfig is nothing", BLogTracer.WriteLog(eSeverity.ERROR, "Prova", "x", Nothing).Single().Message)

            ' App settings of the running program's .config, which WriteOnFile reads for its file names.
            BConfigurationManager.BAppSettings("B_ArtsFramework_FileEvent") = "vecchio.log"
            BConfigurationManager.BAppSettings("B_ArtsFramework_FileEvent") = "app_eventi.log"
            BConfigurationManager.BAppSettings("B_ArtsFramework_FileLog") = "app_errori.log"
            Assert.Equal("app_eventi.log", BConfigurationManager.BAppSettings("B_ArtsFramework_FileEvent"))
            ' A key that is not present reads back as an empty string, not as Nothing.
            Assert.Equal("", BConfigurationManager.BAppSettings("Manca" & id))

            Assert.True(BLogTracer.WriteOnFile(eSeverity.WARNING, "Prova", "file " & id, cartella, "e.log", "v.log"))
            Assert.Contains("[WARNING]:  Prova - file " & id, IO.File.ReadAllText(IO.Path.Combine(cartella, "v.log")))
            Assert.False(IO.File.Exists(IO.Path.Combine(cartella, "e.log")))
            ' This writes straight to the event log, with no configuration at all.
            Assert.True(BLogTracer.WriteOnEventLog(eSeverity.WARNING, "Prova", "evento " & id))
            Assert.Single(EventiRegistrati("evento " & id))

            ' Given only a folder, WriteAllLog uses the app-setting file names, so the ERROR lands
            ' in app_errori.log.
            Assert.True(BLogTracer.WriteAllLog(eSeverity.ERROR, "Prova", "tutto " & id, cartella))
            Assert.Contains("tutto " & id, IO.File.ReadAllText(IO.Path.Combine(cartella, "app_errori.log")))
            ' EntryType 1 is the value of EventLogEntryType.Error, and the field ends with a line
            ' feed.
            Assert.Contains("EntryType: 1" & vbLf, EventiRegistrati("tutto " & id).Single())
            ' With no folder, the file goes to the application folder under the app-setting events
            ' name. It is deleted afterwards so it does not grow across runs.
            Assert.True(BLogTracer.WriteAllLog(eSeverity.INFORMATION, "Prova", "app " & id))
            Dim nellaCartellaApp As String = IO.Path.Combine(BCore.GetApplicationPath(), "app_eventi.log")
            Assert.Contains("app " & id, IO.File.ReadAllText(nellaCartellaApp))
            IO.File.Delete(nellaCartellaApp)

            ' SendMail sends straight away with the configuration and subject it is given,
            ' independent of any log configuration.
            Assert.True(BLogTracer.SendMail(Smtp(), "Diretta " & id, "testo"))
            Assert.Single(Ricevute("Subject: Diretta " & id))
        Finally
            ' The recursive delete also removes the err subfolder and app_errori.log.
            IO.Directory.Delete(cartella, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a synchronous mail with several recipients, a copy, a blind copy and a missing
    ''' attachment, then sends asynchronously, then tries an unsupported sender type.
    ''' </summary>
    <Fact>
    Sub MailOverSmtp()
        Dim id As String = Guid.NewGuid().ToString("N")
        Dim allegato As String = TempFile(".txt")
        IO.File.WriteAllText(allegato, "contenuto allegato")
        Try
            ' This uses the five-argument configuration, without the last argument that Smtp()
            ' passes.
            Dim smtp As New BSMTP(New BSenderMailConfig("127.0.0.1", CInt(Env("ELLANIX_SMTP_PORT")), "mittente@ellanix.it", "", False))
            smtp.Allegati.Add(allegato)
            ' A missing attachment does not stop the send: InviaMail still returns True and
            ' records one exception containing "non trovato".
            smtp.Allegati.Add(allegato & ".manca")
            Assert.True(smtp.InviaMail("a@ellanix.it;b@ellanix.it", "Sincrona " & id, "riga 1" & vbCrLf & "riga 2", "risposta@ellanix.it", "Ufficio", "cc@ellanix.it", "nascosto@ellanix.it"))
            Assert.Contains("non trovato", smtp.ExceptionList.Single().Message)
            Dim mail As String = Ricevute("Subject: Sincrona " & id).Single()
            Assert.Contains("From: ""Ufficio"" <mittente@ellanix.it>", mail)
            Assert.Contains("a@ellanix.it, b@ellanix.it", mail)
            Assert.Contains("Cc: cc@ellanix.it", mail)
            Assert.Contains("Reply-To: risposta@ellanix.it", mail)
            Assert.Contains("nascosto@ellanix.it", mail.Substring(mail.IndexOf("X-RcptTo:")))
            Assert.DoesNotContain("Bcc:", mail)
            Assert.Contains(IO.Path.GetFileName(allegato), mail)

            ' With AsyncCall on, InviaMail returns at once and the outcome is later added to
            ' ExceptionList.
            smtp.AsyncCall = True
            ' The attachment list is cleared so the missing file adds no error to the asynchronous
            ' sends.
            smtp.Allegati.Clear()
            ' Two rounds show that each call starts a fresh ExceptionList: after each send,
            ' exactly one entry is present.
            For i As Integer = 1 To 2
                Assert.True(smtp.InviaMail(Oggetto:="Asincrona " & i & " " & id))
                Dim fine As Date = Now.AddSeconds(10)
                ' This waits up to 10 seconds for the background send to add its success entry.
                While Now < fine AndAlso Not smtp.ExceptionList.Any(Function(e) e.Message.EndsWith("Messaggio inviato."))
                    Threading.Thread.Sleep(20)
                End While
                ' The extra pause gives any further entry time to arrive, so Single proves there
                ' is only one.
                Threading.Thread.Sleep(100)
                Assert.Equal("[mittente@ellanix.it_a@ellanix.it] Messaggio inviato.", smtp.ExceptionList.Single().Message)
                Assert.Single(Ricevute("Subject: Asincrona " & i & " " & id))
            Next


            ' The sender type is changed on the shared configuration object, so it affects the
            ' next InviaMail call.
            smtp.SenderMailConfig.SenderType = BSenderMailConfig.eSenderType.eCDOMicrosoft
            smtp.AsyncCall = False
            ' With no arguments the call fails, and the reason is read from the last entry.
            Assert.False(smtp.InviaMail())
            Assert.Equal("Not implemented into EllaNixFrameworkCore", smtp.ExceptionList.Last().Message)
        Finally
            ' Only the real attachment is deleted, because the ".manca" file never existed.
            IO.File.Delete(allegato)
        End Try
    End Sub

    ''' <summary>
    ''' Covers the Database Mail path first without a connection, then with the ODBC connection from
    ''' Setting().
    ''' </summary>
    <Fact>
    Sub DatabaseMailNeedsSqlServer()
        Dim smtp As New BSMTP(New BSenderMailConfig() With {.SenderType = BSenderMailConfig.eSenderType.eSQLSERVER, .Username = "mittente@ellanix.it"})
        smtp.ActiveDBMail()
        ' ActiveDBMail without a connection leaves ExceptionList as Nothing.
        Assert.Null(smtp.ExceptionList)
        ' Without a connection, the profile helpers report failure only through False or Nothing.
        Assert.False(smtp.StateDBMail())
        Assert.False(smtp.CreaProfiloDBMail())
        Assert.False(smtp.EliminaProfiloDBMail())
        Assert.Null(smtp.GetProfiloDBMail())
        Assert.False(smtp.InviaMail("a@ellanix.it", "Oggetto", "Testo"))
        ' InviaMail is the call that records why it failed.
        Assert.Equal("Proprieta Connection is nothing", smtp.ExceptionList.Single().Message)

        ' Once a connection is set, sending still fails, but now with a send error instead of the
        ' missing-connection message.
        smtp.Cnn = New BData.BConnection(Setting())
        Assert.False(smtp.InviaMail("a@ellanix.it", "Oggetto", "Testo"))
        Assert.Contains("Errore invio Mail", smtp.ExceptionList.Single().Message)
    End Sub
End Class
