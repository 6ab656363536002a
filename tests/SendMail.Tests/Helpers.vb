Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' A few lines of SMTP server: one session on 127.0.0.1, every line it was sent kept.
''' </summary>
Public Class SmtpListener
    Implements IDisposable
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _session As Task(Of String)

    Public Sub New(ByVal port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        _session = Task.Run(AddressOf Serve)
    End Sub

    ''' <summary>What the client sent: its commands, then the message.</summary>
    Public Function Received() As String
        Return _session.Result
    End Function

    Public Function Message() As MimeKit.MimeMessage
        Dim all As String = Received()
        Dim start As Integer = all.IndexOf("DATA" & vbCrLf) + 6
        Dim data As String = all.Substring(start, all.LastIndexOf(vbCrLf & "." & vbCrLf) - start)
        Return MimeKit.MimeMessage.Load(New MemoryStream(Latin1.GetBytes(data)))
    End Function

    Private Function Serve() As String
        Using client As TcpClient = _listener.AcceptTcpClient()
            Dim reader As New StreamReader(client.GetStream(), Latin1)
            Dim writer As New StreamWriter(client.GetStream(), Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim received As New StringBuilder()
            Dim inData As Boolean = False
            writer.WriteLine("220 localhost")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                received.Append(line & vbCrLf)
                If inData Then
                    If line = "." Then inData = False : writer.WriteLine("250 OK")
                ElseIf line.ToUpper().StartsWith("DATA") Then
                    inData = True : writer.WriteLine("354 go on")
                ElseIf line.ToUpper().StartsWith("QUIT") Then
                    writer.WriteLine("221 bye") : Exit Do
                Else
                    writer.WriteLine("250 OK")
                End If
            Loop
            Return received.ToString()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class

''' <summary>
''' Writes sendmail.ini beside App.dll, where the program reads it, and removes it again.
''' </summary>
Public Class SendMailIni
    Implements IDisposable
    Public Shared ReadOnly Percorso As String = Path.Combine(Path.GetDirectoryName(GetType(SendMail.functions).Assembly.Location), "sendmail.ini")

    Public Sub New(ParamArray righe() As String)
        File.WriteAllLines(Percorso, righe)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Percorso)
    End Sub
End Class

''' <summary>
''' A new folder named by SENDMAIL_OUTBOX, where the Outlook and MAPI stand-ins record each mail.
''' </summary>
Public Class Outbox
    Implements IDisposable
    Private ReadOnly _cartella As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_cartella)
        Environment.SetEnvironmentVariable("SENDMAIL_OUTBOX", _cartella)
    End Sub

    ''' <summary>The one mail recorded, as text.</summary>
    Public Function Registrato() As String
        Return File.ReadAllText(Directory.GetFiles(_cartella).Single())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SENDMAIL_OUTBOX", Nothing)
        Directory.Delete(_cartella, True)
    End Sub
End Class

Public Module Posta
    ''' <summary>Fills a sender with two recipients in MailTo, a CC, a CCN, two lines of body and one attachment.</summary>
    Public Function Compila(Of T As SendMail.APostino)(ByVal postino As T, ByVal allegato As String) As T
        postino.MailTo = "a@example.com;b@example.com"
        postino.CC = "c@example.com"
        postino.CCN = "d@example.com"
        postino.Oggetto = "Prova"
        postino.Testo = "riga uno" & vbCrLf & "riga due"
        postino.fileAllegati = New List(Of String) From {allegato}
        Return postino
    End Function
End Module
