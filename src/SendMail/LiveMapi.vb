Namespace SendMail
''' <summary>
''' Collects recipients and attachments for WindowsLiveMail and sends them through Simple MAPI.
''' Recipient strings are the raw ';'-separated values: each non-empty entry is one recipient.
''' </summary>
Public Class LiveMapi
    Private ReadOnly _destinatari As New List(Of KeyValuePair(Of String, Integer))
    Private ReadOnly _allegati As New List(Of String)

    Public Sub AddRecipientTo(ByVal email As String)
        AddRecipients(email, SimpleMapi.MAPI_TO)
    End Sub

    Public Sub AddRecipientCC(ByVal email As String)
        AddRecipients(email, SimpleMapi.MAPI_CC)
    End Sub

    Public Sub AddRecipientBCC(ByVal email As String)
        AddRecipients(email, SimpleMapi.MAPI_BCC)
    End Sub

    Public Sub AddAttachment(ByVal percorso As String)
        _allegati.Add(percorso)
    End Sub

    ''' <summary>
    ''' Shows the message in the mail client for the user to send. Returns "" on success.
    ''' </summary>
    Public Function SendMailPopup(ByVal oggetto As String, ByVal testo As String) As String
        Return SimpleMapi.SendMail(oggetto, testo, _destinatari, _allegati, True)
    End Function

    ''' <summary>
    ''' Sends the message without showing it. Returns "" on success.
    ''' </summary>
    Public Function SendMailDirect(ByVal oggetto As String, ByVal testo As String) As String
        Return SimpleMapi.SendMail(oggetto, testo, _destinatari, _allegati, False)
    End Function

    Private Sub AddRecipients(ByVal emails As String, ByVal classe As Integer)
        If emails Is Nothing Then Return
        For Each a As String In emails.Split(";"c)
            If a.Trim() <> "" Then _destinatari.Add(New KeyValuePair(Of String, Integer)(a.Trim(), classe))
        Next
    End Sub
End Class
End Namespace
