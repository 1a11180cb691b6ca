Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Office.Interop.Outlook
Imports spamato4outlook
Imports Xunit

''' <summary>
''' What the add-in does, run as the Outlook stand-in's host loads it; the server on port 7998 is the
''' Spamato stand-in, or the test itself where it must see or hold up a request.
''' </summary>
Public Class AddInTests
    Implements IDisposable

    ''' <summary>
    ''' Read once after the host has started, since Host.Application only exists after Host.Start;
    ''' the spam folder is looked up by name as a subfolder of the inbox.
    ''' </summary>
    Private ReadOnly inbox As MAPIFolder
    Private ReadOnly spamFolder As MAPIFolder
    ''' <summary>
    ''' Created but not started: each test chooses whether port 7998 accepts connections, via
    ''' StartSpamato or a direct server.Start, or leaves it closed so connections are refused.
    ''' </summary>
    Private ReadOnly server As New TcpListener(IPAddress.Loopback, 7998)

    Public Sub New()
        Host.Start(GetType(Connect).Assembly.Location, "spamato4outlook.Connect", "Tester@Example.ORG")
        inbox = Host.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        spamFolder = inbox.Folders.Item("Spam")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The add-in is told to quit before the listener stops.
        Host.Execute("quit")
        server.Stop()
    End Sub

    Private Sub StartSpamato()
        server.Start()
        ' A background thread, so a Serve call that never returns cannot keep the test run alive.
        Dim serving As New Threading.Thread(Sub() Spamato.Serve(server, New String() {"viagra"}))
        serving.IsBackground = True
        serving.Start()
    End Sub

    Private Shared Sub Deliver(ByVal mail As String)
        ' Mails use LF line ends, with headers, a blank line, then the body; the host is handed
        ' the path of a temp file, not the text.
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, mail)
        Host.Execute("deliver " & file)
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 10 seconds, about 200 tries, then checks once more so the result
    ''' reflects the state at the deadline.
    ''' </summary>
    Private Shared Function Within(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(10)
        While Not condition() AndAlso Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function

    Private Shared Function Subjects(ByVal folder As MAPIFolder) As String
        ' Comma-joined subjects in item order, with " (read)" on read mails, so comparing to
        ' "Offer" asserts the folder holds exactly that one unread mail.
        Return String.Join(",", folder.Items.Cast(Of MailItem).Select(Function(m) m.Subject & If(m.UnRead, "", " (read)")))
    End Function

    ''' <summary>
    ''' Takes the next request on port 7998, runs beforeAnswer, then answers with the verdict in two
    ''' pieces, as a reply split into TCP segments arrives.
    ''' </summary>
    Private Function Answer(ByVal verdict As String, Optional ByVal beforeAnswer As Action = Nothing) As Xml.XmlElement
        Assert.True(Within(AddressOf server.Pending))
        Using client As TcpClient = server.AcceptTcpClient()
            ' A read that gets no data for 10 seconds throws instead of hanging the test.
            client.ReceiveTimeout = 10000
            Dim received As New IO.MemoryStream
            Dim buffer(65535) As Byte
            ' The whole buffer is decoded on each pass, so a multi-byte character split across
            ' reads is never judged half-decoded.
            Do Until Text.Encoding.UTF8.GetString(received.ToArray()).EndsWith("</message>")
                received.Write(buffer, 0, client.GetStream().Read(buffer, 0, buffer.Length))
            Loop
            ' Runs after the full request has arrived but before any reply byte is sent, while the
            ' add-in is still waiting for its verdict.
            If Not beforeAnswer Is Nothing Then beforeAnswer()
            Dim result() As Byte = Text.Encoding.UTF8.GetBytes("<message type=""result""><result>" & verdict & "</result></message>")
            ' The first 20 bytes end inside the attribute value, at "<message type=""resul"; the
            ' 200 ms pause makes the add-in see an incomplete reply first.
            client.GetStream().Write(result, 0, 20)
            Threading.Thread.Sleep(200)
            client.GetStream().Write(result, 20, result.Length - 20)
            ' Parsing happens after replying, and it fails the test if the request is not
            ' well-formed XML.
            Dim request As New Xml.XmlDocument
            request.LoadXml(Text.Encoding.UTF8.GetString(received.ToArray()))
            Return request.DocumentElement
        End Using
    End Function

    <Fact>
    Public Sub NewSpamMovesUnreadToSpamAndHamStays()
        StartSpamato()
        Deliver("Subject: Lunch" & vbLf & vbLf & "At noon?")
        ' Only this mail carries the word given to Serve, uppercase and inside HTML.
        Deliver("Subject: Offer" & vbLf & "Content-Type: text/html" & vbLf & vbLf & "<b>VIAGRA</b>")
        Assert.True(Within(Function() Subjects(spamFolder) = "Offer"))
        Assert.Equal("Lunch", Subjects(inbox))
    End Sub

    <Fact>
    Public Sub ButtonRechecksSpamThatCameWhileTheServerWasDown()
        Dim log As String = IO.Path.Combine(Connect.GetProgrammPath(), "spamato4outlook.log")
        ' Deleted first so the "Connection refused" check can only match an entry written by this
        ' test.
        IO.File.Delete(log)
        Deliver("Subject: Cheap viagra" & vbLf & vbLf & "Buy now")
        Assert.True(Within(Function() IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).Contains("Connection refused")))
        Assert.Equal("Cheap viagra", Subjects(inbox))
        StartSpamato()
        Host.Execute("click")
        Assert.True(Within(Function() Subjects(spamFolder) = "Cheap viagra"))
    End Sub

    <Fact>
    Public Sub RequestCarriesTheMailAndTheUsersAddress()
        server.Start()
        ' The euro sign's three bytes straddle the first and second 10000-byte chunks of the body.
        Dim body As String = New String("x"c, 9999) & ChrW(&H20AC) & New String("x"c, 30000) & " & <end>"
        Deliver("Subject: Offer <1>" & vbLf & "From: Eve <eve@example.org>" & vbLf & "To: Tester" & vbLf & "Cc: Bob" & vbLf & vbLf & body & vbLf & "Content-Disposition: attachment")
        Dim request As Xml.XmlElement = Answer("ham")
        Assert.Equal("check", request.GetAttribute("type"))
        Assert.Equal("tester@example.org", request.GetAttribute("user"))
        Assert.Equal("Offer <1>", request("subject").InnerText)
        ' The bare address, without the display name.
        Assert.Equal("eve@example.org", request("sender").InnerText)
        Assert.Equal("Tester", request("to").InnerText)
        Assert.Equal("Bob", request("cc").InnerText)
        ' The mail has no Content-Type header.
        Assert.Equal("plain", request("body").GetAttribute("format"))
        Assert.Equal(body & vbLf & "Content-Disposition: attachment", request("body").InnerText)
        Assert.Equal("1", request("attachments").InnerText)
    End Sub

    <Fact>
    Public Sub ButtonPictureFilesAreFound()
        Dim button As Microsoft.Office.Core.CommandBarButton = Host.Application.ActiveExplorer().CommandBars(0).Controls(0)
        ' Passes if loading picture 0 onto the first control of the first command bar throws
        ' nothing.
        Assert.Null(Record.Exception(Sub() IconHelper.LoadPicture(button, 0)))
    End Sub

    ''' <summary>Only the last mail is sent: the others would reach the server first or after it.</summary>
    <Fact>
    Public Sub MailTooLargeOrAlreadyCheckedIsNotSent()
        server.Start()
        ' The body length equals Connect.maxSpamSize.
        Deliver("Subject: Large viagra" & vbLf & vbLf & New String("x"c, CInt(Connect.maxSpamSize)))
        Deliver("Subject: Checked" & vbLf & vbLf & "Hi")
        Assert.Equal("Checked", Answer("ham")("subject").InnerText)
        Dim checkedMail As MailItem = inbox.Items.Cast(Of MailItem).First(Function(m) m.Subject = "Checked")
        ' Moving the mail to spam and back puts it in the inbox a second time.
        checkedMail.Move(spamFolder).Move(inbox)
        Deliver("Subject: Last" & vbLf & vbLf & "Hi")
        ' "Last" being the next request shows neither earlier mail was sent before it; the 500 ms
        ' wait and empty queue show none follow.
        Assert.Equal("Last", Answer("ham")("subject").InnerText)
        Threading.Thread.Sleep(500)
        Assert.False(server.Pending())
    End Sub

    <Fact>
    Public Sub NoMailIsSentAfterShutdown()
        server.Start()
        Host.Execute("quit")
        Deliver("Subject: Late viagra" & vbLf & vbLf & "Hi")
        ' No request may be pending half a second after delivery, because the add-in was told to
        ' quit before it.
        Threading.Thread.Sleep(500)
        Assert.False(server.Pending())
    End Sub

    <Fact>
    Public Sub MailReadBeforeTheAnswerStays()
        server.Start()
        Deliver("Subject: Read viagra" & vbLf & vbLf & "Hi")
        ' The Items index starts at 1, and at this point the inbox holds only this mail.
        Answer("spam", Sub() inbox.Items(1).UnRead = False)
        Deliver("Subject: Unread viagra" & vbLf & vbLf & "Hi")
        Answer("spam")
        Assert.True(Within(Function() Subjects(spamFolder) = "Unread viagra"))
        Assert.Equal("Read viagra (read)", Subjects(inbox))
    End Sub
End Class
