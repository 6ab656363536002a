' Example: sends one mail through the SendMail library.
'   example smtp|outlook|thunderbird|live|express name=value ... < body
' Names: from, server, user, password (smtp); display=true|false (outlook, live, express);
' exe (thunderbird); MailTo, CC, CCN, Oggetto and fileAllegati, which may repeat.
Module Program
    ''' <summary>
    ''' Starts at 1 because args(0) names the sender, and every later argument is read as
    ''' name=value.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim valori As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim allegati As New List(Of String)
        For i As Integer = 1 To args.Length - 1
            Dim nome As String = args(i).Split("="c)(0)
            ' This takes everything after the first '=', so "server=a=b" gives "a=b". Math.Min
            ' covers a bare name: "display" (7 chars) gives Substring(7), an empty value.
            Dim valore As String = args(i).Substring(Math.Min(nome.Length + 1, args(i).Length))
            ' Every fileAllegati occurrence is collected, while a repeated other name keeps only
            ' its last value.
            If nome.Equals("fileAllegati", StringComparison.OrdinalIgnoreCase) Then allegati.Add(valore) Else valori(nome) = valore
        Next
        ' Missing names read as empty strings, never Nothing.
        Dim v = Function(nome As String) If(valori.ContainsKey(nome), valori(nome), "")
        Dim display As Boolean = v("display").Equals("true", StringComparison.OrdinalIgnoreCase)

        Dim err As String = ""
        Dim postino As SendMail.APostino
        Select Case If(args.Length > 0, args(0).ToLower(), "")
            Case "smtp" : postino = New SendMail.InvioSMTP(v("from"), v("server"), v("user"), v("password"))
            Case "outlook" : postino = New SendMail.OutlookSend(display)
            Case "thunderbird" : postino = New SendMail.ThunderbirdSend(v("exe"), err)
            Case "live" : postino = New SendMail.WindowsLiveMail(display)
            Case "express" : postino = New SendMail.Express(display)
            Case Else
                Console.Error.WriteLine("uso: example smtp|outlook|thunderbird|live|express nome=valore ... < testo")
                Return 1
        End Select
        postino.MailTo = v("MailTo")
        postino.CC = v("CC")
        postino.CCN = v("CCN")
        postino.Oggetto = v("Oggetto")
        postino.fileAllegati = allegati
        ' Standard input is read to its end, so the program waits until the input is closed.
        postino.Testo = Console.In.ReadToEnd()

        Dim ok As Boolean = postino.InviaMail(err)
        Console.WriteLine(ok)
        Console.WriteLine(err)
        ' The exit code is 0 only when InviaMail reported success.
        Return If(ok, 0, 1)
    End Function
End Module
