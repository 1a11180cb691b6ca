Option Compare Text
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class MailChecker
    ''' <summary>Called under lockObject.</summary>
    Private Function getAvailableThread() As PooledMailThread
        For Each t As PooledMailThread In threadPool
            If Not t.isBusy Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>Takes the oldest waiting mail off the queue; called under lockObject.</summary>
    Private Function getMail() As SimpleMailReference
        If mailsToCheck.Count = 0 Then Return Nothing
        Dim item As SimpleMailReference = CType(mailsToCheck(0), SimpleMailReference)
        mailsToCheck.RemoveAt(0)
        Return item
    End Function

    ''' <summary>Queues the mail for a recheck, whether it was checked before or not.</summary>
    Public Sub recheckMail(ByRef mail As Outlook.MailItem)
        SyncLock lockObject
            mailsToCheck.Add(New SimpleMailReference(mail, False))
        End SyncLock
        wakeUp()
    End Sub

    Public Sub stopThreads()
        alive = False
        For Each t As PooledMailThread In threadPool
            t.stopThread()
        Next
        wakeUp()
    End Sub
End Class
