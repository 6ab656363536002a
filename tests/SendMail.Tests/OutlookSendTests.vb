''' <summary>
''' Drives OutlookSend and reads back the item that MailItem.Send or Display wrote into the Outbox
''' folder.
''' </summary>
Public Class OutlookSendTests
    <Fact>
    Public Sub SendsEveryFieldWithAnHtmlBody()
        Using ini As New SendMailIni("[impostazioni]", "formatomail=html", "[/impostazioni]"), outbox As New Outbox()
            Dim err As String = ""
            ' Display False means Send, so State is "sent"; formatomail=html selects HTMLBody,
            ' with CRLF turned into <br>.
            Assert.True(Compila(New SendMail.OutlookSend(False), "/tmp/allegato.txt").InviaMail(err), err)
            ' NewLine matches AppendLine in MailItem.Write, and MailTo stays one ';'-joined
            ' string.
            Assert.Equal(String.Join(Environment.NewLine, "To: a@example.com;b@example.com", "CC: c@example.com", "BCC: d@example.com",
                "Subject: Prova", "BodyFormat: olFormatHTML", "Attachment: /tmp/allegato.txt", "State: sent", "", "riga uno<br>riga due"), outbox.Registrato())
        End Using
    End Sub

    <Fact>
    Public Sub EmptyMailToIsDisplayedButNotSent()
        Using outbox As New Outbox()
            Dim err As String = ""
            Assert.True(New SendMail.OutlookSend(True) With {.MailTo = "", .Oggetto = "Prova", .Testo = ""}.InviaMail(err), err)
            Assert.Contains("State: displayed", outbox.Registrato())

            ' Without display, an empty MailTo fails, and only the start of err is checked.
            Assert.False(New SendMail.OutlookSend(False) With {.MailTo = "", .Oggetto = "Prova", .Testo = ""}.InviaMail(err))
            Assert.StartsWith("Microsoft Outlook" & vbCrLf & "Mancano dei parametri indispensabile per l'invio della mail.", err)
        End Using
    End Sub
End Class
