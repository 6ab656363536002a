' Builds and sends one message through a LiveMapi object, either showing it in a compose window or
' sending it directly, and returns whether it worked. The constructor creates the LiveMapi
' instance, and InviaMail then adds recipients and attachments before choosing the send mode.
Namespace SendMail
    Public Class WindowsLiveMail
        Inherits APostino


        Dim lm As LiveMapi



        Private _display As Boolean
        Sub New(ByVal display As Boolean, Optional ByRef Result As Boolean = True)
            ' Display mode is turned on only after LiveMapi has been created without an exception.
            _display = False
            Try
                lm = New LiveMapi
                _display = display
            Catch ex As Exception
                ' If this is False, lm stays Nothing, so any later InviaMail call throws
                ' internally and returns False.
                Result = False
            End Try
        End Sub

        Public Overrides Function InviaMail(Optional ByRef err As String = "") As Boolean
            Dim ris As Boolean = True
            Try
                With lm
                    .AddRecipientTo(Me.MailTo)
                    If Me.CC <> "" Then
                        .AddRecipientCC(Me.CC)
                    End If
                    If Me.CCN <> "" Then
                        .AddRecipientBCC(Me.CCN)
                    End If
                    If Not fileAllegati Is Nothing Then
                        For Each file As String In fileAllegati
                            If Not String.IsNullOrEmpty(file) Then
                                .AddAttachment(file)
                            End If
                        Next
                    End If
                    If _display Then
                        err = .SendMailPopup(Me.Oggetto, Me.Testo)
                    Else
                        err = .SendMailDirect(Me.Oggetto, Me.Testo)
                    End If
                    ' Any non-empty string returned by the send call counts as a failure.
                    If Not err = "" Then
                        ris = False
                    End If
                End With
            Catch ex As Exception
                ' An exception raised before the send leaves err as the caller passed it.
                ris = False
            End Try
            Return ris
        End Function
    End Class
End Namespace
