Option Compare Text
Imports System.Xml

''' <summary>
''' The messages exchanged with the Spamato server: a request, written from a mail, and the
''' server's answer, read from bytes.
''' </summary>
Public Class XMLMessage
    ''' <summary>
    ''' GetAttribute yields an empty string, not Nothing, when the answer's root element has no type
    ''' attribute.
    ''' </summary>
    Private messageType As String
    ''' <summary>
    ''' Stays Nothing when the answer has no result child; the summary's example sets it to "spam".
    ''' </summary>
    Private result As String

    ''' <summary>
    ''' The UTF-8 request &lt;message type="TYPE" user="OWN ADDRESS"&gt; with the mail's fields as
    ''' elements; the XmlWriter escapes their text.
    ''' </summary>
    Public Shared Function CreateXMLMessageAsBytes(ByVal type As String, ByRef mail As MapiMail) As Byte()
        Dim buffer As New IO.MemoryStream
        Dim settings As New XmlWriterSettings
        ' UTF8Encoding(False) keeps a byte-order mark out of the request bytes.
        settings.Encoding = New Text.UTF8Encoding(False)
        ' Characters are checked by default, so a mail field holding a character that XML forbids
        ' makes a write throw an ArgumentException out of this function.
        Using writer As XmlWriter = XmlWriter.Create(buffer, settings)
            writer.WriteStartElement("message")
            writer.WriteAttributeString("type", type)
            writer.WriteAttributeString("user", Connect.mapiWrapper.GetMainEMailAddress())
            writer.WriteElementString("subject", mail.Subject)
            writer.WriteElementString("sender", mail.Sender)
            writer.WriteElementString("to", mail.Receiver)
            writer.WriteElementString("cc", mail.CarbonCopy)
            ' The "s" format writes the date and time to the second, with no zone offset.
            writer.WriteElementString("sent", mail.SentOn.ToString("s"))
            writer.WriteElementString("received", mail.ReceivedTime.ToString("s"))
            writer.WriteElementString("headers", mail.HeaderLines)
            writer.WriteStartElement("body")
            writer.WriteAttributeString("format", mail.BodyFormat)
            writer.WriteString(mail.PlainTextBody)
            writer.WriteEndElement()
            writer.WriteElementString("html", mail.HTMLBody)
            writer.WriteElementString("attachments", mail.AttachmentCount.ToString())
            writer.WriteEndElement()
        End Using
        ' Taken after the Using block, whose disposal flushes any pending output; the writer
        ' leaves the MemoryStream open, so ToArray still works.
        Return buffer.ToArray()
    End Function

    ''' <summary>Reads an answer such as &lt;message type="result"&gt;&lt;result&gt;spam&lt;/result&gt;&lt;/message&gt;.</summary>
    Public Shared Function parseBytes(ByVal bytes() As Byte, ByVal offset As Integer, ByVal count As Integer) As XMLMessage
        Dim document As New XmlDocument
        ' Only count bytes from offset are parsed; malformed XML throws an XmlException to the
        ' caller.
        document.Load(New IO.MemoryStream(bytes, offset, count))
        Dim message As New XMLMessage
        message.messageType = document.DocumentElement.GetAttribute("type")
        ' First child element named result, or Nothing when there is none.
        Dim resultElement As XmlElement = document.DocumentElement("result")
        If Not resultElement Is Nothing Then message.result = resultElement.InnerText
        Return message
    End Function

    Public Function getMessageType() As String
        Return messageType
    End Function

    Public Function getResult() As String
        Return result
    End Function
End Class
