''' <summary>
''' Runs ThunderbirdSend against a shell script that records its arguments, then checks the compose
''' command line. Field values are single-quoted and joined by commas, recipients are separated by
''' ',' and CRLF becomes &lt;br&gt;. A long body is shortened and the full text is attached.
''' </summary>
Public Class ThunderbirdSendTests
    ''' <summary>A script standing in for Thunderbird that writes its arguments, one a line, to script.args.</summary>
    Private Shared Function Registratore() As String
        Dim script As String = Path.GetTempFileName()
        ' The script writes to .tmp and then renames it, so Argomenti never reads a half-written
        ' file.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > ""$0.tmp"" && mv ""$0.tmp"" ""$0.args""" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Return script
    End Function

    Private Shared Function Argomenti(ByVal script As String) As String()
        ' Waits up to 10 seconds, since the script may still be running when InviaMail returns;
        ' after that, ReadAllLines throws if nothing arrived.
        Dim limite As Date = Date.Now.AddSeconds(10)
        Do Until File.Exists(script & ".args") OrElse Date.Now > limite
            Threading.Thread.Sleep(50)
        Loop
        Return File.ReadAllLines(script & ".args")
    End Function

    <Fact>
    Public Sub StartsTheExecutableWithTheComposeFields()
        Dim script As String = Registratore()
        Dim err As String = ""
        Assert.True(Compila(New SendMail.ThunderbirdSend(script), "/tmp/allegato.txt").InviaMail(err), err)
        Assert.Equal({"-compose", "to='a@example.com,b@example.com',cc='c@example.com',bcc='d@example.com',subject='Prova',body='riga uno<br>riga due',attachment='/tmp/allegato.txt'"}, Argomenti(script))
    End Sub

    <Fact>
    Public Sub LongBodyGoesIntoAnAttachedTextFile()
        Dim script As String = Registratore()
        Dim testo As String = New String("x"c, 300)
        Dim postino As New SendMail.ThunderbirdSend(script) With {.MailTo = "a@example.com", .Oggetto = "Lungo", .Testo = testo}
        Assert.True(postino.InviaMail())
        ' With no attachment given, the written text file is the only entry.
        Dim file As String = postino.fileAllegati.Single()
        Assert.Equal(testo, IO.File.ReadAllText(file))
        IO.File.Delete(file)
        ' The 300-character body is cut to its first 215 characters plus a 42-character note, 257
        ' in all.
        Dim corpo As String = New String("x"c, 215) & "...<br>Vedi allegato per il testo completo"
        Assert.Equal("to='a@example.com',subject='Lungo',body='" & corpo & "',attachment='" & file & "'", Argomenti(script)(1))
    End Sub

    <Fact>
    Public Sub MissingExecutableFails()
        Dim err As String = ""
        Dim postino As New SendMail.ThunderbirdSend("/nessun/thunderbird", err) With {.MailTo = "a@example.com", .Oggetto = "Prova"}
        ' The constructor reports this for a path that does not exist, before InviaMail is called.
        Assert.Equal("Il percorso è vuoto.", err)
        Assert.False(postino.InviaMail(err))
        Assert.Equal("Thunderbird" & vbCrLf & "Il percorso all'eseguibile di Thunderbird non è stato trovato.", err)
    End Sub
End Class
