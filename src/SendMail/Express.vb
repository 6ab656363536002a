' Builds a MAPI mail message from the inherited APostino fields and hands it over through the
' message object's ShowMail call. The constructor creates a single message object that every
' InviaMail call fills again, and reports through Result whether creating it threw. InviaMail
' splits each address field with controllaMail, skips empty entries and attaches non-empty file
' paths. It treats any non-empty text returned by ShowMail as the error.
Namespace SendMail
Public Class Express
    Inherits APostino

#Region "Variables"
    Private mapiMsg As Braranex.ExpressSend.MapiMailMessage
    Private _display As Boolean = False

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Result is set to False only when creating the message object throws. In that case mapiMsg
    ''' stays Nothing, so a later InviaMail fails inside its own Catch and returns False.
    ''' </summary>
    Public Sub New(ByVal display As Boolean, Optional ByRef Result As Boolean = True)
        Try
            mapiMsg = New Braranex.ExpressSend.MapiMailMessage()
            _display = display
        Catch ex As Exception
            Result = False
        End Try
    End Sub
#End Region

#Region "Methods"
    Public Overrides Function InviaMail(Optional ByRef err As String = "") As Boolean
        Try
            With mapiMsg
                'Creating the Message
                .Subject = Oggetto
                .Body = Testo

                .Display = _display

                'Details of the Addresses

                For Each a As String In controllaMail(MailTo, ";"c)
                    If Not String.IsNullOrEmpty(a) Then
                        .Recipients.Add(a, Braranex.ExpressSend.MapiMailMessage.RecipientType.[To])
                    End If
                Next
                For Each a As String In controllaMail(CC, ";"c)
                    If Not String.IsNullOrEmpty(a) Then
                        .Recipients.Add(a, Braranex.ExpressSend.MapiMailMessage.RecipientType.CC)
                    End If
                Next
                For Each a As String In controllaMail(CCN, ";"c)
                    If Not String.IsNullOrEmpty(a) Then
                        .Recipients.Add(a, Braranex.ExpressSend.MapiMailMessage.RecipientType.Bcc)
                    End If
                Next
                'Attaching Files
                If fileAllegati IsNot Nothing Then
                    For Each file As String In fileAllegati
                        If Not String.IsNullOrEmpty(file) Then
                            .Files.Add(file)
                        End If
                    Next
                End If

                ' An empty or Nothing return from ShowMail is the only success path. Any other
                ' text is passed back through err.
                Dim messageError As String = .ShowMail()
                If String.IsNullOrEmpty(messageError) Then

                    Return True
                Else
                    err = messageError
                    Return False
                End If
            End With
        Catch ex As Exception
            err = ex.Message
            Return False
        End Try
    End Function

    Private Function controllaMail(ByVal emails As String, ByVal separatorChar As Char) As List(Of String)
        Dim lista As New List(Of String)()
        If emails IsNot Nothing Then
            emails = emails.Trim()
            If emails.EndsWith(separatorChar) Then
                emails = emails.Substring(0, emails.Length - 1)
            End If


            For Each s As String In emails.Split(separatorChar)
                lista.Add(s)
            Next
        End If

        Return lista
    End Function

#End Region
End Class
End Namespace
