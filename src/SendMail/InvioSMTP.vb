' Sends the message directly to an SMTP server with System.Net.Mail. InviaMail first rejects a
' missing recipient, subject, sender or server. It then strips one trailing ';' from the recipient
' and sender strings and checks both with EmailAddressCheck before building anything. After that
' it builds a MailMessage, picks HTML or plain text from functions.getMailFormatBySendMailIni, and
' sends it with an SmtpClient on port 25. Every failure returns False with its text in err.
Imports System.Text.RegularExpressions

Namespace SendMail
Public Class InvioSMTP
    Inherits APostino


#Region "Variables"
    Private _from As String = ""
    Private _serverSMTP As String = ""
    Private _user As String = ""
    Private _password As String = ""
#End Region

#Region "Methods"
    ''' <summary>
    ''' Only the sender is trimmed here; the server, user and password are kept as given. A Nothing
    ''' value for Da throws at once.
    ''' </summary>
    Public Sub New(ByVal Da As String, ByVal serverSMTP As String, ByVal User As String, ByVal Password As String)
        _from = Da.Trim()
        _serverSMTP = serverSMTP
        _user = User
        _password = Password
    End Sub
#End Region

    Public Overrides Function InviaMail(Optional ByRef err As String = "") As Boolean
        If MailTo = "" Or Oggetto = "" Then
            err = "Smtp" & vbCrLf & "Mancano dei parametri indispensabili per l'invio della mail."
            Return False
        End If
        If _from = "" Or _serverSMTP = "" Then
            err = "Smtp" & vbCrLf & "Mancano dei parametri indispensabili per il collegamento al server SMTP."
            Return False
        End If
        If MailTo.Trim().EndsWith(";") Then
            MailTo = MailTo.Trim().Substring(0, Len(MailTo.Trim()) - 1)
        End If
        If _from.Trim().EndsWith(";") Then
            _from = _from.Trim().Substring(0, Len(_from.Trim()) - 1)
        End If
        ' The whole recipient string, separators included, is matched against the pattern as one
        ' value.
        If Not (EmailAddressCheck(MailTo.Trim())) Then
            err = "L'indirizzo mail di destinazione '" & MailTo.Trim() & "' non è corretto."
            Return False
        End If
        If Not (EmailAddressCheck(_from)) Then
            err = "L'indirizzo mail del mittente '" & _from.Trim() & "' non è corretto."
            Return False
        End If

        Dim ret As Boolean
        Dim m As System.Net.Mail.MailMessage = Nothing
        Try
            m = New System.Net.Mail.MailMessage

            m.From = New System.Net.Mail.MailAddress(_from)
            For Each a As String In MailTo.Split(";"c)
                If Not String.IsNullOrEmpty(a.Trim) Then
                    m.[To].Add(New System.Net.Mail.MailAddress(a.Trim))
                End If
            Next
            ' CC and CCN may be Nothing or empty: then no CC or BCC recipient is added.
            If Not String.IsNullOrEmpty(CC) Then
                For Each a As String In CC.Split(";"c)
                    If Not String.IsNullOrEmpty(a.Trim) Then
                        m.[CC].Add(New System.Net.Mail.MailAddress(a.Trim))
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(CCN) Then
                For Each a As String In CCN.Split(";"c)
                    If Not String.IsNullOrEmpty(a.Trim) Then
                        m.Bcc.Add(New System.Net.Mail.MailAddress(a.Trim))
                    End If
                Next
            End If
            m.Subject = Oggetto
            Dim f As New SendMail.functions
            Dim formato = f.getMailFormatBySendMailIni()
            ' Only the exact value "html" selects an HTML body, with each CRLF turned into <br>.
            ' Any other value sends the text unchanged as plain text.
            If formato = "html" Then
                m.IsBodyHtml = True
                m.Body = Testo.Replace(vbCrLf, "<br>")
            Else
                m.IsBodyHtml = False
                m.Body = Testo
            End If

            If fileAllegati IsNot Nothing Then
                For Each file As String In fileAllegati
                    If Not String.IsNullOrEmpty(file) Then
                        m.Attachments.Add(New System.Net.Mail.Attachment(file))
                    End If
                Next
            End If

            Dim smtp As New System.Net.Mail.SmtpClient
            smtp.Host = _serverSMTP
            smtp.Port = 25
            ' Credentials are set when either the user or the password is non-empty. Otherwise the
            ' client keeps its default credentials.
            If _user <> "" Or _password <> "" Then
                Dim auth As New System.Net.NetworkCredential(_user, _password)
                smtp.UseDefaultCredentials = False
                smtp.Credentials = auth
            End If
            smtp.Send(m)
            ' The message is disposed on both the success path and the failure path, which also
            ' releases its attachment files.
            m.Dispose()
            ret = True
        Catch ex As Exception
            err = ex.Message
            If m IsNot Nothing Then m.Dispose()
            ret = False
        End Try
        Return ret
    End Function

    Private Function EmailAddressCheck(ByVal emailAddress As String) As Boolean
        Dim pattern As String = "^([a-z0-9_-])+([.a-z0-9_-])*@([a-z0-9-])+(.[a-z0-9-]+)*.([a-z]{2,6})$"
        ' The address is lowercased first, so upper-case letters pass. It must end in 2 to 6
        ' letters.
        Dim emailAddressMatch As Match = Regex.Match(emailAddress.ToLower, pattern)
        If emailAddressMatch.Success Then
            EmailAddressCheck = True
        Else
            EmailAddressCheck = False
        End If
    End Function

End Class
End Namespace
