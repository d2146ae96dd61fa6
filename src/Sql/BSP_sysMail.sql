-- Database mail procedures called by BMail.BSMTP (SenderType eSQLSERVER and the *DBMail
-- methods), for SQL Server with Database Mail. Run in the application's database; the caller's
-- login needs rights on msdb's Database Mail procedures.

CREATE PROCEDURE BSP_sysMail_Active
    @Active BIT = NULL,
    @State INT = NULL
AS
BEGIN
    SET NOCOUNT ON;
    IF @State IS NULL AND @Active IS NOT NULL
    BEGIN
        EXEC sp_configure 'show advanced options', 1;
        RECONFIGURE;
        EXEC sp_configure 'Database Mail XPs', @Active;
        RECONFIGURE;
    END
    SELECT CAST(value_in_use AS BIT) AS Config_Value
    FROM sys.configurations
    WHERE name = 'Database Mail XPs';
END
GO

CREATE PROCEDURE BSP_sysMail_INSERT
    @NOMEPROFILO SYSNAME,
    @DESCRIZIONEPROFILO NVARCHAR(256) = NULL,
    @NomeAccount SYSNAME,
    @DescrizioneAccount NVARCHAR(256) = NULL,
    @EmailAccount NVARCHAR(128),
    @AliasEmailAccount NVARCHAR(128) = NULL,
    @ReplyTo NVARCHAR(128) = NULL,
    @SMTPServer SYSNAME,
    @SMTPPort INT = 25,
    @SMTPUsername NVARCHAR(128) = NULL,
    @SMTPPassword NVARCHAR(128) = NULL,
    @SMTPSSL BIT = 0
AS
BEGIN
    EXEC msdb.dbo.sysmail_add_account_sp
        @account_name = @NomeAccount, @email_address = @EmailAccount,
        @display_name = @AliasEmailAccount, @replyto_address = @ReplyTo,
        @description = @DescrizioneAccount, @mailserver_name = @SMTPServer, @port = @SMTPPort,
        @username = @SMTPUsername, @password = @SMTPPassword, @enable_ssl = @SMTPSSL;
    EXEC msdb.dbo.sysmail_add_profile_sp
        @profile_name = @NOMEPROFILO, @description = @DESCRIZIONEPROFILO;
    EXEC msdb.dbo.sysmail_add_profileaccount_sp
        @profile_name = @NOMEPROFILO, @account_name = @NomeAccount, @sequence_number = 1;
END
GO

CREATE PROCEDURE BSP_sysMail_DELETE
    @NOMEPROFILO SYSNAME,
    @NomeAccount SYSNAME
AS
BEGIN
    EXEC msdb.dbo.sysmail_delete_profile_sp @profile_name = @NOMEPROFILO;
    EXEC msdb.dbo.sysmail_delete_account_sp @account_name = @NomeAccount;
END
GO

CREATE PROCEDURE BSP_sysMail_SELECT
AS
BEGIN
    SET NOCOUNT ON;
    SELECT p.name AS NomeProfilo, p.description AS DescrizioneProfilo,
           a.name AS NomeAccount, a.email_address AS EmailAccount, a.display_name AS AliasEmailAccount,
           a.replyto_address AS ReplyTo, s.servername AS SMTPServer, s.port AS SMTPPort,
           s.username AS SMTPUsername, s.enable_ssl AS SMTPSSL
    FROM msdb.dbo.sysmail_profile p
    JOIN msdb.dbo.sysmail_profileaccount pa ON pa.profile_id = p.profile_id
    JOIN msdb.dbo.sysmail_account a ON a.account_id = pa.account_id
    JOIN msdb.dbo.sysmail_server s ON s.account_id = a.account_id;
END
GO

-- Returns the new mail item id, or -1 when Database Mail refused the message.
CREATE PROCEDURE BSP_sysSendMail
    @NomeProfilo SYSNAME,
    @Mittente NVARCHAR(128) = NULL,
    @Destinatari NVARCHAR(MAX) = NULL,
    @Destinatari_Cc NVARCHAR(MAX) = NULL,
    @Destinatari_BCc NVARCHAR(MAX) = NULL,
    @ReplyTo NVARCHAR(128) = NULL,
    @Oggetto NVARCHAR(255) = NULL,
    @Testo NVARCHAR(MAX) = NULL,
    @Allegati NVARCHAR(MAX) = NULL
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @ID INT = -1, @Esito INT;
    BEGIN TRY
        EXEC @Esito = msdb.dbo.sp_send_dbmail
            @profile_name = @NomeProfilo, @from_address = @Mittente,
            @recipients = @Destinatari, @copy_recipients = @Destinatari_Cc,
            @blind_copy_recipients = @Destinatari_BCc, @reply_to = @ReplyTo,
            @subject = @Oggetto, @body = @Testo, @body_format = 'HTML',
            @file_attachments = @Allegati, @mailitem_id = @ID OUTPUT;
        IF @Esito <> 0 SET @ID = -1;
    END TRY
    BEGIN CATCH
        SET @ID = -1;
    END CATCH
    SELECT ISNULL(@ID, -1);
END
GO
