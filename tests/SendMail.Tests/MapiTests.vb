''' <summary>
''' Runs WindowsLiveMail and Express through SimpleMapi.SendMail and compares the text recorded in
''' an Outbox folder. Display True records dialog mode, and False records direct mode.
''' </summary>
Public Class MapiTests
    <Fact>
    Public Sub WindowsLiveMailWithDisplayRecordsEachRecipientInItsClassAsDialog()
        Using outbox As New Outbox()
            Dim allegato As String = Path.GetTempFileName()
            Dim err As String = ""
            ' Compila's "a;b" MailTo must come out as two separate To recipients, in order.
            Assert.True(Compila(New SendMail.WindowsLiveMail(True), allegato).InviaMail(err), err)
            ' Lines are joined with LF while the body keeps its CRLF, which stays untouched
            ' without a sendmail.ini.
            Assert.Equal(String.Join(vbLf, "Mode: dialog", "Subject: Prova", "To: a@example.com", "To: b@example.com", "CC: c@example.com",
                "BCC: d@example.com", "File: " & allegato, "", "riga uno" & vbCrLf & "riga due"), outbox.Registrato())
        End Using
    End Sub

    <Fact>
    Public Sub ExpressWithoutDisplayRecordsEachRecipientInItsClassAsDirect()
        Using outbox As New Outbox()
            Dim allegato As String = Path.GetTempFileName()
            Dim err As String = ""
            Assert.True(Compila(New SendMail.Express(False), allegato).InviaMail(err), err)
            Assert.Equal(String.Join(vbLf, "Mode: direct", "Subject: Prova", "To: a@example.com", "To: b@example.com", "CC: c@example.com",
                "BCC: d@example.com", "File: " & allegato, "", "riga uno" & vbCrLf & "riga due"), outbox.Registrato())
        End Using
    End Sub

    <Fact>
    Public Sub MissingAttachmentReturnsTheMapiError()
        ' This is the text ErrorText builds for MAPI code 11.
        Dim errore As String = "MAPI" & vbCrLf & "Allegato non trovato. (errore MAPI 11)"
        Dim err As String = ""
        Assert.False(Compila(New SendMail.WindowsLiveMail(False), "/nessun/allegato.txt").InviaMail(err))
        Assert.Equal(errore, err)
        ' Both senders fail alike whatever display is set to, and no Outbox is needed.
        Assert.False(Compila(New SendMail.Express(True), "/nessun/allegato.txt").InviaMail(err))
        Assert.Equal(errore, err)
    End Sub
End Class
