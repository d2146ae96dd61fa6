' Sends an e-mail whose recipients, subject, body and attachments are kept as properties on the
' instance. InviaMail overwrites those properties with any non-empty arguments, then picks a route
' by SenderMailConfig.SenderType: an SmtpClient send (sync or async), a stored procedure on Cnn,
' or an always-failing CDO stub. Failures are not thrown to the caller; they are wrapped as
' Exception objects in ExceptionList, and the methods return False. Cnn must be set before using
' the SQL route or the database-mail profile methods. Dispose releases the SmtpClient and clears
' the lists.
Imports System
Imports System.Net.Mail
Imports System.Data
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports EllaNix.BData

Namespace BMail
	Public Class BSMTP
		Implements IDisposable

#Region "Public Constants Stored Procedures"
		''' <summary>
		''' Stored procedure names passed to Cnn with CommandType.StoredProcedure. The Active
		''' procedure serves both for switching and for reading the state.
		''' </summary>
		Private Const K_SP_SYSMAIL_ACTIVE = "BSP_sysMail_Active"
		Private Const K_SP_SYSMAIL_INSERT = "BSP_sysMail_INSERT"
		Private Const K_SP_SYSMAIL_DELETE = "BSP_sysMail_DELETE"
		Private Const K_SP_SYSMAIL_SELECT = "BSP_sysMail_SELECT"
		Private Const K_SP_SYSMAIL_SENDMAIL = "BSP_sysSendMail"           'Procedura di invio; 
#End Region

#Region "Private Variables"
		Private disposedValue As Boolean
#End Region

#Region "New & Dispose"
		''' <summary>
		''' Shared by the server/port constructors. The config gets empty username and password, and
		''' the SmtpClient is bound to the config's server and port.
		''' </summary>
		Private Sub _New(SMTPServer As String, SMTPServerPort As String, SMTPUsername As String, SMTPPassword As String, SSL As Boolean)
			SenderMailConfig = New BSenderMailConfig(SMTPServer, SMTPServerPort, SMTPUsername, SMTPPassword, SSL, "")

			Destinatari = New List(Of String)
			Cc = New List(Of String)
			BCc = New List(Of String)
			Allegati = New List(Of String)

			SMTP = New SmtpClient(SenderMailConfig.SMTPServer, SenderMailConfig.SMTPPort)
		End Sub

		Public Sub New(SMTPServer As String, SMTPServerPort As String)
			Me._New(SMTPServer, SMTPServerPort, "", "", False)
		End Sub
		Public Sub New(SMTPServer As String, SMTPServerPort As String, SSL As Boolean)
			Me._New(SMTPServer, SMTPServerPort, "", "", SSL)
		End Sub
		''' <summary>
		''' SenderConfig is used as given and must not be Nothing, because its SMTPServer is read
		''' right away.
		''' </summary>
		Public Sub New(SenderConfig As BSenderMailConfig)
			MyBase.New()
			Me.SenderMailConfig = SenderConfig

			Destinatari = New List(Of String)
			Cc = New List(Of String)
			BCc = New List(Of String)
			Allegati = New List(Of String)

			SMTP = New SmtpClient(SenderMailConfig.SMTPServer, SenderMailConfig.SMTPPort)
		End Sub

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			' Only the first call releases anything; later calls just set the flag again. The
			' disposing argument is not checked.
			If Not Me.disposedValue Then
				If Me.SMTP IsNot Nothing Then
					Me.SMTP.Dispose()
					Me.SMTP = Nothing
				End If
				Me.Allegati = Nothing
				Me.Destinatari = Nothing
				Me.Cc = Nothing
				Me.BCc = Nothing
				Me.ExceptionList = Nothing
			End If
			Me.disposedValue = True
		End Sub

		' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Non modificare questo codice. Inserire il codice di pulitura in 'Dispose(disposing As Boolean)'.
			Dispose(disposing:=True)
			GC.SuppressFinalize(Me)
		End Sub

#End Region


