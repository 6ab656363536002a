Namespace SendMail
''' <summary>
''' What every sender offers its caller: deliver one mail.
''' </summary>
Public Interface IPostino
    ''' <summary>
    ''' Returns True on success. Otherwise it returns False and err holds a readable message.
    ''' </summary>
    Function InviaMail(Optional ByRef err As String = "") As Boolean
End Interface
End Namespace
