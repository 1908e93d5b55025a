Imports System.Net
Imports System.Text.RegularExpressions
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class TMPmove_merge
	' Writes the mail's own PDF at the _BODY.pdf name in Files, merges Files in their order into one PDF in
	' eMailAttachmentPath, with its index file, and empties TMP.
	Public Shared Sub MoveMerge(DownloadOption As String, Files As String())
		' The path is joined by plain concatenation, so eMailAttachmentPath must end with a
		' separator.
		Dim mergedFile = Globals.eMailAttachmentPath & UniqueGUID.myGUID() & ".pdf"
		SharedSubs.WriteToLogFile("Merge files (" & DownloadOption & ") to " & mergedFile)
		Try
			' The body PDF is rewritten from the current mail's values before merging. If no entry
			' ends in _BODY.pdf, First throws into the catch. The entry's place in Files sets the
			' mail's page: first gives page 1.
			WriteBodyPdf(Files.First(Function(f) f.EndsWith("_BODY.pdf")))
			Using output As New FileStream(mergedFile, FileMode.Create)
				Dim document As New Document()
				Dim copy As New PdfCopy(document, output)
				document.Open()
				' Pages are copied in Files order, so a one-page body followed by a three-page
				' attachment yields four pages.
				For Each pdfFile In Files
					Dim reader As New PdfReader(pdfFile)
					For page = 1 To reader.NumberOfPages
						copy.AddPage(copy.GetImportedPage(reader, page))
					Next
					reader.Close()
				Next
				document.Close()
			End Using
			SharedSubs.CreateMailIndexFile(mergedFile)
		Catch ex As System.Exception
			SharedSubs.WriteToLogFile("ERROR:" & ex.Message)
			File.Delete(mergedFile)
		Finally
			' This runs after success or failure alike, and it needs the TMP folder to exist.
			For Each tmpFile In Directory.GetFiles(Globals.eMailAttachmentPath & "TMP")
				File.Delete(tmpFile)
			Next
		End Try
	End Sub

	Private Shared Sub WriteBodyPdf(bodyFile As String)
		Using output As New FileStream(bodyFile, FileMode.Create)
			Dim document As New Document()
			PdfWriter.GetInstance(document, output)
			document.Open()
			For Each line In {"From: " & Globals.OutgoingSMTPtoAddress, "To: " & Globals.MailtoAddress, "Sent: " & Globals.OutgoingSMTPsentdate, "Subject: " & Globals.OutgoingSMTPsubject,
				WebUtility.HtmlDecode(Regex.Replace(If(Globals.OutgoingSMTPbody, ""), "<[^>]*>", ""))}
				document.Add(New Paragraph(line))
			Next
			document.Close()
		End Using
	End Sub
End Class
