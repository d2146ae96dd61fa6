Namespace BConstants
    ''' <summary>
    ''' Values are key names looked up in the application configuration; changing a string breaks
    ''' matching with existing configuration files.
    ''' </summary>
    Public Module BConstants

        'Keys che sono utilizzati nel file di configurazione del progetto appicativo   .config
        '# CONFIGURAZIONE DI B_ArtsFramework
        Public Const K_FILELOG As String = "B_ArtsFramework_FileLog"
        Public Const K_FILEEVENT As String = "B_ArtsFramework_FileEvent"
        Public Const K_WSREPORTINGSERVER2005 As String = "B_ArtsFramework_BReportService2005_ReportingService2005"

        '#Se il valore successivo è a True vengono utilizzate le tabelle d'appoggio e le procedure migrate sul server di sviluppo
        Public Const K_WebSiteUseDB As String = "WebSiteUseDB"

        ''' <summary>
        ''' Full connection string key, alongside the separate server, database, user and password
        ''' keys below.
        ''' </summary>
        Public Const K_CnnStr As String = "CnnStr"

        Public Const K_DBApplication As String = "DBApplication"
        Public Const K_NomeServerDBApplication As String = "NomeServerDBApplication"
        Public Const K_UserNameDBApp As String = "UserNameDBApp"
        Public Const K_PwdDBApp As String = "PwdDBApp"

        '#DB Di Sessione Website
        Public Const K_ViewStateOnDB As String = "ViewStateOnDB"
        ''' <summary>
        ''' Connection string and timeout for the session database, used together with
        ''' K_ViewStateOnDB.
        ''' </summary>
        Public Const K_ViewStateCnnStr As String = "ViewStateCnnStr"
        Public Const K_ViewStateTimeOut As String = "ViewStateTimeOut"

        '#Non rinominare
        Public Const K_DomainDownload As String = "DomainDownload"
        Public Const K_UserDownload As String = "UserDownload"
        Public Const K_PasswordDownload As String = "PasswordDownload"

        Public Const K_NomeServerReport As String = "NomeServerReport"

        '# Gestione OffLine
        Public Const K_OffLine As String = "OffLine"
        Public Const K_MsgOffLine As String = "MsgOffLine"

        '# SE il valore successivo è a True viene eseguito il codice per reimpostare il DB al valore del Model *** SVILUPPO ****
        Public Const K_INITDB As String = "INITDB"

        '# GestioneUtenti
        Public Const K_GestioneUtenti As String = "GestioneUtenti"
        ''' <summary>
        ''' Login settings; K_AuthType sits next to the user management switch and the initial
        ''' authentication flag.
        ''' </summary>
        Public Const K_AutenticazioneIniziale As String = "AutenticazioneIniziale"
        Public Const K_AuthType As String = "AuthType"

        '#Parametri gestione LOG su MSDESTOP
        Public Const K_WriteErrorOnEventLog As String = "WriteErrorOnEventLog"
        Public Const K_WriteErrorOnDB As String = "WriteErrorOnDB"

        '#PArametri mail su errore
        Public Const K_SendMailOnError As String = "SendMailOnError"
        ''' <summary>
        ''' Sender, recipient, SMTP server, port and credentials for error mail, used with
        ''' K_SendMailOnError.
        ''' </summary>
        Public Const K_SendMailOnErrorFrom As String = "SendMailOnErrorFrom"
        Public Const K_SendMailOnErrorTo As String = "SendMailOnErrorTo"
        Public Const K_SendMailOnErrorSMTPServer As String = "SendMailOnErrorSMTPServer"
        Public Const K_SendMailOnErrorSMTPPort As String = "SendMailOnErrorSMTPPort"
        Public Const K_SendMailOnErrorUserName As String = "SendMailOnErrorUserName"
        Public Const K_SendMailOnErrorPassword As String = "SendMailOnErrorPassword"

        '#NON RINOMINARE - Gestione Load degli asax. Se True entra in debug del progetto virtuale
        Public Const K_VS_debug As String = "VS_debug"

        '#PArametri WebSite - #I valori successivi vengono usati per i contenuti del portale
        Public Const K_TitoloWebSite As String = "TitoloWebSite"
        Public Const K_VersioneWebSite As String = "VersioneWebSite"
        Public Const K_Copyright As String = "Copyright"
    End Module
End Namespace
