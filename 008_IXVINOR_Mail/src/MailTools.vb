Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Envoi d'un email par SMTP. Le message n'est construit qu'à l'envoi : une adresse ou un serveur
''' erroné fait rendre False à Send, avec le texte de l'erreur dans LastErrorString.
''' </summary>
Public Class MailTools

    Public LastErrorString As String = ""
    ''' <summary>Copie et copie cachée : adresses séparées par ";" ou ","</summary>
    Public CC As String = ""
    Public CCi As String = ""

    Private _From, _To, _Subject, _Body, _Server, _Login, _Password As String
    Private _BodyHTML, _UseSSL As Boolean
    Private _Attachments As IEnumerable(Of String)
    Private _Message As MailMessage = Nothing
    Private _Client As SmtpClient = Nothing

    ''' <param name="pTo">Destinataires séparés par ";" ou ","</param>
    ''' <param name="pServer">Serveur SMTP, éventuellement suivi de ":port"</param>
    ''' <param name="pLogin">Vide : pas d'authentification</param>
    ''' <param name="pBodyHTML">Corps du message en HTML</param>
    ''' <param name="pAttachments">Chemins des pièces jointes, ou Nothing</param>
    Public Sub New(ByVal pFrom As String, ByVal pTo As String, ByVal pSubject As String, ByVal pBody As String, ByVal pServer As String, ByVal pLogin As String, ByVal pPassword As String, ByVal pBodyHTML As Boolean, ByVal pAttachments As IEnumerable(Of String), ByVal pUseSSL As Boolean)
        _From = pFrom : _To = pTo : _Subject = pSubject : _Body = pBody
        _Server = pServer : _Login = pLogin : _Password = pPassword
        _BodyHTML = pBodyHTML : _Attachments = pAttachments : _UseSSL = pUseSSL
    End Sub

    ''' <summary>Envoie le message ; pRelease libère ensuite le message et ses pièces jointes (Release)</summary>
    Public Function Send(ByVal pRelease As Boolean) As Boolean
        Try
            _Message = New MailMessage()
            _Message.From = New MailAddress(_From)
            For Each sTo As String In _To.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                _Message.To.Add(sTo.Trim)
            Next
            For Each sTo As String In CC.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                _Message.CC.Add(sTo.Trim)
            Next
            For Each sTo As String In CCi.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                _Message.Bcc.Add(sTo.Trim)
            Next
            _Message.Subject = _Subject
            _Message.Body = _Body
            _Message.IsBodyHtml = _BodyHTML
            If _Attachments IsNot Nothing Then
                For Each sPath As String In _Attachments
                    _Message.Attachments.Add(New Attachment(sPath))
                Next
            End If

            Dim sHost() As String = _Server.Split(":"c)
            _Client = New SmtpClient(sHost(0), If(sHost.Length > 1, CInt(sHost(1)), 25))
            _Client.EnableSsl = _UseSSL
            If _Login <> "" Then _Client.Credentials = New NetworkCredential(_Login, _Password)
            _Client.Send(_Message)
            LastErrorString = ""
            Return True
        Catch ex As Exception
            LastErrorString = ex.Message & If(ex.InnerException IsNot Nothing, " (" & ex.InnerException.Message & ")", "")
            Return False
        Finally
            If pRelease Then Release()
        End Try
    End Function

    ''' <summary>Libère le message (et les fichiers joints qu'il tient ouverts) et la connexion SMTP</summary>
    Public Sub Release()
        ' Mono's MailMessage.Dispose leaves the attached files open: they are closed first.
        If _Message IsNot Nothing Then _Message.Attachments.Dispose() : _Message.Dispose() : _Message = Nothing
        If _Client IsNot Nothing Then _Client.Dispose() : _Client = Nothing
    End Sub

End Class