#Region "Properties"
		''' <summary>
		''' Set True by SendCompletedCallback when an asynchronous send ends, whatever the outcome.
		''' </summary>
		Private Property mailSent As Boolean = False

		Public Property SenderMailConfig As BSenderMailConfig

		''' <summary>
		''' Needed by SendMailSQL and by the profile methods, which return False or Nothing while it
		''' is unset. Its parameter collection is shared, so every method clears it first.
		''' </summary>
		Public Property Cnn As EllaNix.BData.BConnection

		Public Property SMTP As SmtpClient

		Public Property Destinatari As List(Of String)

		Public Property Cc As List(Of String)

		Public Property BCc As List(Of String)

		Public Property ReplyTo As String = ""

		Public Property AliasMittente As String = ""

		Public Property Oggetto As String = ""

		Public Property Body As String = ""

		Public Property Allegati As List(Of String)

		Public Property AsyncCall As Boolean = False

		''' <summary>
		''' Created lazily by AddException and cleared at the start of each InviaMail. It also
		''' receives plain status messages from the async callback, not only errors.
		''' </summary>
		Public Property ExceptionList As List(Of Exception)

		''' <summary>
		''' Value returned by the send procedure. -1 is treated as failure.
		''' </summary>
		Public Property MailItem_ID As Integer

