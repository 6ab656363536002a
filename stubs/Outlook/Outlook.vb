' STAND-IN for Microsoft Outlook (the "Microsoft Outlook 9.0 Object Library" that OutlookSend
' uses). Outlook is not to be had here and there is no COM. This keeps only the members that
' OutlookSend calls: Send and Display write the item as a text file into the folder named by
' SENDMAIL_OUTBOX (the current folder when unset). No address book, no real sending.
Imports System.IO
Imports System.Text

Namespace Outlook
Public Enum OlItemType
    olMailItem = 0
End Enum

Public Enum OlBodyFormat
    olFormatPlain = 1
    olFormatHTML = 2
    olFormatRichText = 3
End Enum

Public Enum OlAttachmentType
    olByValue = 1
End Enum

Public Class Application
    Public Function CreateItem(ByVal ItemType As OlItemType) As Object
        Return New MailItem()
    End Function
End Class

Public Class Attachments
    Friend ReadOnly Sources As New List(Of String)

    Public Sub Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing)
        Sources.Add(CStr(Source))
    End Sub
End Class

Public Class Recipients
    ' Nothing to resolve against: the stand-in has no address book.
    Public Sub ResolveAll()
    End Sub
End Class

Public Class MailItem
    Public Property [To] As String
    Public Property CC As String
    Public Property BCC As String
    Public Property Subject As String
    Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
    Public Property Body As String
    Public Property HTMLBody As String
    Public ReadOnly Property Attachments As New Attachments
    Public ReadOnly Property Recipients As New Recipients

    Public Sub Save()
    End Sub

    Public Sub Display()
        Write("displayed")
    End Sub

    Public Sub Send()
        Write("sent")
    End Sub

    Private Sub Write(ByVal state As String)
        Dim sb As New StringBuilder()
        sb.AppendLine("To: " & [To])
        sb.AppendLine("CC: " & CC)
        sb.AppendLine("BCC: " & BCC)
        sb.AppendLine("Subject: " & Subject)
        sb.AppendLine("BodyFormat: " & BodyFormat.ToString())
        For Each a As String In Attachments.Sources
            sb.AppendLine("Attachment: " & a)
        Next
        sb.AppendLine("State: " & state)
        sb.AppendLine()
        sb.Append(If(BodyFormat = OlBodyFormat.olFormatHTML, HTMLBody, Body))
        Dim folder As String = Environment.GetEnvironmentVariable("SENDMAIL_OUTBOX")
        If String.IsNullOrEmpty(folder) Then folder = Directory.GetCurrentDirectory()
        File.WriteAllText(Path.Combine(folder, "outlook-" & Guid.NewGuid().ToString("N") & ".txt"), sb.ToString())
    End Sub
End Class
End Namespace
