Option Compare Text
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' What a checker thread keeps of a mail: its EntryID and its folder's, so that the mail is looked
''' up again, and found only if it is still there, when the answer comes.
''' </summary>
Public Class SimpleMailReference
    Private Const CHECKED_PROPERTY As String = "CheckedBySpamato"

    Private mailID As String
    Private folderID As String
    Public ReadOnly isFirstCheck As Boolean

    Public Sub New(ByRef mail As Outlook.MailItem, ByVal isFirstCheck As Boolean)
        mailID = mail.EntryID
        folderID = CType(mail.Parent, Outlook.MAPIFolder).EntryID
        Me.isFirstCheck = isFirstCheck
    End Sub

    Public Function getFolderID() As String
        Return folderID
    End Function

    Public Shared Function isCheckedBySpamato(ByRef mail As Outlook.MailItem) As Boolean
        Dim checked As Outlook.UserProperty = mail.UserProperties.Find(CHECKED_PROPERTY)
        Return Not checked Is Nothing AndAlso CBool(checked.Value)
    End Function

    Public Shared Sub markCheckedBySpamato(ByRef mail As Outlook.MailItem)
        mail.UserProperties.Add(CHECKED_PROPERTY, Outlook.OlUserPropertyType.olYesNo).Value = True
    End Sub

    Public Shared Sub saveMail(ByRef mail As Outlook.MailItem)
        mail.Save()
    End Sub

    ''' <summary>Nothing when the mail is gone, moved or deleted.</summary>
    Public Shared Function getOriginalMail(ByRef reference As SimpleMailReference) As Outlook.MailItem
        Try
            Return CType(Connect.oNameSpace.GetItemFromID(reference.mailID), Outlook.MailItem)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function getMapiMail(ByRef mail As Outlook.MailItem) As MapiMail
        Return Connect.mapiWrapper.GetMapiMail(mail)
    End Function
End Class
