' Reads the properties of Outlook mails through the MAPI33 wrapper. MapiWrapper initialises MAPI
' and takes a session from the Outlook namespace. GetMapiMail then turns an Outlook MailItem into
' a MapiMail that holds the MAPI message and the mail's EntryID. Each MapiMail property resolves a
' tag name to MAPI33.Tags and reads that single property through GetProbs. String and binary reads
' fall back to streaming the property when the direct read throws. Dispose releases the message,
' after which the properties and GetOrigMail can no longer be used.
Option Compare Text
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class MapiWrapper

    Private session As MAPI33.IMAPISession

    ''' <summary>
    ''' The success code is looked up by its enum name, and every MAPI call in this file is compared
    ''' against it.
    ''' </summary>
    Public Shared ReadOnly SUCCESS_ERROR As MAPI33.Error = CType([Enum].Parse(GetType(MAPI33.Error), "Success"), MAPI33.Error)

    Public Sub New()
        MAPI33.MAPI.Initialize(Nothing)

        Try
            ' If no session can be obtained it stays Nothing; GetMainEMailAddress then throws
            ' inside its Try and returns Nothing.
            session = Mapi33Util.MapiUtil.getSession(Connect.oNameSpace.Session)
        Catch e As Exception
            session = Nothing
        End Try
    End Sub

    Public Function GetMapiMail(ByRef outlookMail As Outlook.MailItem) As MapiMail
        ' Outlook Mail -> Mapi33-Message
        Dim message As MAPI33.IMessage = Mapi33Util.MapiUtil.getMessage(outlookMail, session)
        ' The EntryID is kept so that GetOrigMail can fetch the Outlook item again later.
        Return New MapiMail(message, outlookMail.EntryID)

    End Function

    'Ist bewusst SCHLAMPIG!
    'Anderenfalls müssten wir alles interface-mäßig implementieren :-(
    Public Function GetMainEMailAddress() As String
        Try
            Dim objectType As MAPI33.MAPI.TYPE = CType([Enum].Parse(GetType(MAPI33.MAPI.TYPE), "IndividualRecipient"), MAPI33.MAPI.TYPE)
            Dim err As MAPI33.Error
            Dim entryID As MAPI33.ENTRYID
            ' QueryIdentity yields the entry ID of the session's own identity, which is then
            ' opened and must be an individual recipient.
            err = session.QueryIdentity(entryID)
            If Not (err.Equals(SUCCESS_ERROR)) Then Return Nothing
            Dim entryType As MAPI33.MAPI.TYPE
            Dim unknownObj As MAPI33.IUnknown
            err = session.OpenEntry(entryID, System.Guid.Empty, 0, entryType, unknownObj)
            If Not (err.Equals(SUCCESS_ERROR)) Then
                If Not (unknownObj Is Nothing) Then unknownObj.Dispose()
                Return Nothing
            End If
            ' Any other kind of entry, such as a distribution list, gives Nothing, and the opened
            ' object is released first.
            If Not (entryType.Equals(objectType)) Then
                If Not (unknownObj Is Nothing) Then unknownObj.Dispose()
                Return Nothing
            End If
            ' The mail-user interface is taken from unknownObj before that object is disposed.
            Dim mailuser As MAPI33.IMailUser = MAPI33.IMailUser.FromIUnknown(unknownObj)

            unknownObj.Dispose()

            Dim ADR_SMTP As MAPI33.Tags = GetMapi33Tag("PR_EMAIL_ADDRESS")
            Dim ADR_TYPE As MAPI33.Tags = GetMapi33Tag("PR_ADDRTYPE")
            Dim prop As MAPI33.MapiTypes.Value()
            ' The values come back in the order of the tag array, so prop(0) is the address type
            ' and prop(1) the address.
            err = mailuser.GetProps(New MAPI33.Tags() {ADR_TYPE, ADR_SMTP}, 0, prop)
            mailuser.Dispose()
            If Not (err.Equals(SUCCESS_ERROR)) Then Return Nothing
            Dim addressType As String = CType(prop(0), MAPI33.MapiTypes.MapiString).Value
            Dim address As String = CType(prop(1), MAPI33.MapiTypes.MapiString).Value
            ' The address is lower-cased, so "User@Host" is returned as "user@host".
            Return address.ToLower()
        Catch e As Exception
            'Kann vorkommen - Outlook 2000 verhält sich ggf mucke, wenn kein Standard-Postfach konfiguriert ist
        End Try
        Return Nothing
    End Function

    Public Shared Function GetMapi33Tag(ByRef TagName As String) As MAPI33.Tags
        ' Enum.Parse throws an ArgumentException for a name that is not a MAPI33.Tags member.
        Return CType(System.Enum.Parse(GetType(MAPI33.Tags), TagName), MAPI33.Tags)
    End Function
