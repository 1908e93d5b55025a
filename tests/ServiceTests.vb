' The service's own check against the stand-ins in stubs/ (after stubs/cert.sh) and an SMTP sink.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports iTextSharp.text.pdf
Imports MimeKit
Imports Xunit

Public Class ServiceTests
	Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "eMailServiceTests")
	''' <summary>
	''' The stub maps Users(id) to a folder of that name under GRAPH_MAILBOX, so this folder is the
	''' mailbox while SharedMailboxEmail names it.
	''' </summary>
	Private Shared ReadOnly Mailbox As String = Path.Combine(Root, "mailbox", "shared@contoso.com")
	Private Shared ReadOnly Log As String = Path.Combine(Path.GetDirectoryName(GetType(SharedSubs).Assembly.Location), "eMailService.log")
	''' <summary>
	''' A minimal PDF with one empty 99 by 99 point page. Every .pdf attachment carries it, so each
	''' adds one page to a merge.
	''' </summary>
	Private Const OnePagePdf As String = "%PDF-1.4" & vbLf & "1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj" & vbLf & "2 0 obj<</Type/Pages/Kids[3 0 R]/Count 1>>endobj" & vbLf &
		"3 0 obj<</Type/Page/Parent 2 0 R/MediaBox[0 0 99 99]>>endobj" & vbLf & "trailer<</Root 1 0 R>>"
	''' <summary>
	''' xUnit builds a new instance per test, so each test writes under its own GUID folder. The
	''' trailing "/" suits the code's concatenated paths.
	''' </summary>
	Private ReadOnly Output As String = Path.Combine(Root, Guid.NewGuid().ToString()) & "/"

	Shared Sub New()
		' Runs once before the first test. It places the stub mailbox under Root and starts the
		' token server on the port that GraphAuthorityFormat names.
		Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
		Environment.SetEnvironmentVariable("GRAPH_MAILBOX", Path.Combine(Root, "mailbox"))
		Directory.CreateDirectory(Mailbox & "/Inbox")
		Directory.CreateDirectory(Mailbox & "/Done")
		TokenServer.Start(8444, "client", "secret", "../../../../stubs/cert.pfx")
	End Sub

	Public Sub New()
		' Each test starts with no mail and no log. A value written by only one test, such as
		' OutgoingSMTPport, stays in the registry afterwards.
		For Each eml In Directory.GetFiles(Mailbox, "*.eml", SearchOption.AllDirectories)
			File.Delete(eml)
		Next
		File.Delete(Log)
		Directory.CreateDirectory(Output & "import")
		Settings("eMailServer=tenant", "GraphAuthorityFormat=https://localhost:8444/tfp/{0}/signin", "eMailUsername=client", "eMailPassword=secret",
			"SharedMailboxEmail=shared@contoso.com", "emailProfileName=profile", "eMailfilter=", "eMailattachmentFile=PDF;TIF", "DownloadOption=Attachments only",
			"eMailAttachmentPath=" & Output & "import/", "BackUpeMailOnDisk=0", "BackUpeMailPath=" & Output & "backup/", "SaveUnknownAttachment=0",
			"SaveUnknownAttachmentPath=" & Output & "unknown/", "emailDeleteMove=1", "emailDeleteMoveBox=Done", "EnableAutoReply=0")
	End Sub

	<Fact>
	Public Sub CheckSavesAttachmentsAndBackupsAndMovesUnreadMail()
		' First and third are unread and second is read, so the Unseen filter handles only first
		' and third. Two mails are moved to Done and the read mail is left in Inbox.
		Settings("eMailfilter=Unseen", "BackUpeMailOnDisk=1", "SaveUnknownAttachment=1", "eMailattachmentFile=PDF;TIF;EML")
		AddMail("first", False, "my file (1).pdf", "tool.exe", "fwd.eml")
		AddMail("second", True, "old.pdf")
		AddMail("third", False, "report [final].pdf")
		ImportService.CheckMail()
		Dim saved = Directory.GetFiles(Output & "import", "*myfile1.pdf").Single()
		Assert.Contains("Subject: first", File.ReadAllText(Path.ChangeExtension(saved, ".idx")))
		Assert.Single(Directory.GetFiles(Output & "import", "*reportfinal.pdf"))
		Assert.Empty(Directory.GetFiles(Output & "import", "*old.pdf"))
		Assert.Single(Directory.GetFiles(Output & "unknown/profile", "*tool.exe"))
		Assert.Equal(2, Directory.GetFiles(Output & "backup/profile", "*.eml").Length)
		Assert.Single(Directory.GetFiles(Mailbox & "/Inbox"))
		Assert.Equal(2, Directory.GetFiles(Mailbox & "/Done").Length)
	End Sub

	<Fact>
	Public Sub WrongSecretIsLoggedAndLeavesTheMailbox()
		Settings("eMailPassword=wrong")
		AddMail("first", False, "a.pdf")
		ImportService.CheckMail()
		' The token server's error_description reaches the log through the exception message, and
		' no mail is fetched or moved.
		Assert.Contains("Invalid client secret provided", File.ReadAllText(Log))
		Assert.Single(Directory.GetFiles(Mailbox & "/Inbox"))
		Assert.Empty(Directory.GetFiles(Output & "import"))
	End Sub

	<Fact>
	Public Sub GetFolderIDGivesIdNothingOrEmpty()
		' CheckMail loads the settings and the client first. Then an existing folder gives its id,
		' which the stub makes equal to its name. A missing folder gives Nothing, and an unknown
		' user gives an empty string.
		ImportService.CheckMail()
		Assert.Equal("Done", Graph.GetFolderID("Done").Result)
		Assert.Null(Graph.GetFolderID("Missing").Result)
		Globals.SharedMailboxEmail = "nobody@contoso.com"
		Assert.Equal(String.Empty, Graph.GetFolderID("Inbox").Result)
	End Sub

	<Theory>
	<InlineData("first", 1)>
	<InlineData("last", 4)>
	Public Sub CheckMergesMailAndAttachmentsIntoOnePdf(position As String, mailPage As Integer)
		Settings("DownloadOption=email and attachments in one file (email " & position & " page)")
		AddMail("a", False, "a.pdf")
		AddMail("merged", False, "scan.tif", "attached.pdf")
		ImportService.CheckMail()
		' Only the mail with scan.tif and attached.pdf yields four pages; the page count skips the
		' other mail's file.
		Dim reader = Directory.GetFiles(Output & "import", "*.pdf").Select(Function(f) New PdfReader(f)).Single(Function(r) r.NumberOfPages = 4)
		' iText writes the paragraph as a string literal in the page's content stream, so the raw
		' bytes hold it in parentheses.
		Assert.Contains("(Please import merged)", Encoding.ASCII.GetString(reader.GetPageContent(mailPage)))
		Assert.Empty(Directory.GetFiles(Output & "import/TMP"))
	End Sub

	<Fact>
	Public Sub AutoReplyTellsTheSenderWithATableForSeveralAttachmentsAfterTheMailIsDeleted()
		Dim received As New List(Of MimeMessage)
		Settings("emailDeleteMove=0", "EnableAutoReply=1", "OutgoingSMTPserver=localhost", "OutgoingSMTPport=" & SmtpSink(received))
		AddMail("one", False, "a.pdf")
		AddMail("two", False, "b.pdf", "tool.exe")
		ImportService.CheckMail()
		Assert.Equal(2, received.Count)
		Assert.All(received, Sub(reply) Assert.Equal("sender@example.com", reply.To.Mailboxes.Single().Address))
		' The stub lists one.eml before two.eml, so the replies arrive in that order: no table for
		' one attachment, and one row per file for two.
		Assert.DoesNotContain("<table>", received(0).HtmlBody)
		Assert.Contains("<td>b.pdf</td><td>OK</td></tr><tr><td>tool.exe</td><td>NG</td>", received(1).HtmlBody)
		Assert.Empty(Directory.GetFiles(Mailbox, "*.eml", SearchOption.AllDirectories))
	End Sub

	Private Shared Sub Settings(ParamArray pairs As String())
		For Each pair In pairs
			' Only the first "=" splits, so "a=b=c" gives name "a" and value "b=c", and
			' "eMailfilter=" gives an empty string.
			Microsoft.Win32.Registry.SetValue(Globals.SettingsKey, pair.Split("="c)(0), pair.Substring(pair.IndexOf("="c) + 1))
		Next
	End Sub

	Private Shared Sub AddMail(subject As String, read As Boolean, ParamArray attachments As String())
		Dim body As New BodyBuilder With {.TextBody = "Please import " & subject}
		For Each name In attachments
			' Non-PDF attachments hold the text "Subject: name". MimeKit attaches fwd.eml as a
			' message/rfc822 part, which the stub returns as an ItemAttachment.
			body.Attachments.Add(name, If(name = "scan.tif", File.ReadAllBytes("../../../scan.tif"),
				Encoding.ASCII.GetBytes(If(name.EndsWith(".pdf"), OnePagePdf, "Subject: " & name))))
		Next
		Dim mail As New MimeMessage({MailboxAddress.Parse("sender@example.com")}, {MailboxAddress.Parse("shared@contoso.com")}, subject, body.ToMessageBody())
		If read Then mail.Headers.Add("Status", "RO")
		' The subject is also the file name, which the stub uses as the message id, so subjects
		' must differ within a test.
		mail.WriteTo(Mailbox & "/Inbox/" & subject & ".eml")
	End Sub

	' An SMTP sink on a free port: keeps each mail it takes in received.
	Private Shared Function SmtpSink(received As List(Of MimeMessage)) As Integer
		Dim listener As New TcpListener(IPAddress.Loopback, 0)
		listener.Start()
		Task.Run(Sub() ServeSmtp(listener, received))
		Return CType(listener.LocalEndpoint, IPEndPoint).Port
	End Function

	Private Shared Sub ServeSmtp(listener As TcpListener, received As List(Of MimeMessage))
		Do
			' A bare SMTP exchange, one connection at a time. It sends 354 after DATA and reads
			' the message up to the lone dot, then answers 250 to every line until QUIT.
			Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
				writer.Write("220 sink" & vbCrLf)
				Dim line = reader.ReadLine()
				Do Until line = "QUIT"
					If line = "DATA" Then
						writer.Write("354 go on" & vbCrLf)
						received.Add(MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(ReadUntilDot(reader)))))
					End If
					writer.Write("250 ok" & vbCrLf)
					line = reader.ReadLine()
				Loop
			End Using
		Loop
	End Sub

	Private Shared Function ReadUntilDot(reader As StreamReader) As String
		Dim data = "", line = reader.ReadLine()
		Do Until line = "."
			data &= line & vbCrLf
			line = reader.ReadLine()
		Loop
		Return data
	End Function
End Class
