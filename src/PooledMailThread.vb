Option Compare Text
Option Strict Off
Option Explicit On 

Public Class PooledMailThread
	
	Private mailChecker As MailChecker
	
	Private thread As System.Threading.Thread
	
	Private mail As SimpleMailReference
	
	Private busy As Boolean = False
	
	Private alive As Boolean = True
	
	' Wenn die Outlook-API (ich konnte bisher nicht herausfinden woran genau) sich aufhängt,
	' dann lässt sich die Applikation normal nur über das Task-Manager-Programm "TaskKill"
	' beenden. So ist es möglich die Application ohne Aufwand zu beenden.
	' Dieser Thread wird allerdings vom Betriebssystem solange offen gehalten, bis die
	' Applikation vollständig beendet wurde. Aus diesem Grund darf er nur als Hintergrund-Thread
	' laufen. Sonst bleibt die Application trotz Kill geöffnet.
	Public Sub New(ByRef mailChecker As MailChecker)
		
		Me.mailChecker = mailChecker
		
		thread = New System.Threading.Thread(AddressOf waitForMail)
		thread.IsBackground = True
		thread.Priority = System.Threading.ThreadPriority.BelowNormal
		thread.Start()
		
	End Sub
	
	Private Sub waitForMail()
		While(alive)
			If Not mail Is Nothing Then
				Try
					checkMail()
				Catch exc As Exception
					Connect.logAtSpamato("[PooledMailThread:WaitForMail] " & exc.Message)
					Connect.logAtSpamato(exc.StackTrace)
				Finally
					' These run even when the check throws, so the worker never stays busy and the
					' checker is woken to hand out the next mail.
					mail = Nothing
					setBusy(False)
					mailChecker.wakeUp()
				End Try
			Else
				Try
					System.Threading.Thread.Sleep(1000)
				Catch exc As Exception
				End Try
			End If
		End While
	End Sub
	
	Public Sub checkMail(ByRef mail As SimpleMailReference)
		' Busy is set before the mail is assigned, so isBusy is already true when the worker picks
		' it up.
		setBusy(True)
		Me.mail = mail
		' Interrupt wakes the worker from its one-second sleep, so the mail is checked at once
		' instead of at the next poll.
		thread.Interrupt()
	End Sub
	
	Private Sub checkMail()
		Dim stream As System.Net.Sockets.NetworkStream
		
		If alive Then
			Dim client As New System.Net.Sockets.TcpClient
			Try
				client.Connect("localhost", 7998)
				stream = client.GetStream
				If stream.CanWrite And stream.CanRead Then
					Dim response As Byte()
					Dim bytesRead As Integer
					Dim type As String
					Dim originalMail As Microsoft.Office.Interop.Outlook.MailItem
					Dim mapiMail As MapiMail
					
					If mail.isFirstCheck Then
						type = Configuration.MESSAGE_TYPES(0)
					Else
						type = Configuration.MESSAGE_TYPES(1)
					End If
					
					originalMail = SimpleMailReference.getOriginalMail(mail)
					mapiMail = SimpleMailReference.getMapiMail(originalMail)
					
					Dim request As Byte() = XMLMessage.CreateXMLMessageAsBytes(type, mapiMail)
					mapiMail.Dispose()
					stream.Write(request, 0, request.Length)
					
					' ReDim takes the upper bound, so the array holds ReceiveBufferSize + 1 bytes.
					ReDim response(client.ReceiveBufferSize)
					' The answer may come in several reads: reading goes on until what has come parses as a
					' whole message, or the server closes the connection.
					Dim received As New System.IO.MemoryStream
					Dim answer As XMLMessage = Nothing
					Do
						bytesRead = stream.Read(response, 0, client.ReceiveBufferSize)
						received.Write(response, 0, bytesRead)
						Try
							answer = XMLMessage.parseBytes(received.GetBuffer(), 0, CInt(received.Length))
						Catch exc As System.Xml.XmlException
							If bytesRead = 0 Then Throw
						End Try
					Loop While answer Is Nothing
					If Configuration.MESSAGE_TYPES(2).Equals(answer.getMessageType) Then
						Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = originalMail.Parent
						' Only a message that is still unread and still in the folder recorded for
						' it is moved, so one the user read or moved meanwhile stays put.
						If (Not originalMail Is Nothing) And originalMail.UnRead = True And mail.getFolderID.Equals(folder.EntryID) AndAlso "spam".Equals(answer.getResult) Then
							moveOriginal()
						End If
					End If
				End If
			Catch exc As Exception
				Connect.logAtSpamato("[PooledMailThread:checkMail] " & exc.Message)
				Connect.logAtSpamato(exc.StackTrace)
			Finally
				If Not stream Is Nothing Then
					stream.Close()
				End If
				If Not client Is Nothing Then
					client.Close()
				End If
			End Try
		End If
	End Sub
	
	Private Sub moveOriginal()
		If alive Then
			Try
				Dim originalMail As Microsoft.Office.Interop.Outlook.MailItem = SimpleMailReference.getOriginalMail(mail)
				If originalMail Is Nothing Then
					Exit Sub
				End If
				
				originalMail.UnRead = False
				' The source item is no longer valid after the move, so what identifies the copy is read
				' before it.
				Dim subject As String = originalMail.Subject
				Dim senderName As String = originalMail.SenderName
				Dim sentOn As Date = originalMail.SentOn
				originalMail.Move(Connect.oSpamFolder)
				
				Dim movedMail As Microsoft.Office.Interop.Outlook.MailItem
				Dim i As Integer
				' The moved copy is found by matching subject, sender and sent time, searching
				' from the last item, and the first match is marked unread again.
				For i = Connect.oSpamFolder.Items.Count To 1 Step -1
					movedMail = Connect.oSpamFolder.Items.Item(i)
					If ((subject.Equals(movedMail.Subject)) And (senderName.Equals(movedMail.SenderName))) And sentOn.Equals(movedMail.SentOn) Then
						movedMail.UnRead = True
						Exit For
					End If
				Next 
			Catch exc As Exception
				Connect.logAtSpamato("[PooledMailThread:moveOriginal] " & exc.Message)
				Connect.logAtSpamato(exc.StackTrace)
			End Try
		End If
	End Sub
	
	Private Sub setBusy(ByVal busy As Boolean)
		Me.busy = busy
	End Sub
	
	Public Function isBusy()
		isBusy = busy
	End Function
	
	Public Sub stopThread()
		' The loop exits after any mail in progress; the interrupt ends a pending sleep.
		alive = False
		thread.Interrupt()
	End Sub
End Class
