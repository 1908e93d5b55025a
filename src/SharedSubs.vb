Imports System.Net
Imports System.Net.Mail

Public Class SharedSubs
	Public Shared Sub WriteToLogFile(message As String)
		File.AppendAllText(Path.Combine(My.Application.Info.DirectoryPath, "eMailService.log"), Format(Date.Now, "yyyy-MM-dd HH:mm:ss ") & message & Environment.NewLine)
	End Sub

	' The index file of a saved file (extension .idx): the current mail's From, To, Subject and Sent.
	Public Shared Sub CreateMailIndexFile(fileName As String)
		File.WriteAllLines(Path.ChangeExtension(fileName, ".idx"), {"From: " & Globals.OutgoingSMTPtoAddress, "To: " & Globals.MailtoAddress, "Subject: " & Globals.OutgoingSMTPsubject, "Sent: " & Globals.OutgoingSMTPsentdate})
	End Sub

	' Tells the sender by SMTP that the mail was received; the template adds a table of the attachments.
	Public Shared Sub SendAutoReply(Optional attachmentTable As String = "")
		Try
			Using smtp As New SmtpClient(Globals.OutgoingSMTPserver, Globals.OutgoingSMTPport),
				reply As New MailMessage(Globals.SharedMailboxEmail, Globals.OutgoingSMTPtoAddress, "RE: " & Globals.OutgoingSMTPsubject,
					"<p>Your email sent " & Globals.OutgoingSMTPsentdate & " was received.</p>" & attachmentTable) With {.IsBodyHtml = True}
				smtp.Send(reply)
			End Using
			WriteToLogFile("Autoreply sent to " & Globals.OutgoingSMTPtoAddress)
		Catch ex As System.Exception
			WriteToLogFile("ERROR:" & ex.Message)
		End Try
	End Sub

	Public Shared Sub SendAutoReplyTemplate(files As AttachmentFiles)
		Dim table = "<table><tr><th>" & files.FileNameHeader & "</th><th>" & files.FileStatusHeader & "</th></tr>"
		For Each item In files.Items
			table &= "<tr><td>" & WebUtility.HtmlEncode(item.Name) & "</td><td>" & item.Status & "</td></tr>"
		Next
		SendAutoReply(table & "</table>")
	End Sub
End Class
