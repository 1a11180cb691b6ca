' Stand-in for the Spamato spam-filter server: it calls a mail spam when its subject or either
' body holds a word of its word list, in any case.
Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml

Public Module Spamato
    ''' <summary>Spamato.exe WORDLIST [PORT]: listens on 127.0.0.1, port 7998 by default.</summary>
    Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, Integer.Parse(args(1)), 7998))
        listener.Start()
        Console.WriteLine("Listening on " & listener.LocalEndpoint.ToString())
        Serve(listener, IO.File.ReadAllLines(args(0)))
    End Sub

    ''' <summary>Answers one connection after the other until the listener is stopped.</summary>
    Public Sub Serve(ByVal listener As TcpListener, ByVal words() As String)
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As SocketException
                Return
            End Try
            Try
                Answer(client.GetStream(), words)
            Catch ex As Exception
                Console.WriteLine("Bad request: " & ex.Message)
            Finally
                client.Close()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Reads the request up to the end tag of its root element (the client then waits for the
    ''' answer, so there is no end of stream to read to) and answers it.
    ''' </summary>
    Private Sub Answer(ByVal stream As NetworkStream, ByVal words() As String)
        Dim type As String = Nothing
        Dim element As String = Nothing
        Dim texts As New Dictionary(Of String, String)
        Dim reader As XmlReader = XmlReader.Create(stream)
        Do While reader.Read()
            If reader.NodeType = XmlNodeType.Element Then
                If reader.Depth = 0 Then type = reader.GetAttribute("type") Else element = reader.Name
            ElseIf reader.NodeType = XmlNodeType.Text Then
                texts(element) = reader.Value
            ElseIf reader.NodeType = XmlNodeType.EndElement And reader.Depth = 0 Then
                Exit Do
            End If
        Loop
        Dim checkedText As String = ""
        For Each name As String In New String() {"subject", "body", "html"}
            If texts.ContainsKey(name) Then checkedText &= texts(name) & vbLf
        Next
        Dim verdict As String = "ham"
        For Each word As String In words
            If word <> "" AndAlso checkedText.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0 Then verdict = "spam"
        Next
        Dim result() As Byte = Text.Encoding.UTF8.GetBytes("<message type=""result""><result>" & verdict & "</result></message>")
        stream.Write(result, 0, result.Length)
        Console.WriteLine(type & " " & If(texts.ContainsKey("subject"), texts("subject"), "") & " " & verdict)
    End Sub
End Module
