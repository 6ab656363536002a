Imports System.Runtime.InteropServices

Namespace SendMail
''' <summary>
''' The one declaration of Simple MAPI's MAPISendMail (MAPI32.DLL) that LiveMapi and
''' MapiMailMessage share.
''' </summary>
Friend Module SimpleMapi
    ''' <summary>
    ''' These recipient classes are stored as the Integer in each (address, class) pair and copied
    ''' into ulRecipClass.
    ''' </summary>
    Public Const MAPI_TO As Integer = 1
    Public Const MAPI_CC As Integer = 2
    Public Const MAPI_BCC As Integer = 3
    ''' <summary>
    ''' MAPI_LOGON_UI is always passed, and MAPI_DIALOG is added only when the caller asks for the
    ''' dialog.
    ''' </summary>
    Private Const MAPI_LOGON_UI As Integer = &H1
    Private Const MAPI_DIALOG As Integer = &H8

    ''' <summary>
    ''' The sequential ANSI layout mirrors the native structure, so field order and types must stay
    ''' as they are; String fields travel as ANSI char pointers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure MapiMessage
        Public ulReserved As Integer
        Public lpszSubject As String
        Public lpszNoteText As String
        Public lpszMessageType As String
        Public lpszDateReceived As String
        Public lpszConversationID As String
        Public flFlags As Integer
        Public lpOriginator As IntPtr
        Public nRecipCount As Integer
        Public lpRecips As IntPtr
        Public nFileCount As Integer
        Public lpFiles As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure MapiRecipDesc
        Public ulReserved As Integer
        Public ulRecipClass As Integer
        Public lpszName As String
        Public lpszAddress As String
        Public ulEIDSize As Integer
        Public lpEntryID As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure MapiFileDesc
        Public ulReserved As Integer
        Public flFlags As Integer
        Public nPosition As Integer
        Public lpszPathName As String
        Public lpszFileName As String
        Public lpFileType As IntPtr
    End Structure

    ''' <summary>
    ''' lpMessage is passed by reference, so the marshaller hands MAPI a pointer to an unmanaged
    ''' copy of msg.
    ''' </summary>
    <DllImport("MAPI32.DLL", CharSet:=CharSet.Ansi)>
    Private Function MAPISendMail(ByVal lhSession As IntPtr, ByVal ulUIParam As IntPtr, ByRef lpMessage As MapiMessage, ByVal flFlags As Integer, ByVal ulReserved As Integer) As Integer
    End Function

    ''' <summary>
    ''' Sends one message. recipients holds (address, MAPI_TO/MAPI_CC/MAPI_BCC) pairs. Returns ""
    ''' on success, else the error as readable text.
    ''' </summary>
    Public Function SendMail(ByVal subject As String, ByVal body As String, ByVal recipients As List(Of KeyValuePair(Of String, Integer)), ByVal files As List(Of String), ByVal dialog As Boolean) As String
        Dim msg As New MapiMessage()
        msg.lpszSubject = subject
        msg.lpszNoteText = body
        ' The counts come from the same lists that ToArray converts, and FreeArray relies on them
        ' to destroy exactly the elements written.
        msg.nRecipCount = recipients.Count
        ' Each pair fills both name and address with the raw string, and an empty list yields
        ' IntPtr.Zero.
        msg.lpRecips = ToArray(recipients.ConvertAll(Function(r) New MapiRecipDesc With {.ulRecipClass = r.Value, .lpszName = r.Key, .lpszAddress = r.Key}))
        msg.nFileCount = files.Count
        ' Only the file name part becomes the attachment name, e.g. "/tmp/a.txt" gives "a.txt".
        msg.lpFiles = ToArray(files.ConvertAll(Function(f) New MapiFileDesc With {.nPosition = -1, .lpszPathName = f, .lpszFileName = IO.Path.GetFileName(f)}))
        Try
            Dim flags As Integer = MAPI_LOGON_UI
            ' Example: dialog True gives 1 Or 8 = 9, and False leaves 1.
            If dialog Then flags = flags Or MAPI_DIALOG
            Return ErrorText(MAPISendMail(IntPtr.Zero, IntPtr.Zero, msg, flags, 0))
        Finally
            ' This runs even when the native call throws, so the unmanaged arrays and their
            ' strings are always released.
            FreeArray(Of MapiRecipDesc)(msg.lpRecips, msg.nRecipCount)
            FreeArray(Of MapiFileDesc)(msg.lpFiles, msg.nFileCount)
        End Try
    End Function

    Private Function ToArray(Of T)(ByVal items As List(Of T)) As IntPtr
        ' An empty list gives IntPtr.Zero, which FreeArray skips.
        If items.Count = 0 Then Return IntPtr.Zero
        Dim size As Integer = Marshal.SizeOf(GetType(T))
        ' This is one contiguous block: with three recipients of size s, element i sits at p +
        ' i*s.
        Dim p As IntPtr = Marshal.AllocHGlobal(size * items.Count)
        For i As Integer = 0 To items.Count - 1
            ' fDeleteOld is False because the block is fresh; the strings are allocated separately
            ' and must be released by DestroyStructure.
            Marshal.StructureToPtr(items(i), p + i * size, False)
        Next
        Return p
    End Function

    Private Sub FreeArray(Of T)(ByVal p As IntPtr, ByVal count As Integer)
        If p = IntPtr.Zero Then Return
        Dim size As Integer = Marshal.SizeOf(GetType(T))
        For i As Integer = 0 To count - 1
            ' Each element's marshalled strings are freed before the block itself.
            Marshal.DestroyStructure(p + i * size, GetType(T))
        Next
        Marshal.FreeHGlobal(p)
    End Sub

    Private Function ErrorText(ByVal code As Integer) As String
        Dim testo As String
        Select Case code
            ' 0 is success and yields the empty string that callers test for.
            Case 0 : Return ""
            Case 1 : testo = "Invio annullato dall'utente."
            Case 3 : testo = "Accesso al client di posta non riuscito."
            Case 11 : testo = "Allegato non trovato."
            Case 12 : testo = "Impossibile aprire un allegato."
            Case 14, 25 : testo = "Destinatario non valido."
            Case Else : testo = "Invio non riuscito."
        End Select
        ' Example: code 11 gives "MAPI", CRLF, then "Allegato non trovato. (errore MAPI 11)";
        ' unlisted codes keep their number after the generic text.
        Return "MAPI" & vbCrLf & testo & " (errore MAPI " & code & ")"
    End Function
End Module
End Namespace
