Namespace Braranex.ExpressSend
''' <summary>
''' One Simple MAPI message for Express: fill Subject, Body, Recipients and Files, then ShowMail.
''' </summary>
Public Class MapiMailMessage
    Public Enum RecipientType
        [To] = SendMail.SimpleMapi.MAPI_TO
        CC = SendMail.SimpleMapi.MAPI_CC
        Bcc = SendMail.SimpleMapi.MAPI_BCC
    End Enum

    Public Class RecipientCollection
        Friend ReadOnly Items As New List(Of KeyValuePair(Of String, Integer))

        Public Sub Add(ByVal address As String, ByVal type As RecipientType)
            Items.Add(New KeyValuePair(Of String, Integer)(address, type))
        End Sub
    End Class

    Public Property Subject As String
    Public Property Body As String
    ''' <summary>
    ''' True shows the message in the mail client for the user to send.
    ''' </summary>
    Public Property Display As Boolean
    Public ReadOnly Property Recipients As New RecipientCollection
    Public ReadOnly Property Files As New List(Of String)

    ''' <summary>
    ''' Returns "" on success, else the error text.
    ''' </summary>
    Public Function ShowMail() As String
        Return SendMail.SimpleMapi.SendMail(Subject, Body, Recipients.Items, Files, Display)
    End Function
End Class
End Namespace
