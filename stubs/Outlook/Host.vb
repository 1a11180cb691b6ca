' Stand-in for Outlook itself: it loads an add-in as Outlook does, then plays the user with the
' commands read from standard input.
Option Compare Text
Imports Microsoft.Office.Interop.Outlook
Imports MAPI33

Public Module Host
    Public Application As Application
    Private addIn As Extensibility.IDTExtensibility2
    Private custom As Array = New Object() {}

    ''' <summary>Outlook.exe ADDIN.dll CLASS OWN-ADDRESS</summary>
    Sub Main(ByVal args() As String)
        Start(args(0), args(1), args(2))
        Console.WriteLine("Type deliver FILE, click, list or quit.")
        Do
        Loop While Execute(If(Console.ReadLine(), "quit"))
    End Sub

    Public Sub Start(ByVal addInFile As String, ByVal className As String, ByVal address As String)
        Application = New Application(address)
        addIn = CType(Reflection.Assembly.LoadFrom(addInFile).CreateInstance(className), Extensibility.IDTExtensibility2)
        ' addInInst is passed as Nothing here, while Outlook passes the add-in's own COMAddIn
        ' object; the add-in's OnConnection does not read it.
        addIn.OnConnection(Application, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addIn.OnStartupComplete(custom)
    End Sub

    ''' <summary>Carries out one command; False once the host has shut down.</summary>
    Public Function Execute(ByVal line As String) As Boolean
        Dim inbox As MAPIFolder = Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Dim words() As String = line.Split(New Char() {" "c}, 2)
        Try
            Select Case words(0)
                Case "deliver"
                    inbox.Items.Add(ReadMail(words(1)))
                Case "click"
                    Dim explorer As Explorer = Application.ActiveExplorer()
                    explorer.Selection.Clear()
                    ' Click selects every Inbox mail and then runs every button of every bar,
                    ' whereas in Outlook the user picks the mails and presses one button.
                    explorer.Selection.AddRange(New List(Of Object)(inbox.Items.Cast(Of Object)))
                    For Each bar As Microsoft.Office.Core.CommandBar In explorer.CommandBars
                        For Each button As Microsoft.Office.Core.CommandBarButton In bar.Controls
                            button.Execute()
                        Next
                    Next
                Case "list"
                    List(inbox)
                Case "quit"
                    addIn.OnBeginShutdown(custom)
                    addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    Return False
                Case Else
                    Console.WriteLine("Unknown command: " & line)
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Return True
    End Function

    Private Sub List(ByVal folder As MAPIFolder)
        Console.WriteLine(folder.Name)
        For Each mail As MailItem In folder.Items
            Console.WriteLine("  " & mail.Subject & If(mail.UnRead, " (unread)", " (read)"))
        Next
        For Each subFolder As MAPIFolder In folder.Folders
            List(subFolder)
        Next
    End Sub

    ''' <summary>
    ''' A mail file: header lines up to the first blank line, then the body, HTML where the
    ''' Content-Type is text/html; each attachment line counts one attachment.
    ''' </summary>
    Private Function ReadMail(ByVal file As String) As MailItem
        Dim lines() As String = IO.File.ReadAllLines(file)
        Dim headerCount As Integer = Array.IndexOf(lines, "")
        If headerCount < 0 Then headerCount = lines.Length
        Dim headers As New Specialized.NameValueCollection
        For Each header As String In lines.Take(headerCount)
            Dim colon As Integer = header.IndexOf(":"c)
            If colon > 0 Then headers(header.Substring(0, colon).Trim()) = header.Substring(colon + 1).Trim()
        Next
        Dim body As String = String.Join(vbCrLf, lines.Skip(headerCount + 1))

        Dim message As New IMessage
        Dim mail As New MailItem
        mail.MAPIOBJECT = message
        mail.Size = New IO.FileInfo(file).Length
        mail.Subject = If(headers("Subject"), "")
        mail.SenderName = If(headers("From"), "")
        If Not DateTime.TryParse(headers("Date"), mail.SentOn) Then mail.SentOn = Now
        message.Props(Tags.PR_SUBJECT) = New MapiTypes.MapiString(mail.Subject)
        message.Props(Tags.PR_SENDER_EMAIL_ADDRESS) = New MapiTypes.MapiString(Text.RegularExpressions.Regex.Match(mail.SenderName, "[^<\s]+@[^>\s]+").Value)
        message.Props(Tags.PR_CLIENT_SUBMIT_TIME) = New MapiTypes.MapiSysTime(mail.SentOn)
        message.Props(Tags.PR_CREATION_TIME) = New MapiTypes.MapiSysTime(Now)
        message.Props(Tags.PR_TRANSPORT_MESSAGE_HEADERS) = New MapiTypes.MapiString(String.Join(vbCrLf, lines.Take(headerCount)))
        If Not headers("To") Is Nothing Then message.Props(Tags.PR_DISPLAY_TO) = New MapiTypes.MapiString(headers("To"))
        If Not headers("Cc") Is Nothing Then message.Props(Tags.PR_DISPLAY_CC) = New MapiTypes.MapiString(headers("Cc"))
        If If(headers("Content-Type"), "").StartsWith("text/html") Then
            message.Props(Tags.PR_HTML) = New MapiTypes.MapiBinary(Text.Encoding.UTF8.GetBytes(body))
        Else
            message.Props(Tags.PR_BODY_A) = New MapiTypes.MapiString(body)
        End If
        message.Attachments = lines.Count(Function(l) l.StartsWith("Content-Disposition: attachment"))
        Return mail
    End Function
End Module
