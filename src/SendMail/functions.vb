' Reads the mail body format from sendmail.ini in the application folder. It returns "txt" when
' the file, the section or the key is absent.
Imports System.IO
Imports System.Text

Namespace SendMail
Public Class functions
    Public Function getMailFormatBySendMailIni() As Object
        Dim ret As String = "txt"
        Dim pathFini As String = String.Empty
        pathFini = My.Application.Info.DirectoryPath & "\sendmail.ini"

        If System.IO.File.Exists(pathFini) Then
            Dim sr As New System.IO.StreamReader(pathFini, Encoding.GetEncoding(1252))
            Dim lista As New List(Of String)()
            While Not sr.EndOfStream
                lista.Add(sr.ReadLine())
            End While
            sr.Close()

            Dim indice As Integer = -1
            Dim indiceChiudi As Integer = -1

            ' A section marker must match a whole line exactly, in all lower or all upper case.
            ' Lines from the opening marker to the closing one, both included, are scanned; none
            ' are scanned if the closing marker comes first.
            indice = lista.IndexOf("[impostazioni]")
            If indice = -1 Then
                indice = lista.IndexOf("[IMPOSTAZIONI]")
            End If
            indiceChiudi = lista.IndexOf("[/impostazioni]")
            If indiceChiudi = -1 Then
                indiceChiudi = lista.IndexOf("[/IMPOSTAZIONI]")
            End If
            If indice <> -1 And indiceChiudi <> -1 Then
                For i As Integer = indice To indiceChiudi
                    Dim riga As String = lista(i)
                    If riga.Contains("formatomail") Then
                        If riga.Contains("=") Then
                            ' The first line containing both "formatomail" and "=" wins. The text
                            ' between the first and any second "=" is lowercased and trimmed, so
                            ' "formatomail = HTML" gives "html".
                            ret = riga.Split("="c)(1).ToLower.Trim()
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        Return ret
    End Function
End Class
End Namespace
