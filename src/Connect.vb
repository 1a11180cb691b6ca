Option Compare Text
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core

''' <summary>
''' The add-in that Outlook creates: it finds the Inbox and its Spam folder, starts the checker,
''' hands it each new mail of the Inbox and adds the toolbar button that rechecks the selection.
''' </summary>
<Runtime.InteropServices.ProgId("spamato4outlook.Connect")> _
Public Class Connect
    Implements Extensibility.IDTExtensibility2

    Public Shared oNameSpace As Outlook.NameSpace
    Public Shared oSpamFolder As Outlook.MAPIFolder
    Public Shared mapiWrapper As MapiWrapper
    ''' <summary>A mail larger than this, in bytes, is not sent to Spamato.</summary>
    Public Shared maxSpamSize As Long = 256 * 1024
    Private Shared logLock As New Object()

    Private applicationObject As Outlook.Application
    Private mailChecker As MailChecker
    Private WithEvents inboxItems As Outlook.Items
    Private WithEvents spamatoButton As Office.CommandBarButton

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        applicationObject = CType(application, Outlook.Application)
        oNameSpace = applicationObject.GetNamespace("MAPI")
        Dim inbox As Outlook.MAPIFolder = oNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        Try
            oSpamFolder = inbox.Folders.Item("Spam")
        Catch ex As Exception
            oSpamFolder = inbox.Folders.Add("Spam")
        End Try
        mapiWrapper = New MapiWrapper
        mailChecker = New MailChecker
        inboxItems = inbox.Items
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        Try
            Dim bar As Office.CommandBar = applicationObject.ActiveExplorer.CommandBars.Add("Spamato", Office.MsoBarPosition.msoBarTop, False, True)
            spamatoButton = bar.Controls.Add(Office.MsoControlType.msoControlButton, Temporary:=True)
            spamatoButton.Caption = "Spamato"
            spamatoButton.Style = Office.MsoButtonStyle.msoButtonIconAndCaption
            bar.Visible = True
            IconHelper.LoadPicture(spamatoButton, 0)
        Catch ex As Exception
            logAtSpamato("[Connect:OnStartupComplete] " + ex.Message)
        End Try
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        mailChecker.stopThreads()
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

    Private Sub inboxItems_ItemAdd(ByVal Item As Object) Handles inboxItems.ItemAdd
        If TypeOf Item Is Outlook.MailItem Then mailChecker.addMail(CType(Item, Outlook.MailItem))
    End Sub

    Private Sub spamatoButton_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles spamatoButton.Click
        For Each item As Object In applicationObject.ActiveExplorer.Selection
            If TypeOf item Is Outlook.MailItem Then mailChecker.recheckMail(CType(item, Outlook.MailItem))
        Next
    End Sub

    ''' <summary>The add-in's own folder, also where a host runs a shadow copy of it.</summary>
    Public Shared Function GetProgrammPath() As String
        Return IO.Path.GetDirectoryName(New Uri(GetType(Connect).Assembly.CodeBase).LocalPath)
    End Function

    ''' <summary>Appends a line with the time to the log beside the add-in; called from many threads.</summary>
    Public Shared Sub logAtSpamato(ByVal text As String)
        Try
            SyncLock logLock
                IO.File.AppendAllText(IO.Path.Combine(GetProgrammPath(), "spamato4outlook.log"), Now.ToString("s") + " " + text + Environment.NewLine)
            End SyncLock
        Catch ex As Exception
            ' A log that cannot be written must not end the thread that logs.
        End Try
    End Sub
End Class
