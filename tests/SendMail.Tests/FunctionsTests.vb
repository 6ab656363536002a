''' <summary>
''' Checks that getMailFormatBySendMailIni returns formatomail in lower case, ignoring case and
''' spaces, and otherwise returns "txt", also when there is no ini file.
''' </summary>
Public Class FunctionsTests
    <Fact>
    Public Sub ReadsFormatomailBetweenTheSectionLinesElseTxt()
        Dim f As New SendMail.functions
        Assert.Equal("txt", f.getMailFormatBySendMailIni())
        Using New SendMailIni("[IMPOSTAZIONI]", "formatomail = HTML", "[/IMPOSTAZIONI]")
            Assert.Equal("html", f.getMailFormatBySendMailIni())
        End Using
        ' Outside the section lines the key is ignored.
        Using New SendMailIni("formatomail=html", "[impostazioni]", "[/impostazioni]")
            Assert.Equal("txt", f.getMailFormatBySendMailIni())
        End Using
    End Sub
End Class