End Class

Public Class MapiMail

    Private Mapi33Mail As MAPI33.IMessage
    Private OrigMailID As String

    Private ReadOnly PR_BODY As MAPI33.Tags = MapiWrapper.GetMapi33Tag("PR_BODY_A")

    Public Sub New(ByRef mail As MAPI33.IMessage, ByVal origID As String)
        Mapi33Mail = mail
        OrigMailID = origID
    End Sub

    Public Sub Dispose()
        If Not (Mapi33Mail Is Nothing) Then
            Mapi33Mail.Dispose()
            Mapi33Mail = Nothing
        End If
        OrigMailID = Nothing
    End Sub

    ''' <summary>
    ''' The item is looked up again from the stored EntryID; after Dispose that ID is Nothing.
    ''' </summary>
    Public Function GetOrigMail(ByRef mainModule As Connect) As Outlook.MailItem
        Return CType(Connect.oNameSpace.GetItemFromID(OrigMailID), Outlook.MailItem)
    End Function

    Public ReadOnly Property ReceivedTime() As Date
        Get
            Return GetDate("PR_CREATION_TIME")
        End Get
    End Property

    Public ReadOnly Property SentOn() As Date
        Get
            Return GetDate("PR_CLIENT_SUBMIT_TIME")
        End Get
    End Property

    Public ReadOnly Property HeaderLines() As String
        Get
            Return GetString("PR_TRANSPORT_MESSAGE_HEADERS")
        End Get
    End Property

    ''' <summary>
    ''' When values is Nothing, Return Nothing gives the default Date. Errors thrown by GetProbs
    ''' reach the caller, because there is no Try here.
    ''' </summary>
    Private Function GetDate(ByVal tagName As String) As Date
        Dim val() As MAPI33.MapiTypes.Value = GetProbs(tagName)
        If val Is Nothing Then
            Return Nothing
        End If
        Return CType(val(0), MAPI33.MapiTypes.MapiSysTime).Value
    End Function

    Public ReadOnly Property Sender() As String
        Get
            Return GetString("PR_SENDER_EMAIL_ADDRESS")
        End Get
    End Property

    Public ReadOnly Property Receiver() As String
        Get
            Return GetString("PR_DISPLAY_TO")
        End Get
    End Property

    Public ReadOnly Property CarbonCopy() As String
        Get
            Return GetString("PR_DISPLAY_CC")
        End Get
    End Property


    ''' <summary>
    ''' If PR_HTML is missing, or it contains the converted-from-text/plain marker in any letter
    ''' case, the result is "plain". Any other HTML body gives "html".
    ''' </summary>
    Public ReadOnly Property BodyFormat() As String
        Get
            Dim body As String = HTMLBody
            If body Is Nothing Then
                Return "plain"
            Else
                If body.ToLower.IndexOf("<!-- converted from text/plain format -->") = -1 Then
                    Return "html"
                Else
                    Return "plain"
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property HTMLBody() As String
        Get
            ' GetBinary falls back to streaming, so this is Nothing only when the property can be
            ' neither read nor opened.
            Dim body() As Byte = GetBinary("PR_HTML")
            If body Is Nothing Then Return Nothing
            Return System.Text.Encoding.UTF8.GetString(body)
        End Get
    End Property

    Public ReadOnly Property PlainTextBody() As String
        Get
            Return GetString("PR_BODY_A")
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        Get
            Return GetString("PR_SUBJECT")
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the attachment table cannot be opened; the result of GetRowCount is not
    ''' checked.
    ''' </summary>
    Public ReadOnly Property AttachmentCount() As Integer
        Get
            Dim err As MAPI33.Error
            Dim cnt As Integer
            Dim tbl As MAPI33.IMAPITable
            err = Mapi33Mail.GetAttachmentTable(0, tbl)
            If Not (err.Equals(MapiWrapper.SUCCESS_ERROR)) Then Return 0
            tbl.GetRowCount(cnt)
            tbl.Dispose()
            Return cnt
        End Get
    End Property

    Private Function GetString(ByVal tagName As String) As String
        Dim tag As MAPI33.Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetString(tag)
    End Function

    ''' <summary>
    ''' Any exception goes to the stream fallback: a failure from GetProbs, or a value that is not a
    ''' MapiString.
    ''' </summary>
    Private Function GetString(ByVal tag As MAPI33.Tags) As String
        Try
            Dim val() As MAPI33.MapiTypes.Value = GetProbs(tag)
            If val Is Nothing Then Return Nothing
            Return CType(val(0), MAPI33.MapiTypes.MapiString).Value
        Catch e As Exception
            'Bei zu großen Inhalten muss man einen Stream verwenden
            Return GetStreamedProbAsString(tag)
        End Try
    End Function

    ''' <summary>
    ''' Same fallback as GetString, except that the stream is turned into bytes by UTF-8 encoding
    ''' its decoded text.
    ''' </summary>
    Private Function GetBinary(ByVal tagName As String) As Byte()
        Try
            Dim val() As MAPI33.MapiTypes.Value = GetProbs(tagName)
            If val Is Nothing Then Return Nothing
            Return CType(val(0), MAPI33.MapiTypes.MapiBinary).Value
        Catch e As Exception
            'Bei zu großen Inhalten muss man einen Stream verwenden
            Return GetStreamedProbAsBinary(tagName)
        End Try
    End Function

    Private Function GetProbs(ByVal tagName As String) As MAPI33.MapiTypes.Value()
        Dim tag As MAPI33.Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetProbs(tag)
    End Function

    ''' <summary>
    ''' A single-tag request is made, so callers read only element 0. Throwing on a non-success code
    ''' is what triggers the stream fallback in GetString and GetBinary.
    ''' </summary>
    Private Function GetProbs(ByVal tag As MAPI33.Tags) As MAPI33.MapiTypes.Value()
        Dim err As MAPI33.Error
        Dim values() As MAPI33.MapiTypes.Value
        Dim tags(0) As MAPI33.Tags
        tags(0) = tag

        err = Mapi33Mail.GetProps(tags, 0, values)
        If Not (err.Equals(MapiWrapper.SUCCESS_ERROR)) Then Throw New Exception("Exception in GetProbs, MAPI-wrapping failed!")

        Return values
    End Function

    Private Function GetStreamedProbAsString(ByVal tag As MAPI33.Tags) As String
        Dim err As MAPI33.Error
        Dim stream As MAPI33.IStream
        Dim unknownObj As MAPI33.IUnknown
        ' The property is opened as an IStream; on failure the result is Nothing, not an empty
        ' string.
        err = Mapi33Mail.OpenProperty(tag, MAPI33.IStream.IID, 0, 0, unknownObj)
        If Not (err.Equals(MapiWrapper.SUCCESS_ERROR)) Then
            If Not (unknownObj Is Nothing) Then unknownObj.Dispose()
            Return Nothing
        End If
        stream = MAPI33.IStream.FromIUnknown(unknownObj)
        unknownObj.Dispose()
        Dim bytesRead As Integer = 0
        ' Declared with upper bound 10000, so the buffer holds 10001 bytes, but each Read asks for
        ' at most 10000.
        Dim bufferIn(10000) As Byte
        Dim resultString As String
        resultString = ""
        Dim bytesIn As New System.IO.MemoryStream
        Do
            err = stream.Read(bufferIn, 10000, bytesRead)
            If Not (err.Equals(MapiWrapper.SUCCESS_ERROR)) Then Exit Do
            ' The loop ends on a read error, or when a read returns 0 or -1 bytes. A property that
            ' opens but yields no bytes therefore gives "".
            If bytesRead = 0 Or bytesRead = -1 Then Exit Do
            ' The chunks are joined and decoded as UTF-8 together, so a character whose bytes
            ' straddle two chunks stays whole.
            bytesIn.Write(bufferIn, 0, bytesRead)
        Loop Until False
        stream.Dispose()
        resultString = System.Text.Encoding.UTF8.GetString(bytesIn.ToArray())
        Return resultString
    End Function

    Private Function GetStreamedProbAsString(ByVal tagName As String) As String
        Dim tag As MAPI33.Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetStreamedProbAsString(tag)
    End Function

    Private Function GetStreamedProbAsBinary(ByVal tag As MAPI33.Tags) As Byte()
        ' The bytes are the UTF-8 encoding of the string decoded from the stream, and HTMLBody
        ' decodes them as UTF-8 again.
        Dim resultString As String = GetStreamedProbAsString(tag)
        If resultString Is Nothing Then Return Nothing
        Return System.Text.Encoding.UTF8.GetBytes(resultString)
    End Function

    Private Function GetStreamedProbAsBinary(ByVal tagName As String) As Byte()
        Dim tag As MAPI33.Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetStreamedProbAsBinary(tag)
    End Function

End Class
