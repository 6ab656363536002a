' Sends or shows a message through Outlook automation. The constructor attaches to a running
' Outlook instance, falls back to starting a new one, and reports through Result whether either
' worked. InviaMail creates a mail item from that instance and copies the APostino fields onto it.
' It sets the body format from functions.getMailFormatBySendMailIni and saves the item. Depending
' on the constructor's Display flag, it then either displays the item or sends it.
Namespace SendMail
Public Class OutlookSend
    Inherits APostino


#Region "Variables"
    Private moApp As Outlook.Application
    Private _msgMostra As Boolean = False
#End Region

#Region "Constructors"
    ''' <summary>
    ''' GetObject throws when no Outlook instance is running. The Catch then tries New
    ''' Outlook.Application and ignores any failure there, which leaves moApp as Nothing and Result
    ''' False.
    ''' </summary>
    Public Sub New(ByVal Display As Boolean, Optional ByRef Result As Boolean = True)
        Try
            _msgMostra = Display
            ' Attach to Outlook and create a new message.
            ' Needs a reference to the Outlook library: Microsoft Outlook 9.0 Object Library.
            moApp = GetObject(, "Outlook.Application")
        Catch ex As Exception
            If moApp Is Nothing Then
                Try
                    moApp = New Outlook.Application
                Catch ex2 As Exception
                End Try
            End If
        End Try
        If moApp Is Nothing Then
            Result = False
        Else
            Result = True
        End If
    End Sub
#End Region

    Public Overrides Function InviaMail(Optional ByRef err As String = "") As Boolean
        Dim f As New SendMail.functions
        Dim formato = f.getMailFormatBySendMailIni()

        ' A missing recipient or subject stops the call only when the message is sent directly. In
        ' display mode the user can still fill them in before sending.
        If MailTo = "" Or Oggetto = "" Then
            If Not _msgMostra Then
                err = "Microsoft Outlook" & vbCrLf & "Mancano dei parametri indispensabile per l'invio della mail." & vbCrLf
                err += "A: " & MailTo & vbCrLf
                err += "Oggetto: " & Oggetto & vbCrLf
                Return False
            End If
        End If
        Dim objMail As Outlook.MailItem

        Try
            objMail = moApp.CreateItem(Outlook.OlItemType.olMailItem)
            ' Update Outlook in Case it terminated above.
            moApp = New Outlook.Application
            With objMail
                .To = MailTo
                .CC = CC
                .BCC = CCN
                .Subject = Oggetto
                Try

                    ' The format keys are matched in lower case. "rtf" sets rich text but still
                    ' fills the plain Body, and any unknown value falls back to plain text. Errors
                    ' while setting the body are swallowed, so the item is still saved and sent or
                    ' shown.
                    Select Case formato.ToLower
                        Case "txt"
                            .BodyFormat = Outlook.OlBodyFormat.olFormatPlain
                            .Body = Testo
                        Case "html"
                            .BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                            .HTMLBody = Testo.Replace(vbCrLf, "<br>")
                        Case "rtf"
                            .BodyFormat = Outlook.OlBodyFormat.olFormatRichText
                            .Body = Testo
                        Case Else
                            .BodyFormat = Outlook.OlBodyFormat.olFormatPlain
                            .Body = Testo
                    End Select
                Catch ex As Exception

                End Try
                ' Add attachments to the message, if any.
                If fileAllegati IsNot Nothing Then
                    For Each file As String In fileAllegati
                        If Not String.IsNullOrEmpty(file) Then
                            .Attachments.Add(file, Outlook.OlAttachmentType.olByValue)
                        End If
                    Next
                End If
                .Recipients.ResolveAll()
                ' The item is saved before it is displayed or sent.
                .Save()
                If _msgMostra Then
                    .Display()
                Else
                    .Send()
                End If
            End With
            Return True
        Catch ex As Exception
            ' On any exception the error is shown in a message box and copied to err. The function
            ' then ends without a Return, so it yields False.
            MsgBox(ex.Message)
            err = ex.Message
        End Try
    End Function
End Class
End Namespace
