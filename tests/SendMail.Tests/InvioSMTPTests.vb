Public Class InvioSMTPTests
    <Fact>
    Public Sub DeliversEveryRecipientSubjectHtmlBodyAndAttachment()
        Dim allegato As String = Path.GetTempFileName()
        File.WriteAllText(allegato, "contenuto allegato")
        ' No port is passed to InvioSMTP, so this test passes only if it connects on port 25.
        Using ini As New SendMailIni("[impostazioni]", "formatomail=html", "[/impostazioni]"), server As New SmtpListener(25)
            Dim postino As New SendMail.InvioSMTP("mittente@example.com", "127.0.0.1", "", "")
            postino.MailTo = "dest@example.com;altro@example.com"
            postino.CC = "uno@example.com;due@example.com"
            postino.CCN = "nascosto@example.com"
            postino.Oggetto = "Prova SMTP"
            postino.Testo = "riga uno" & vbCrLf & "riga due"
            postino.fileAllegati = New List(Of String) From {allegato}
            Dim err As String = ""
            Assert.True(postino.InviaMail(err), err)

            ' Each ';'-separated address of MailTo, CC and CCN must get its own RCPT TO, CCN
            ' included.
            For Each a As String In {"dest", "altro", "uno", "due", "nascosto"}
                Assert.Contains("RCPT TO:<" & a & "@example.com>", server.Received())
            Next
            Dim m As MimeKit.MimeMessage = server.Message()
            Assert.Equal("Prova SMTP", m.Subject)
            ' Both CC addresses must appear in the header in their given order.
            Assert.Equal({"uno@example.com", "due@example.com"}, m.Cc.Mailboxes.Select(Function(x) x.Address))
            ' With formatomail=html, the CRLF in Testo becomes <br>.
            Assert.Equal("riga uno<br>riga due", m.HtmlBody.TrimEnd()) ' Mono ends the part with a line break of its own.
            Dim parte As MimeKit.MimePart = m.Attachments.OfType(Of MimeKit.MimePart)().Single()
            ' The attachment is named by its file name, without the folder.
            Assert.Equal(Path.GetFileName(allegato), parte.FileName)
            Dim contenuto As New MemoryStream()
            parte.Content.DecodeTo(contenuto)
            Assert.Equal("contenuto allegato", Text.Encoding.UTF8.GetString(contenuto.ToArray()))
        End Using

        ' CC and CCN left unset.
        Using server As New SmtpListener(25)
            Dim err As String = ""
            ' Unset CC and CCN must not stop the send; the first listener was disposed, so port 25
            ' is free again.
            Assert.True(New SendMail.InvioSMTP("mittente@example.com", "127.0.0.1", "", "") With {.MailTo = "dest@example.com", .Oggetto = "Prova", .Testo = "testo"}.InviaMail(err), err)
            Assert.Contains("RCPT TO:<dest@example.com>", server.Received())
        End Using
    End Sub

    <Fact>
    Public Sub RefusesMissingRecipientAndInvalidSenderBeforeConnecting()
        Dim err As String = ""
        Dim postino As New SendMail.InvioSMTP("mittente@example.com", "127.0.0.1", "", "") With {.MailTo = "", .Oggetto = "Prova"}
        Assert.False(postino.InviaMail(err))
        ' An empty MailTo fails with this fixed message.
        Assert.Equal("Smtp" & vbCrLf & "Mancano dei parametri indispensabili per l'invio della mail.", err)

        postino = New SendMail.InvioSMTP("mittente non valido", "127.0.0.1", "", "") With {.MailTo = "dest@example.com", .Oggetto = "Prova"}
        Assert.False(postino.InviaMail(err))
        ' This error carries no "Smtp" prefix, unlike the one above.
        Assert.Equal("L'indirizzo mail del mittente 'mittente non valido' non è corretto.", err)
    End Sub
End Class
