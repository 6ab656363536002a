' Holds the message fields that every mail sender shares: recipients, subject, body, attachment
' paths and a file name, each a plain get/set property with no checks. Subclasses read these
' properties inside their own InviaMail override. That override returns True on success and passes
' any error text back through the ByRef err argument.
Namespace SendMail
Public MustInherit Class APostino
    Implements IPostino

    Private _mailTo As String
    Private _CC As String
    Private _CCN As String
    Private _oggetto As String
    Private _Testo As String
    Private _fileAllegati As List(Of String)
    Private _nomeFile As String

    Public MustOverride Function InviaMail(Optional ByRef err As String = "") As Boolean Implements IPostino.InviaMail

    ''' <summary>
    ''' MailTo, CC and CCN each hold one string of addresses. Express and InvioSMTP split that
    ''' string on ';' to get separate recipients.
    ''' </summary>
    Public Property MailTo() As String
        Get
            Return _mailTo
        End Get
        Set(ByVal value As String)
            _mailTo = value
        End Set
    End Property

    Public Property CC() As String
        Get
            Return _CC
        End Get
        Set(ByVal value As String)
            _CC = value
        End Set
    End Property

    Public Property CCN() As String
        Get
            Return _CCN
        End Get
        Set(ByVal value As String)
            _CCN = value
        End Set
    End Property

    Public Property Oggetto() As String
        Get
            Return _oggetto
        End Get
        Set(ByVal value As String)
            _oggetto = value
        End Set
    End Property

    Public Property Testo() As String
        Get
            Return _Testo
        End Get
        Set(ByVal value As String)
            _Testo = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing, and every sender checks for Nothing before reading it. ThunderbirdSend
    ''' may create the list and append to it.
    ''' </summary>
    Public Property fileAllegati() As List(Of String)
        Get
            Return _fileAllegati
        End Get
        Set(ByVal value As List(Of String))
            _fileAllegati = value
        End Set
    End Property

    Public Property nomeFile() As String
        Get
            Return _nomeFile
        End Get
        Set(ByVal value As String)
            _nomeFile = value
        End Set
    End Property
End Class
End Namespace
