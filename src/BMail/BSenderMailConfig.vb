' Carries the SMTP server, port, credentials and recipient that SendMail copies into a mailer,
' plus profile and sender-type settings that SendMail does not read.
Namespace BMail
Public Class BSenderMailConfig


    Public Enum eSenderType As Byte
        eCDOMicrosoft = 0
        eNETMail = 1
        eSQLSERVER = 2
    End Enum

    Public Property SMTPServer As String = ""
    ''' <summary>
    ''' -1 marks an unset port; SendMail passes it on as the text "-1".
    ''' </summary>
    Public Property SMTPPort As Integer = -1
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property SSL As Boolean = False
    Public Property Destinatario As String = ""
    Public Property SenderType As eSenderType = eSenderType.eNETMail
    Public Property NomeProfilo As String = "EllaNixFramework"
    Public Property DescrizioneProfilo As String = ""
    Public Property NomeAccount As String = ""

    Public Sub New()
        'Senza parametri
    End Sub

    ''' <summary>
    ''' Clears Username and Password, which leaves an unauthenticated configuration; the other
    ''' overload supplies credentials.
    ''' </summary>
    Public Sub New(ByVal SMTPServer As String, ByVal SMTPPort As Integer, Optional ByVal SSL As Boolean = False, Optional Destinatario As String = "")
        Me.SMTPServer = SMTPServer
        Me.SMTPPort = SMTPPort
        Username = ""
        Password = ""
        Me.SSL = SSL
        Me.Destinatario = Destinatario
    End Sub

    ''' <summary>
    ''' Same as the previous overload, but also sets the credentials.
    ''' </summary>
    Public Sub New(ByVal SMTPServer As String, ByVal SMTPPort As Integer, ByVal UserName As String, ByVal Pwd As String, Optional ByVal SSL As Boolean = False, Optional Destinatario As String = "")
        Me.SMTPServer = SMTPServer
        Me.SMTPPort = SMTPPort
        Me.Username = UserName
        Me.Password = Pwd
        Me.SSL = SSL
        Me.Destinatario = Destinatario
    End Sub


End Class
End Namespace