#End Region

		Public Function InviaMail(Optional Destinatario As String = "", Optional Oggetto As String = "", Optional Body As String = "", Optional ReplyTo As String = "", Optional AliasMittente As String = "", Optional Cc As String = "", Optional BCc As String = "") As Boolean
			Try
				If Me.ExceptionList IsNot Nothing Then
					Me.ExceptionList.Clear()
				End If

				If ReplyTo <> "" Then
					Me.ReplyTo = ReplyTo
				End If
				If AliasMittente <> "" Then
					Me.AliasMittente = AliasMittente
				End If
				If Destinatario <> "" Then
					Me.Destinatari = LoadEmail(Destinatario)
				End If
				If Oggetto <> "" Then
					Me.Oggetto = Oggetto
				End If
				If Body <> "" Then
					Me.Body = Body
				End If
				If Cc <> "" Then
					Me.Cc = LoadEmail(Cc)
				End If
				If BCc <> "" Then
					Me.BCc = LoadEmail(BCc)
				End If

				Select Case SenderMailConfig.SenderType
					Case BSenderMailConfig.eSenderType.eCDOMicrosoft
						Return SendMailCDO()

					Case BSenderMailConfig.eSenderType.eNETMail
						Return SendMailNET(AsyncCall)

					Case BSenderMailConfig.eSenderType.eSQLSERVER
						Return SendMailSQL()

					Case Else
						Return False
				End Select
			Catch ex As Exception
				' Catches errors raised before dispatch, such as a SenderMailConfig that is
				' Nothing.
				Dim ErrorMessage As String

				ErrorMessage = "Errore invio Mail - [" + ex.Source + " - " + ex.Message + "]"
				Me.AddException(ErrorMessage)
				Return False
			End Try
		End Function

		''' <summary>
		''' Cancels a pending SendAsync; SendCompletedCallback then sees e.Cancelled.
		''' </summary>
		Public Sub AnnullaInvioEmailNET()
			If Me.SMTP IsNot Nothing Then
				Me.SMTP.SendAsyncCancel()
			End If
		End Sub

		Public Sub ActiveDBMail(Optional Enable As Boolean = True)
			If Me.Cnn IsNot Nothing Then
				Me.Cnn.ClearParameter()
				Me.Cnn.AddParameter("@Active", Enable)
				Me.Cnn.ExecuteNonQuery(K_SP_SYSMAIL_ACTIVE, CommandType.StoredProcedure, 30)
			End If
		End Sub

		Public Function StateDBMail() As Boolean
			Dim DT As DataTable = Nothing

			If Me.Cnn IsNot Nothing Then
				Me.Cnn.ClearParameter()
				Me.Cnn.AddParameter("@State", 1)
				DT = Me.Cnn.ApriDT(K_SP_SYSMAIL_ACTIVE, CommandType.StoredProcedure, 30, True)
				If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
					Return DT.Rows(0)("Config_Value")
				End If
			End If
			Return False
		End Function

		''' <summary>
		''' The config's Username serves as account description, account e-mail and SMTP username.
		''' The result is True when the procedure reports a non-zero affected count.
		''' </summary>
		Public Function CreaProfiloDBMail() As Boolean
			If Me.Cnn Is Nothing Then Return False

			Me.Cnn.ClearParameter()
			Me.Cnn.AddParameter("@NOMEPROFILO", Me.SenderMailConfig.NomeProfilo)
			Me.Cnn.AddParameter("@DESCRIZIONEPROFILO", Me.SenderMailConfig.DescrizioneProfilo)
			Me.Cnn.AddParameter("@NomeAccount", Me.SenderMailConfig.NomeAccount)
			Me.Cnn.AddParameter("@DescrizioneAccount", Me.SenderMailConfig.Username)
			Me.Cnn.AddParameter("@EmailAccount", Me.SenderMailConfig.Username)
			Me.Cnn.AddParameter("@AliasEmailAccount", Me.AliasMittente)
			Me.Cnn.AddParameter("@ReplyTo", Me.ReplyTo)
			Me.Cnn.AddParameter("@SMTPServer", Me.SenderMailConfig.SMTPServer)
			Me.Cnn.AddParameter("@SMTPPort", Me.SenderMailConfig.SMTPPort)
			Me.Cnn.AddParameter("@SMTPUsername", Me.SenderMailConfig.Username)
			Me.Cnn.AddParameter("@SMTPPassword", Me.SenderMailConfig.Password)
			Me.Cnn.AddParameter("@SMTPSSL", Me.SenderMailConfig.SSL)

			Return (Me.Cnn.ExecuteNonQuery(K_SP_SYSMAIL_INSERT, CommandType.StoredProcedure, 30) <> 0)
		End Function

		Public Function EliminaProfiloDBMail() As Boolean
			If Me.Cnn Is Nothing Then Return False

			Me.Cnn.ClearParameter()
			Me.Cnn.AddParameter("@NOMEPROFILO", Me.SenderMailConfig.NomeProfilo)
			Me.Cnn.AddParameter("@NomeAccount", Me.SenderMailConfig.NomeAccount)

			Return (Me.Cnn.ExecuteNonQuery(K_SP_SYSMAIL_DELETE, CommandType.StoredProcedure, 30) <> 0)
		End Function

		Public Function GetProfiloDBMail() As DataTable
			If Me.Cnn Is Nothing Then Return Nothing

			Return Me.Cnn.ApriDT(K_SP_SYSMAIL_SELECT, CommandType.StoredProcedure, 30, True)
		End Function

		''' <summary>
		''' Wraps the text in a new Exception so callers read a single list type. It always returns
		''' True.
		''' </summary>
		Private Function AddException(ErrorMessage As String) As Boolean
			If Me.ExceptionList Is Nothing Then Me.ExceptionList = New List(Of Exception)
			Me.ExceptionList.Add(New Exception(ErrorMessage))
			Return True
		End Function

		''' <summary>
		''' Always fails, recording a message, so the CDO sender type never sends.
		''' </summary>
		Private Function SendMailCDO() As Boolean
			Dim ErrorMessage As String = ""

			ErrorMessage = "Not implemented into EllaNixFrameworkCore"
			Me.AddException(ErrorMessage)

			Return False
		End Function

		''' <summary>
		''' Credentials and SSL are reapplied from the config on every call. The client is rebuilt
		''' if it was cleared.
		''' </summary>
		Private Function SendMailNET(Optional Asyncr As Boolean = False) As Boolean
			Dim mail As MailMessage = Nothing

			Try
				' 'Indico l'host di posta
				If Me.SMTP Is Nothing Then
					Me.SMTP = New SmtpClient(SenderMailConfig.SMTPServer, SenderMailConfig.SMTPPort)
				End If

				Me.SMTP.EnableSsl = SenderMailConfig.SSL
				Me.SMTP.Credentials = New System.Net.NetworkCredential(SenderMailConfig.Username, SenderMailConfig.Password)

				' 'Creo un nuovo messaggio
				mail = New System.Net.Mail.MailMessage()
				' 'Valorizzo i campi
				If Me.ReplyTo <> "" Then mail.ReplyToList.Add(Me.ReplyTo)
				' The sender address is the configured Username, with AliasMittente as its display
				' name.
				mail.From = New MailAddress(SenderMailConfig.Username, Me.AliasMittente)
				If Me.Destinatari Is Nothing Then
					Me.AddException("Destinatari non specificati")
					Return False
				Else
					For Each TrueDest As String In Me.Destinatari
						If TrueDest <> "" Then mail.[To].Add(TrueDest)
					Next
				End If
				If Me.Cc IsNot Nothing AndAlso Me.Cc.Count > 0 Then
					For Each TrueCc As String In Me.Cc
						If TrueCc <> "" Then mail.CC.Add(TrueCc)
					Next
				End If
				If Me.BCc IsNot Nothing AndAlso Me.BCc.Count > 0 Then
					For Each TrueBcc As String In Me.BCc
						If TrueBcc <> "" Then mail.Bcc.Add(TrueBcc)
					Next
				End If
				If Me.Allegati IsNot Nothing AndAlso Me.Allegati.Count > 0 Then
					For Each TrueAtt As String In Me.Allegati
						' A missing file is recorded, but the message is still sent without it.
						If System.IO.File.Exists(TrueAtt) Then
							mail.Attachments.Add(New System.Net.Mail.Attachment(TrueAtt))
						Else
							Me.AddException("Allegato " + TrueAtt + " non trovato.")
						End If
					Next
				End If
				mail.Subject = Me.Oggetto
				' 'Devo specificare che il MessageBody sarà in formato Html
				mail.IsBodyHtml = True
				' 'Scrivo il contenuto del messaggio
				mail.Body = Me.FormattaTestoEmail(Me.Body)

				' 'Invio la mail
				If Asyncr Then
					' Removed first so the callback is attached once, however many sends.
					RemoveHandler Me.SMTP.SendCompleted, AddressOf SendCompletedCallback
					AddHandler Me.SMTP.SendCompleted, AddressOf SendCompletedCallback
					' The user token is the sender address, "_" and the first recipient. This
					' requires at least one recipient; an empty list throws, and the Catch records
					' it.
					SMTP.SendAsync(mail, mail.From.Address + "_" + Me.Destinatari(0))
				Else
					Me.SMTP.Send(mail)
				End If

				Return True
			Catch ex As SmtpFailedRecipientsException
				Dim ErrorMessage As String

				ErrorMessage = "Errore invio Mail - [" + ex.Source + " - " + ex.Message + "]"
				Me.AddException(ErrorMessage)

				Return False
			Catch ex As Exception
				Dim ErrorMessage As String

				ErrorMessage = "Errore invio Mail - [" + ex.Source + " - " + ex.Message + "]"
				Me.AddException(ErrorMessage)

				Return False
			Finally
				' An asynchronous send still reads the message after this returns.
				If mail IsNot Nothing AndAlso Not Asyncr Then
					mail.Dispose()
				End If
			End Try
		End Function

		''' <summary>
		''' Lists are sent as strings with a ';' after each entry: ["a","b"] becomes "a;b;". An
		''' empty list omits the parameter, leaving the procedure's own default.
		''' </summary>
		Private Function SendMailSQL() As Boolean
			Dim Strlst As String = ""

			Try
				If Me.Cnn Is Nothing Then
					Me.AddException("Proprieta Connection is nothing")
					Return False
				End If

				Me.Cnn.ClearParameter()
				Me.Cnn.AddParameter("@NomeProfilo", Me.SenderMailConfig.NomeProfilo)
				Me.Cnn.AddParameter("@Mittente", Me.SenderMailConfig.Username)

				Strlst = ""
				For Each TrueDest As String In Me.Destinatari
					Strlst += TrueDest + ";"
				Next
				If Strlst <> "" Then
					Me.Cnn.AddParameter("@Destinatari", Strlst)
				End If
				Strlst = ""
				If Me.Cc IsNot Nothing Then
					For Each TrueCc As String In Me.Cc
						Strlst += TrueCc + ";"
					Next
					If Strlst <> "" Then
						Me.Cnn.AddParameter("@Destinatari_Cc", Strlst)
					End If
				End If
				Strlst = ""
				If Me.BCc IsNot Nothing Then
					For Each TrueBcc As String In Me.BCc
						Strlst += TrueBcc + ";"
					Next
					If Strlst <> "" Then
						Me.Cnn.AddParameter("@Destinatari_BCc", Strlst)
					End If
				End If

				If Me.ReplyTo <> "" Then
					Me.Cnn.AddParameter("@ReplyTo", Me.ReplyTo)
				End If
				Me.Cnn.AddParameter("@Oggetto", Me.Oggetto)
				Me.Cnn.AddParameter("@Testo", Me.FormattaTestoEmail(Me.Body))

				' Attachments get a leading ';' that is then cut off: c:\a.txt and c:\b.txt give
				' "c:\a.txt;c:\b.txt". Missing files are left out and recorded.
				Strlst = ""
				If Me.Allegati IsNot Nothing Then
					For Each TrueAtt As String In Me.Allegati
						If System.IO.File.Exists(TrueAtt) Then
							Strlst += ";" + TrueAtt
						Else
							' 'ATTENZIONE: SE UN FILE NON E' TROVATO SI POTREBBE OMETTERE E INVIARE LA MAIL...
							Me.AddException("File non allegato. Allegato " + TrueAtt + " non trovato.")
						End If
					Next
					If Strlst <> "" Then
						Strlst = Strlst.Substring(1)
						Me.Cnn.AddParameter("@Allegati", Strlst)
					End If
				End If

				' The scalar is converted implicitly to Integer. A null or non-numeric result
				' throws and is caught below.
				Me.MailItem_ID = Me.Cnn.ExecuteScalar(K_SP_SYSMAIL_SENDMAIL, CommandType.StoredProcedure, 30)

				If Me.MailItem_ID <> -1 Then
					Return True
				Else
					Return False
				End If
			Catch ex As SmtpFailedRecipientsException
				Dim ErrorMessage As String

				ErrorMessage = "Errore invio Mail - [" + ex.Source + " - " + ex.Message + "]"
				Me.AddException(ErrorMessage)

				Return False
			Catch ex As Exception
				Dim ErrorMessage As String

				ErrorMessage = "Errore invio Mail - [" + ex.Source + " - " + ex.Message + "]"
				Me.AddException(ErrorMessage)

				Return False
			End Try
		End Function

		''' <summary>
		''' Only CR+LF pairs become &lt;br /&gt;; a lone LF is kept as is. The text is not
		''' HTML-encoded, so any markup in it passes through. For example, "Ciao" CR LF "Mondo"
		''' becomes "&lt;span&gt;Ciao&lt;br /&gt;Mondo&lt;/span&gt;" inside the page wrapper.
		''' </summary>
		Private Function FormattaTestoEmail(ByVal CorpoEmail As String) As String
			Dim Html As String = "<html><head></head><body><span>{0}</span></body></html>"

			Dim sEmailBody As String = CorpoEmail.Replace(ControlChars.CrLf, "<br />")

			Return String.Format(Html, sEmailBody)
		End Function

		Private Function LoadEmail(StrEmail As String) As List(Of String)
			If StrEmail <> "" Then
				Return StrEmail.Split(";").ToList
			Else
				Return New List(Of String)
			End If
		End Function

		''' <summary>
		''' A failure adds two entries, the full error and a short summary. A cancel or a success
		''' adds one entry.
		''' </summary>
		Private Sub SendCompletedCallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)

			Dim token As String = CStr(e.UserState)
			Dim msg As String = ""

			If (e.Cancelled) Then
				msg = String.Format("[{0}] Invio email annullato.", token)
			ElseIf Not (e.Error Is Nothing) Then
				msg = String.Format("[{0}] {1}", token, e.Error.ToString())
				Me.AddException(msg)
				msg = String.Format("[{0}] Invio email non riuscito.", token)
			Else
				msg = String.Format("[{0}] Messaggio inviato.", token)
			End If

			Me.AddException(msg)
			Me.mailSent = True
		End Sub

	End Class
End Namespace
