' Opens a Thunderbird compose window by starting the executable with a -compose argument built
' from the APostino fields. The constructor stores the executable path only if the file exists,
' and InviaMail refuses to run while that path is empty. A body of 255 or more characters is
' written to a text file under GetTempPath, added to the attachments and cut short on the command
' line. The whole argument is quoted with QuoteArgument before Process.Start.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Diagnostics
Namespace SendMail
Public Class ThunderbirdSend
    Inherits APostino

    Private _percExe As String = String.Empty
    ''' <summary>
    ''' When the file is missing, err is set and _percExe stays empty, which InviaMail then reports.
    ''' </summary>
    Public Sub New(ByVal percorsoExe As String, Optional ByRef err As String = "")
        If Not File.Exists(percorsoExe) Then
            err = "Il percorso è vuoto."
            Exit Sub
        End If
        _percExe = percorsoExe
        err = ""
    End Sub

    ''' <summary>
    ''' Returns the parent of the application folder plus "\temp\", so "C:\App\bin" gives
    ''' "C:\App\temp\". With no backslash past the first character it returns an empty string, which
    ''' makes the temp file name relative.
    ''' </summary>
    Private Function GetTempPath() As String
        Dim percorso As String = My.Application.Info.DirectoryPath
        Dim indice As Integer = 0
        For i As Integer = percorso.Length - 1 To 0 Step -1
            If percorso.Substring(i, 1) = "\" Then
                indice = i
                Exit For
            End If
        Next
        If indice > 0 Then
            Return percorso.Substring(0, indice) & "\temp\"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Wraps the value in double quotes for a Windows command line. Backslashes are doubled only
    ''' before an embedded quote or before the closing quote, and each embedded quote gets a
    ''' backslash, so a"b\ becomes "a\"b\\".
    ''' </summary>
    Private Function QuoteArgument(ByVal value As String) As String
        Dim sb As New StringBuilder()
        Dim backslashes As Integer = 0
        sb.Append(""""c)
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
                Continue For
            End If
            If c = """"c Then
                sb.Append("\"c, backslashes * 2 + 1)
            Else
                sb.Append("\"c, backslashes)
            End If
            backslashes = 0
            sb.Append(c)
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    Public Overrides Function InviaMail(Optional ByRef err As String = "") As Boolean
        If _percExe = "" Then
            err = "Thunderbird" & vbCrLf & "Il percorso all'eseguibile di Thunderbird non è stato trovato."
            Return False
        End If

        Dim newMail As String = String.Empty
        Dim percorsoFileTxt As String = String.Empty


        Try
            Dim builder As New System.Text.StringBuilder()
            ' Addresses separated by ';' are rewritten with ',' for the compose string, and each
            ' value is wrapped in single quotes.
            builder.Append("to='" & MailTo.Replace(";", ",") & "'")
            If CC <> "" Then builder.Append(",cc='" & CC.Replace(";", ",") & "'")
            If CCN <> "" Then builder.Append(",bcc='" & CCN.Replace(";", ",") & "'")
            builder.Append(",subject='" & Oggetto & "'")
            If Testo <> "" Then
                If Testo.Length >= 255 Then
                    Dim r As Random = New Random()
                    Dim num As Integer = r.[Next](9999)
                    ' The random number runs from 0 to 9998 and is padded on the right, so 7 gives
                    ' Allegato_7000.txt.
                    percorsoFileTxt = Me.GetTempPath() & "Allegato_" & num.ToString().PadRight(4, "0"c) & ".txt"
                    Dim tw As TextWriter = New StreamWriter(percorsoFileTxt)
                    tw.Write(Testo)
                    tw.Flush()
                    tw.Close()
                    tw = Nothing
                    If fileAllegati Is Nothing Then
                        fileAllegati = New List(Of String)()
                    End If
                    fileAllegati.Add(percorsoFileTxt)
                    ' The marker is 40 characters long: three dots, a CRLF and 35 letters and
                    ' spaces. The first 215 characters are kept, so the body ends up exactly 255
                    ' characters. Testo and fileAllegati are changed on the object itself, so a
                    ' repeated call sees the shortened body and the extra file.
                    Dim allegatoTxt = "..." & vbCrLf & "Vedi allegato per il testo completo"
                    Testo = Testo.Substring(0, 255 - allegatoTxt.Length) & allegatoTxt
                End If
                builder.Append(",body='" & Testo & "'")
            End If
            Dim allegato As String = String.Empty
            If fileAllegati IsNot Nothing Then
                For Each file As String In fileAllegati
                    If Not String.IsNullOrEmpty(file) Then
                        allegato += file & ","
                    End If
                Next
            End If
            ' Non-empty paths are joined with commas and the trailing comma is dropped, giving for
            ' example "a.pdf,b.doc".
            If allegato.Replace(",", "") <> "" Then builder.Append(",attachment='" & allegato.Substring(0, allegato.Length - 1) & "'")
            ' Every CRLF in the whole argument, body included, becomes <br> before quoting.
            newMail = " -compose " & QuoteArgument(builder.ToString().Replace(vbCrLf, "<br>"))
            Process.Start(_percExe, newMail)

            ' On success err holds the full command line that was launched. Process.Start does not
            ' wait for Thunderbird, so True only means the process was started.
            err = _percExe & " " & newMail
            Return True
        Catch ex As Exception
            err = ex.Message
            Return False
        End Try

    End Function
End Class
End Namespace
