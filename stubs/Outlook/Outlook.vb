' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): an in-memory mailbox,
' with only the members that spamato4outlook calls.
Option Compare Text

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlDefaultFolders
        olFolderInbox = 6
    End Enum

    Public Enum OlUserPropertyType
        olYesNo = 6
    End Enum

    Public Class Application
        Private ReadOnly mapi As [NameSpace]
        Private ReadOnly explorer As New Explorer

        Public Sub New(ByVal address As String)
            mapi = New [NameSpace](address)
        End Sub

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return mapi
        End Function

        Public Function ActiveExplorer() As Explorer
            Return explorer
        End Function
    End Class

    Public Class Recipient
        Public Address As String
    End Class

    Public Class [NameSpace]
        Public ReadOnly CurrentUser As New Recipient
        Public ReadOnly MAPIOBJECT As MAPI33.IMAPISession
        Private ReadOnly inbox As New MAPIFolder("Inbox")

        Public Sub New(ByVal address As String)
            CurrentUser.Address = address
            MAPIOBJECT = New MAPI33.IMAPISession(address)
        End Sub

        Public ReadOnly Property Session() As [NameSpace]
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The mailbox keeps only the Inbox and the folders below it.</summary>
        Public Function GetDefaultFolder(ByVal folder As OlDefaultFolders) As MAPIFolder
            Return inbox
        End Function

        Public Function GetItemFromID(ByVal entryID As String) As Object
            Dim mail As MailItem = inbox.Find(entryID)
            If mail Is Nothing Then Throw New ArgumentException("No item has the EntryID " & entryID)
            Return mail
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Name As String
        Public ReadOnly EntryID As String = Guid.NewGuid().ToString("N")
        Public ReadOnly Items As New Items(Me)
        Public ReadOnly Folders As New Folders

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Friend Function Find(ByVal entryID As String) As MailItem
            For Each mail As MailItem In Items
                If mail.EntryID = entryID Then Return mail
            Next
            For Each folder As MAPIFolder In Folders
                Dim mail As MailItem = folder.Find(entryID)
                If Not mail Is Nothing Then Return mail
            Next
            Return Nothing
        End Function
    End Class

    Public Class Folders
        Inherits List(Of MAPIFolder)

        Public Shadows Function Item(ByVal name As String) As MAPIFolder
            Dim folder As MAPIFolder = Find(Function(f) f.Name = name)
            If folder Is Nothing Then Throw New ArgumentException("No folder is named " & name)
            Return folder
        End Function

        Public Shadows Function Add(ByVal name As String) As MAPIFolder
            Dim folder As New MAPIFolder(name)
            MyBase.Add(folder)
            Return folder
        End Function
    End Class

    ''' <summary>A folder's mails, read and changed by several threads at once.</summary>
    Public Class Items
        Implements IEnumerable

        Private ReadOnly folder As MAPIFolder
        Private ReadOnly mails As New List(Of MailItem)

        Public Event ItemAdd(ByVal Item As Object)

        Friend Sub New(ByVal folder As MAPIFolder)
            Me.folder = folder
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock mails
                    Return mails.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As MailItem
            Get
                SyncLock mails
                    Return mails(index - 1)
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock mails
                ' Enumerates a copy taken under the lock, so mails added, removed or moved during
                ' a loop do not change it; Outlook's Items enumerate the live folder.
                Return mails.ToArray().GetEnumerator()
            End SyncLock
        End Function

        Friend Sub Add(ByVal mail As MailItem)
            mail.Parent = folder
            SyncLock mails
                mails.Add(mail)
            End SyncLock
            ' ItemAdd is raised at once on the adding thread, outside the lock; Outlook raises it
            ' on its own thread and may skip it when many items arrive together.
            RaiseEvent ItemAdd(mail)
        End Sub

        Friend Sub Remove(ByVal mail As MailItem)
            SyncLock mails
                mails.Remove(mail)
            End SyncLock
        End Sub
    End Class

    Public Class MailItem
        Public EntryID As String = Guid.NewGuid().ToString("N")
        Public Parent As MAPIFolder
        Public Subject As String
        Public SenderName As String
        Public SentOn As Date
        Public Size As Long
        Public UnRead As Boolean = True
        Public ReadOnly UserProperties As New UserProperties
        Public MAPIOBJECT As MAPI33.IMessage

        ''' <summary>The in-memory mailbox holds every change at once: there is nothing to write.</summary>
        Public Sub Save()
        End Sub

        ''' <summary>Like Outlook, the mail moves under a new EntryID; the old one is gone.</summary>
        Public Function Move(ByVal destination As MAPIFolder) As MailItem
            ' MemberwiseClone is shallow, so the moved mail shares its UserProperties and
            ' MAPIOBJECT with the old object.
            Dim moved As MailItem = CType(MemberwiseClone(), MailItem)
            moved.EntryID = Guid.NewGuid().ToString("N")
            Parent.Items.Remove(Me)
            destination.Items.Add(moved)
            Return moved
        End Function
    End Class

    Public Class UserProperties
        Private ReadOnly properties As New List(Of UserProperty)

        Public Function Find(ByVal name As String) As UserProperty
            Return properties.Find(Function(p) p.Name = name)
        End Function

        ''' <summary>
        ''' type is ignored, so Value takes any object rather than only the Boolean that an olYesNo
        ''' property holds in Outlook.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal type As OlUserPropertyType) As UserProperty
            Dim prop As New UserProperty
            prop.Name = name
            properties.Add(prop)
            Return prop
        End Function
    End Class

    Public Class UserProperty
        Public Name As String
        Public Value As Object
    End Class

    Public Class Explorer
        Public ReadOnly CommandBars As New Microsoft.Office.Core.CommandBars
        Public ReadOnly Selection As New ArrayList
    End Class
End Namespace
