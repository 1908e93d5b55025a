' Downloads mail from a shared mailbox through Microsoft Graph with app-only (client credentials)
' sign-in, saves matching attachments and optional EML backups to disk, then marks each message
' read and moves or deletes it. GraphBuilderAsync stores a GraphServiceClient in
' Globals.GraphServiceClient, and every Graph call here reads that shared client, so it must be
' built before GetFolderID or a download runs. DownloadGraphMailAsync rebuilds it itself before
' reading the inbox. For each message it fills Globals with subject, sender, date, recipient and
' body for the later merge and auto-reply steps. Failures are written to the log file and not
' rethrown.
Imports System.IO
Imports System.Net.Http.Headers
Imports Microsoft.Graph
Imports Microsoft.Identity.Client
Imports System.Text.RegularExpressions

Public Class Graph

	''' <summary>
	''' Runs synchronously despite its name and returns an already completed task; its only effect
	''' is replacing Globals.GraphServiceClient.
	''' </summary>
	Private Shared Function GraphBuilderAsync() As Task
		'Microsoft Graph Authentication
		SharedSubs.WriteToLogFile("Try build Graph Builder")

		' The stored e-mail username serves as the app's client ID and the stored password as its
		' client secret. The tenant comes from eMailServer placed into the authority format.
		Dim authorityURL As String = String.Format(Globals.GraphAuthorityFormat, Globals.eMailServer)

		'scope: "https://graph.microsoft.com/.default", grant_type: "client_credentials", client_id: Client
		Dim authBuilder As IConfidentialClientApplication =
		ConfidentialClientApplicationBuilder.Create(clientId:=Globals.eMailUsername).WithClientSecret(clientSecret:=Globals.eMailPassword).
		WithAuthority(New Uri(authorityURL), True).
		Build()

		Dim scopes As String() = {"https://graph.microsoft.com/.default"}

		' No token is fetched here; the client only receives a delegate that fetches one per
		' request.
		Globals.GraphServiceClient = GetAuthenticatedGraphClient(authBuilder, scopes)
		Return Task.CompletedTask	' Return a completed task
	End Function

	''' <summary>
	''' Each outgoing Graph request runs the delegate, which asks MSAL for an app-only token for the
	''' given scopes and sets it as the Bearer header before the request is sent.
	''' </summary>
	Private Shared Function GetAuthenticatedGraphClient(ByVal app As IConfidentialClientApplication, ByVal scopes As String()) As GraphServiceClient
		Dim authenticateRequestAsyncDelegate = CType(Async Function(requestMessage)
														 Dim result As AuthenticationResult = Await app.AcquireTokenForClient(scopes).ExecuteAsync()
														 requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", result.AccessToken)
													 End Function, AuthenticateRequestAsyncDelegate)

		' Points every request built from this client at the v1.0 endpoint.
		Return New GraphServiceClient("https://graph.microsoft.com/V1.0/", New DelegateAuthenticationProvider(authenticateRequestAsyncDelegate), Nothing)
	End Function

	Public Shared Function AcquireToken3()
	End Function

	''' <summary>
	''' Keeps only word characters, dots, @ and hyphens, so "My file (1).pdf" becomes "Myfile1.pdf".
	''' The result is used as part of file names on disk.
	''' </summary>
	Public Shared Function RemoveUnwantedChar(strIn As String) As String
		Try
			'Exclude all special char, but not (. and @)
			Return Regex.Replace(input:=strIn, pattern:="[^\w\.@-]", replacement:="")
		Catch ex As RegexMatchTimeoutException
			Return String.Empty
		End Try
	End Function

	''' <summary>
	''' Any failure while building the client is only logged, so Globals.GraphServiceClient keeps
	''' whatever value it had before.
	''' </summary>
	Public Shared Async Sub LoadGraphClient()
		SharedSubs.WriteToLogFile("try to Load Graph Client")
		Try
			Await GraphBuilderAsync()
		Catch ex As System.Exception
			SharedSubs.WriteToLogFile(ex.Message)
		End Try
	End Sub

	Public Shared Async Function AcquireToken() As Task(Of String)
		Dim token As String
		SharedSubs.WriteToLogFile("Acqurie Graph Token")
		Return token
	End Function

	Public Shared Async Function AcquireToken2() As Task(Of String)
		Dim token As String
		Return token
	End Function

	Public Shared Async Function AcquireToken4() As Task(Of String)
		Dim token As String
		Return token
	End Function

	''' <summary>
	''' Returns the Id of the first top-level folder whose display name equals FolderName exactly
	''' (case-sensitive). A Graph service error is logged and gives an empty string.
	''' </summary>
	Public Shared Async Function GetFolderID(FolderName As String) As Task(Of String)
		'Reading FolderID base on folderName
		Dim FolderCollectionPage As Microsoft.Graph.IUserMailFoldersCollectionPage
		SharedSubs.WriteToLogFile("Get Graph Folder ID")
		Try
			'Get folder collection
			SharedSubs.WriteToLogFile("Get folder collection from " & Globals.SharedMailboxEmail)
			' Only the folders in the page returned by this single request are searched.
			FolderCollectionPage = Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).MailFolders.Request().GetAsync()
			For Each CurrentMailFolder As MailFolder In FolderCollectionPage
				If CurrentMailFolder.DisplayName = FolderName Then
					Return CurrentMailFolder.Id
				End If
			Next
		Catch ex As Microsoft.Graph.ServiceException
			SharedSubs.WriteToLogFile(ex.Message)
			Return String.Empty    ' Return Folder mentioned doesn't exist
		End Try
	End Function

	''' <summary>
	''' Needs Globals.InboxFolderID, and Globals.emailMoveToFolderID when moving, to be set
	''' beforehand. Any exception outside the inner Try blocks stops processing of the remaining
	''' messages.
	''' </summary>
	Public Shared Async Sub DownloadGraphMailAsync()

		SharedSubs.WriteToLogFile("Start Graph download from profile " & Globals.emailProfileName)
		Try
			Dim messagesPage As Microsoft.Graph.IMailFolderMessagesCollectionPage

			' Try to get token based on tanant, clientID, clientSecret -> Build Graph First!!!
			Graph.GraphBuilderAsync().GetAwaiter().GetResult()

			Dim InboxFolderID As String = Globals.InboxFolderID
			Dim emailMoveToFolderID As String = Globals.emailMoveToFolderID
			' A missing inbox ID skips the whole import and only logs it.
			If InboxFolderID Is Nothing Then
				SharedSubs.WriteToLogFile("Could not get FolderID, skip importing")
			Else
				SharedSubs.WriteToLogFile("Get all email from " & Globals.SharedMailboxEmail)
				messagesPage = Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).MailFolders(id:=InboxFolderID).Messages.Request().GetAsync()

				For Each CurrentMessage As Microsoft.Graph.Message In messagesPage
					' "Unseen" keeps unread messages and "Seen" keeps read ones; any other filter
					' value processes every message.
					If Globals.eMailfilter = "Unseen" Then
						If CurrentMessage.IsRead = False Then
						Else
							SharedSubs.WriteToLogFile("Skip email, status is not: Unseen")
							Continue For
						End If
					ElseIf Globals.eMailfilter = "Seen" Then
						If CurrentMessage.IsRead = True Then
						Else
							SharedSubs.WriteToLogFile("Skip email, status is not: Seen")
							Continue For
						End If
					End If

					' A message without a subject gets the literal text "Nothing" so the log and
					' reply have a value.
					If CurrentMessage.Subject = Nothing Then
						Globals.OutgoingSMTPsubject = "Nothing"
					Else
						Globals.OutgoingSMTPsubject = CurrentMessage.Subject
					End If

					SharedSubs.WriteToLogFile("Subject: " & Globals.OutgoingSMTPsubject)
					SharedSubs.WriteToLogFile("From: " & CurrentMessage.From.EmailAddress.Address.ToString)
					Globals.OutgoingSMTPtoAddress = CurrentMessage.From.EmailAddress.Address.ToString
					SharedSubs.WriteToLogFile("Sent: " & CurrentMessage.SentDateTime.ToString)
					Globals.OutgoingSMTPsentdate = CurrentMessage.SentDateTime.ToString
					Dim attachmentsPage As Microsoft.Graph.IMessageAttachmentsCollectionPage

					' MailtoAddress is overwritten per recipient, so it ends holding the last To
					' address.
					For Each item In CurrentMessage.ToRecipients
						SharedSubs.WriteToLogFile("To: " & item.EmailAddress.Address.ToString)
						Globals.MailtoAddress = item.EmailAddress.Address
					Next

					SharedSubs.WriteToLogFile("Try to get bodytext")
					Globals.OutgoingSMTPbody = CurrentMessage.Body.Content

					Dim attachmentFiles = New ArrayList()
					Dim attachmentStatus = New AttachmentFiles()

					attachmentStatus.FileNameHeader = "File Names"
					attachmentStatus.FileStatusHeader = "Status"

					' Backup runs only when the registry value is exactly "1". A backup failure is
					' logged and the message is still processed.
					If My.Computer.Registry.GetValue(Globals.SettingsKey, "BackUpeMailOnDisk", Nothing) = "1" Then
						Try
							SharedSubs.WriteToLogFile("Try to save EML file on disk")
							'Create dir
							My.Computer.FileSystem.CreateDirectory(Globals.BackUpeMailPath & Globals.emailProfileName)

							' Builds ProfileName\yyyyMMdd_<GUID>.eml under the backup path, so
							' repeated runs on the same day do not collide.
							Dim inboundeMail As String = String.Format(Globals.BackUpeMailPath & Globals.emailProfileName & "\" & Format(Date.Now, "yyyyMMdd_") & UniqueGUID.myGUID() & ".eml")
							'user/shared/message/eMailID/content
							Using graphStream As Stream = Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).Messages(id:=CurrentMessage.Id).Content.Request.GetAsync()
								Using graphFileStream As New FileStream(inboundeMail, FileMode.Create)
									graphStream.CopyTo(graphFileStream)
								End Using
							End Using
							SharedSubs.WriteToLogFile("Backup email to disk")
						Catch ex As System.Exception
							SharedSubs.WriteToLogFile("ERROR:" & ex.Message)
						End Try
					End If

					attachmentsPage = Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).Messages(id:=CurrentMessage.Id).Attachments.Request().GetAsync()

					' The count includes every attachment, not only accepted ones, and later
					' decides which auto-reply is sent.
					Globals.AttachmentFileCount = attachmentsPage.Count
					For Each CurrentAttachment As Microsoft.Graph.Attachment In attachmentsPage
						' Takes up to three characters after the last dot, upper-cased, so
						' "scan.pdf" gives "PDF" and "photo.jpeg" gives "JPE". A name without a
						' dot starts from its first character, e.g. "readme" gives "REA". Only
						' file attachments can match.
						If TypeOf CurrentAttachment Is FileAttachment AndAlso Globals.eMailattachmentFile.Contains(UCase(Mid(CurrentAttachment.Name, InStrRev(CurrentAttachment.Name, ".") + 1, 3))) Then 'Check if file ext matches
							SharedSubs.WriteToLogFile("Try downloading file: " & CurrentAttachment.Name)
							Dim FullAttachmentFileName As String
							' "Attachments only" writes straight to the attachment path; every
							' other option stages files in TMP for merging. Names are path, GUID
							' and cleaned name joined with no separator.
							If Globals.DownloadOption = "Attachments only" Then
								FullAttachmentFileName = Globals.eMailAttachmentPath & UniqueGUID.myGUID() & RemoveUnwantedChar(CurrentAttachment.Name)
							Else
								FullAttachmentFileName = Globals.eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & RemoveUnwantedChar(CurrentAttachment.Name)
								My.Computer.FileSystem.CreateDirectory(Globals.eMailAttachmentPath & "TMP")
							End If

							' Marks that this message produced at least one accepted attachment;
							' it is reset to "0" after the message is finished.
							Globals.SuccessMail = "1"
							SharedSubs.WriteToLogFile("Save correct attachment file to " & FullAttachmentFileName)
							System.IO.File.WriteAllBytes(FullAttachmentFileName, DirectCast(CurrentAttachment, Microsoft.Graph.FileAttachment).ContentBytes) ' Download Attachment
							If Globals.DownloadOption <> "Attachments only" Then
								' The check runs on the whole path, upper-cased. The converter's
								' returned path replaces the saved TIF path, so later steps use
								' the converted file.
								If UCase(FullAttachmentFileName).Contains(".TIF") Then
									SharedSubs.WriteToLogFile("Try to convert TIF to PDF")
									FullAttachmentFileName = TIF2PDF.TIFstartTIF2PDF(FullAttachmentFileName)
								End If
								'Create a list with all filename that were moved. So they can be merged
								attachmentFiles.Add(FullAttachmentFileName)
							End If
							' Called with the final path, which after conversion is the
							' converter's output.
							SharedSubs.CreateMailIndexFile(FullAttachmentFileName)
							SharedSubs.WriteToLogFile("Add files to list of OK attachments")
							attachmentStatus.Items.Add(New AttachmentItem(CurrentAttachment.Name, Globals.AttachmentFileStatusOK))
						Else 'Dump wrong file types
							' Unaccepted file attachments are saved only when
							' SaveUnknownAttachment is "1". Other attachment kinds are never
							' written but are still listed as NG.
							If Globals.SaveUnknownAttachment = "1" AndAlso TypeOf CurrentAttachment Is FileAttachment Then
								SharedSubs.WriteToLogFile("Save wrong filetype to " & Globals.SaveUnknownAttachmentPath & Globals.emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(CurrentAttachment.Name))
								My.Computer.FileSystem.CreateDirectory(Globals.SaveUnknownAttachmentPath & Globals.emailProfileName)
								System.IO.File.WriteAllBytes(Globals.SaveUnknownAttachmentPath & Globals.emailProfileName & "\" & UniqueGUID.myGUID() & RemoveUnwantedChar(CurrentAttachment.Name), DirectCast(CurrentAttachment, Microsoft.Graph.FileAttachment).ContentBytes) ' Download Attachment
							End If

							SharedSubs.WriteToLogFile("Try add " & CurrentAttachment.Name & " to NG attachments")
							attachmentStatus.Items.Add(New AttachmentItem(CurrentAttachment.Name, Globals.AttachmentFileStatusNG))
						End If
					Next

					' Merge PDF with mail body if needed
					If Globals.DownloadOption = "" Or Globals.DownloadOption = "Attachments only" Then
						SharedSubs.WriteToLogFile("Downloadoption = " & Globals.DownloadOption)
					Else
						' The body PDF path is derived from Globals.MailUID and put before or
						' after the attachments. Other non-empty options merge the attachments
						' alone.
						If Globals.DownloadOption = "email and attachments in one file (email first page)" Then attachmentFiles.Insert(0, Globals.eMailAttachmentPath & "TMP\" & Globals.MailUID & "_BODY.pdf")
						If Globals.DownloadOption = "email and attachments in one file (email last page)" Then attachmentFiles.Insert(attachmentFiles.Count, Globals.eMailAttachmentPath & "TMP\" & Globals.MailUID & "_BODY.pdf")
						TMPmove_merge.MoveMerge(Globals.DownloadOption, attachmentFiles.ToArray(GetType(String)))
					End If

					'Mark email as read
					Dim updateMessage As Message = New Message()
					' Only IsRead is set, so the update changes no other property of the message.
					updateMessage.IsRead = True
					Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).Messages(id:=CurrentMessage.Id).Request().UpdateAsync(updateMessage)

					'Delete or move the email.
					Try
						' Move or delete failures are logged and do not stop the auto-reply or the
						' next message.
						If Globals.emailDeleteMove Then
							SharedSubs.WriteToLogFile("Move email to other folder: " & Globals.emailDeleteMoveBox)
							Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).Messages(id:=CurrentMessage.Id).Move(emailMoveToFolderID).Request.PostAsync()
						Else
							SharedSubs.WriteToLogFile("Delete email from server")
							Await Globals.GraphServiceClient.Users(id:=Globals.SharedMailboxEmail).Messages(id:=CurrentMessage.Id).Request().DeleteAsync()
						End If
					Catch ex As System.Exception
						SharedSubs.WriteToLogFile("ERROR:" & ex.Message)
					End Try

					If Globals.EnableAutoReply = "1" Then
						SharedSubs.WriteToLogFile("Send an autoreply")

						' With more than one attachment the reply uses the template carrying the
						' per-file OK/NG list; otherwise the plain reply is sent.
						If Globals.AttachmentFileCount > 1 Then
							SharedSubs.SendAutoReplyTemplate(attachmentStatus)
						Else
							SharedSubs.SendAutoReply()
						End If
					Else
						SharedSubs.WriteToLogFile("Do not send an autoreply")
					End If

					' Resetting here keeps one message's success flag from carrying into the next
					' message.
					Globals.SuccessMail = "0"
					SharedSubs.WriteToLogFile("Reset successmail value and goto next file")
				Next
			End If

		Catch ex As System.Exception
			SharedSubs.WriteToLogFile(ex.Message)
		End Try

	End Sub

End Class
