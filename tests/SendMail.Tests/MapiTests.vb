Public Class MapiTests
    <Fact>
    Public Sub WindowsLiveMailWithDisplayRecordsEachRecipientInItsClassAsDialog()
        Using outbox As New Outbox()
            Dim allegato As String = Path.GetTempFileName()
            Dim postino As New SendMail.WindowsLiveMail(True)
            postino.MailTo = "a@example.com;b@example.com;"
            postino.CC = "c@example.com"
            postino.Oggetto = "Prova"
            postino.Testo = "testo"
            postino.fileAllegati = New List(Of String) From {allegato}
            Dim err As String = ""
            Assert.True(postino.InviaMail(err), err)
            Assert.Equal(String.Join(vbLf, "Mode: dialog", "Subject: Prova", "To: a@example.com", "To: b@example.com", "CC: c@example.com",
                "File: " & allegato, "", "testo"), outbox.Registrato())
        End Using
    End Sub

    <Fact>
    Public Sub ExpressWithoutDisplayRecordsEachRecipientInItsClassAsDirect()
        Using outbox As New Outbox()
            Dim allegato As String = Path.GetTempFileName()
            Dim postino As New SendMail.Express(False)
            postino.MailTo = "a@example.com;b@example.com"
            postino.CC = "c@example.com"
            postino.CCN = "d@example.com"
            postino.Oggetto = "Prova"
            postino.Testo = "testo"
            postino.fileAllegati = New List(Of String) From {allegato}
            Dim err As String = ""
            Assert.True(postino.InviaMail(err), err)
            Assert.Equal(String.Join(vbLf, "Mode: direct", "Subject: Prova", "To: a@example.com", "To: b@example.com", "CC: c@example.com",
                "BCC: d@example.com", "File: " & allegato, "", "testo"), outbox.Registrato())
        End Using
    End Sub

    <Fact>
    Public Sub MissingAttachmentReturnsTheMapiError()
        Dim mancante As New List(Of String) From {"/nessun/allegato.txt"}
        Dim errore As String = "MAPI" & vbCrLf & "Allegato non trovato. (errore MAPI 11)"
        Dim err As String = ""
        Assert.False(New SendMail.WindowsLiveMail(False) With {.MailTo = "a@example.com", .Oggetto = "Prova", .fileAllegati = mancante}.InviaMail(err))
        Assert.Equal(errore, err)
        Assert.False(New SendMail.Express(True) With {.MailTo = "a@example.com", .Oggetto = "Prova", .fileAllegati = mancante}.InviaMail(err))
        Assert.Equal(errore, err)
    End Sub
End Class
