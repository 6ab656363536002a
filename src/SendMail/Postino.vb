' Stores the data for one mail as plain properties with no validation: the strings mailTo, CC,
' oggetto and Testo, plus a list of file paths in fileAllegati. InviaMail is the overridable step
' that uses them.
Namespace SendMail
Public Class Postino
    Private _mailTo As String
    Public Property mailTo As String
        Get
            Return _mailTo
        End Get
        Set(ByVal value As String)
            _mailTo = value
        End Set
    End Property

    Private _CC As String
    Public Property CC As String
        Get
            Return _CC
        End Get
        Set(ByVal value As String)
            _CC = value
        End Set
    End Property

    Private _oggetto As String
    Public Property oggetto As String
        Get
            Return _oggetto
        End Get
        Set(ByVal value As String)
            _oggetto = value
        End Set
    End Property

    Private _Testo As String
    Public Property Testo As String
        Get
            Return _Testo
        End Get
        Set(ByVal value As String)
            _Testo = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing. The setter keeps the caller's list reference, so later changes to that
    ''' list are seen here.
    ''' </summary>
    Private _fileAllegati As List(Of String)
    Public Property fileAllegati As List(Of String)
        Get
            Return _fileAllegati
        End Get
        Set(ByVal value As List(Of String))
            _fileAllegati = value
        End Set
    End Property

    ''' <summary>
    ''' The base body returns False, the Boolean default, and leaves err unchanged. A derived class
    ''' overrides it and can report a message back through the ByRef err.
    ''' </summary>
    Public Overridable Function InviaMail(Optional ByRef err As String = "") As Boolean

    End Function


End Class
End Namespace
