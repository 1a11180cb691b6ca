' Stand-in for the MAPI33 library and its Mapi33Util helper: MAPI objects that hold their
' properties by tag in memory, with only the members that spamato4outlook calls.
Option Compare Text

Namespace MAPI33
    Public Enum [Error]
        Success = 0
        NotFound = &H8004010F
        NotEnoughMemory = &H8007000E
    End Enum

    ''' <summary>MAPI's property tags: the property's id in the high word, its type in the low word.</summary>
    Public Enum Tags
        PR_SUBJECT = &H37001E
        PR_CLIENT_SUBMIT_TIME = &H390040
        PR_TRANSPORT_MESSAGE_HEADERS = &H7D001E
        PR_SENDER_EMAIL_ADDRESS = &HC1F001E
        PR_DISPLAY_CC = &HE03001E
        PR_DISPLAY_TO = &HE04001E
        PR_BODY_A = &H1000001E
        PR_HTML = &H10130102
        PR_ADDRTYPE = &H3002001E
        PR_EMAIL_ADDRESS = &H3003001E
        PR_CREATION_TIME = &H30070040
    End Enum

    Public Class MAPI
        Public Enum TYPE
            IndividualRecipient = 6
        End Enum

        ''' <summary>The objects live in memory: there is no subsystem to start.</summary>
        Public Shared Sub Initialize(ByVal init As Object)
        End Sub
    End Class

    Public Class ENTRYID
        Friend ReadOnly Entry As IUnknown

        Friend Sub New(ByVal entry As IUnknown)
            Me.Entry = entry
        End Sub
    End Class

    Public Class IUnknown
        ''' <summary>Releases nothing: the garbage collector frees the object.</summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public Class IMAPIProp
        Inherits IUnknown

        ''' <summary>Larger strings and binaries must be read with OpenProperty, as in MAPI.</summary>
        Private Const MAX_PROPERTY_SIZE As Integer = 32 * 1024

        Friend ReadOnly Props As New Dictionary(Of Tags, MapiTypes.Value)

        Public Function GetProps(ByVal tags() As Tags, ByVal flags As Integer, ByRef values() As MapiTypes.Value) As [Error]
            values = New MapiTypes.Value(tags.Length - 1) {}
            For i As Integer = 0 To tags.Length - 1
                ' Stops at the first missing tag with NotFound and leaves the later values empty;
                ' MAPI's GetProps instead fills every slot, marks each missing property with an
                ' error value and returns a warning.
                If Not Props.TryGetValue(tags(i), values(i)) Then Return [Error].NotFound
                If values(i).Bytes().Length > MAX_PROPERTY_SIZE Then Return [Error].NotEnoughMemory
            Next
            Return [Error].Success
        End Function
    End Class

    Public Class IMailUser
        Inherits IMAPIProp

        Public Shared Function FromIUnknown(ByVal obj As IUnknown) As IMailUser
            Return CType(obj, IMailUser)
        End Function
    End Class

    Public Class IMessage
        Inherits IMAPIProp

        Friend Attachments As Integer

        Public Function GetAttachmentTable(ByVal flags As Integer, ByRef table As IMAPITable) As [Error]
            ' flags are ignored, and the table knows only its row count, not the attachments'
            ' columns.
            table = New IMAPITable(Attachments)
            Return [Error].Success
        End Function

        Public Function OpenProperty(ByVal tag As Tags, ByVal iid As Guid, ByVal options As UInteger, ByVal flags As Integer, ByRef obj As IUnknown) As [Error]
            Dim value As MapiTypes.Value = Nothing
            ' iid, options and flags are ignored, and every property that is found opens as an
            ' IStream; MAPI refuses an interface that the property cannot be opened with.
            If Not Props.TryGetValue(tag, value) Then Return [Error].NotFound
            obj = New IStream(value.Bytes())
            Return [Error].Success
        End Function
    End Class

    Public Class IMAPITable
        Inherits IUnknown

        Private ReadOnly rows As Integer

        Friend Sub New(ByVal rows As Integer)
            Me.rows = rows
        End Sub

        Public Function GetRowCount(ByRef count As Integer) As [Error]
            count = rows
            Return [Error].Success
        End Function
    End Class

    Public Class IStream
        Inherits IUnknown

        Public Shared ReadOnly IID As New Guid("0000000C-0000-0000-C000-000000000046")
        Private ReadOnly data As IO.MemoryStream

        Friend Sub New(ByVal bytes() As Byte)
            data = New IO.MemoryStream(bytes)
        End Sub

        Public Shared Function FromIUnknown(ByVal obj As IUnknown) As IStream
            Return CType(obj, IStream)
        End Function

        Public Function Read(ByVal buffer() As Byte, ByVal count As UInteger, ByRef bytesRead As Integer) As [Error]
            bytesRead = data.Read(buffer, 0, CInt(count))
            Return [Error].Success
        End Function
    End Class

    ''' <summary>The session of the profile's user, who is its identity.</summary>
    Public Class IMAPISession
        Inherits IUnknown

        Private ReadOnly identity As New IMailUser

        Friend Sub New(ByVal address As String)
            identity.Props(Tags.PR_ADDRTYPE) = New MapiTypes.MapiString("SMTP")
            identity.Props(Tags.PR_EMAIL_ADDRESS) = New MapiTypes.MapiString(address)
        End Sub

        Public Function QueryIdentity(ByRef entryID As ENTRYID) As [Error]
            entryID = New ENTRYID(identity)
            Return [Error].Success
        End Function

        Public Function OpenEntry(ByVal entryID As ENTRYID, ByVal iid As Guid, ByVal flags As Integer, ByRef type As MAPI.TYPE, ByRef obj As IUnknown) As [Error]
            obj = entryID.Entry
            ' Any other object leaves type as the caller passed it, while MAPI's OpenEntry always
            ' reports the object's type.
            If TypeOf obj Is IMailUser Then type = MAPI.TYPE.IndividualRecipient
            Return [Error].Success
        End Function
    End Class
End Namespace

Namespace MAPI33.MapiTypes
    Public MustInherit Class Value
        ''' <summary>The property's content as OpenProperty's stream gives it.</summary>
        Friend MustOverride Function Bytes() As Byte()
    End Class

    Public Class MapiString
        Inherits Value

        Public ReadOnly Value As String

        Public Sub New(ByVal value As String)
            Me.Value = value
        End Sub

        Friend Overrides Function Bytes() As Byte()
            Return Text.Encoding.UTF8.GetBytes(Value)
        End Function
    End Class

    Public Class MapiBinary
        Inherits Value

        Public ReadOnly Value() As Byte

        Public Sub New(ByVal value() As Byte)
            Me.Value = value
        End Sub

        Friend Overrides Function Bytes() As Byte()
            Return Value
        End Function
    End Class

    Public Class MapiSysTime
        Inherits Value

        Public ReadOnly Value As DateTime

        Public Sub New(ByVal value As DateTime)
            Me.Value = value
        End Sub

        Friend Overrides Function Bytes() As Byte()
            Return BitConverter.GetBytes(Value.ToFileTimeUtc())
        End Function
    End Class
End Namespace

Namespace Mapi33Util
    Public Class MapiUtil
        Public Shared Function getSession(ByVal mapiNameSpace As Microsoft.Office.Interop.Outlook.NameSpace) As MAPI33.IMAPISession
            Return mapiNameSpace.MAPIOBJECT
        End Function

        Public Shared Function getMessage(ByVal mail As Microsoft.Office.Interop.Outlook.MailItem, ByVal session As MAPI33.IMAPISession) As MAPI33.IMessage
            Return mail.MAPIOBJECT
        End Function
    End Class
End Namespace
