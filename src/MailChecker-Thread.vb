' Hands Outlook mails to a pool of fifty PooledMailThread workers for checking. addMail marks and
' saves each mail, then, holding lockObject, either passes a SimpleMailReference to a free worker
' or queues it in mailsToCheck. One background thread runs checkMails about once a second, or
' sooner after wakeUp. Holding the same lock, it hands references from getMail to free workers.
' Once alive is False, addMail returns at once and checkMails exits.
Option Compare Text
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class MailChecker
    Dim threadPool As New ArrayList
    Dim mailsToCheck As New ArrayList
    Dim thread As Threading.Thread
    Dim alive As Boolean = True
    Dim lockObject As New Object()

    Public Sub New()
        For z As Integer = 1 To 50
            Dim t As PooledMailThread = New PooledMailThread(Me)
            threadPool.Add(t)
        Next
        ' As a background thread it does not keep the process alive, and its priority is below
        ' normal.
        thread = New Threading.Thread(AddressOf checkMails)
        thread.IsBackground = True
        thread.Priority = Threading.ThreadPriority.BelowNormal
        thread.Start()
    End Sub

    Public Sub addMail(ByRef mail As Outlook.MailItem)
        If Not alive Then Return
        Try
            'Sicherstellen, dass die Mail nur einmal geprüft wird.
            If SimpleMailReference.isCheckedBySpamato(mail) Then Return
            'Markierung jetzt schon vornehmen
            SimpleMailReference.markCheckedBySpamato(mail)

            'Mail bereits jetzt abspeichern lassen (prophylaktisch).
            SimpleMailReference.saveMail(mail)

            ' Mails larger than Connect.maxSpamSize are still marked and saved above, but are
            ' never dispatched or queued, and a later addMail returns early for them.
            Dim CurrentSizeOutlook As Long = mail.Size 'Bei grossen Mails sehr expensive
            If CurrentSizeOutlook <= Connect.maxSpamSize Then
                'Wird immer nur von einem Thread ausgeführt, da man aufwändige
                'Operationen aufruft.
                SyncLock lockObject
                    Dim item As New SimpleMailReference(mail, True)
                    Dim t As PooledMailThread = getAvailableThread()
                    ' With no free worker, the reference waits in mailsToCheck.
                    If t Is Nothing Then
                        mailsToCheck.Add(item)
                    Else
                        t.checkMail(item)
                    End If
                End SyncLock
            End If

        Catch ex As Exception
            Connect.logAtSpamato("[MailChecker:addMail] " + ex.Message)
            Connect.logAtSpamato(ex.StackTrace)
        End Try
        ' Reached after dispatching, queueing or skipping an oversized mail and after a logged
        ' exception, but not after the early returns above.
        wakeUp()
    End Sub

    Private Sub checkMails()
        While (alive)
            Try
                ' The outer Catch also absorbs a ThreadInterruptedException raised when wakeUp
                ' interrupts this thread while it waits for lockObject.
                SyncLock lockObject
                    Try
                        Dim nothingToDo As Boolean = False
                        While Not nothingToDo And alive
                            Dim t As PooledMailThread = getAvailableThread()
                            If t Is Nothing Then
                                nothingToDo = True
                            Else
                                Dim item As SimpleMailReference = getMail()
                                If Not item Is Nothing Then
                                    t.checkMail(item)
                                Else
                                    nothingToDo = True
                                End If
                            End If
                        End While
                    Catch ex As Exception
                        Connect.logAtSpamato("[MailChecker:checkMails] " + ex.Message)
                        Connect.logAtSpamato(ex.StackTrace)
                    End Try
                End SyncLock
            Catch ignored As Exception

            End Try
            If Not alive Then Return
            ' An Interrupt from wakeUp ends this Sleep with a ThreadInterruptedException, which
            ' the empty Catch swallows so that the next pass starts at once.
            Try
                'Sicherstellen, dass auch dieser Thread im Leerlauf etwas erholung bekommt.
                Threading.Thread.Sleep(1000)
            Catch ignored As Exception

            End Try

        End While
    End Sub

    Public Sub wakeUp()
        Try
            thread.Interrupt()
        Catch ex As Exception
            Connect.logAtSpamato("[MailChecker:wakeUp] " + ex.Message)
            Connect.logAtSpamato(ex.StackTrace)
        End Try
    End Sub
End Class
