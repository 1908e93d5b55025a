' Stand-in for the Microsoft.Graph v4 client: what Graph.vb calls, on a mailbox on disk under $GRAPH_MAILBOX: a folder
' per user, a subfolder per mail folder (name = id), an .eml per message (file name = id, "Status: RO" = read).
Imports System.Net.Http
Imports MimeKit

Namespace Microsoft.Graph
	Public Delegate Function AuthenticateRequestAsyncDelegate(request As HttpRequestMessage) As Task

	Public Class DelegateAuthenticationProvider
		Friend ReadOnly Authenticate As AuthenticateRequestAsyncDelegate
		Public Sub New(authenticate As AuthenticateRequestAsyncDelegate)
			Me.Authenticate = authenticate
		End Sub
	End Class

	Public Class ServiceException : Inherits Exception
		Public Sub New(message As String, Optional inner As Exception = Nothing)
			MyBase.New(message, inner)
		End Sub
	End Class

	Public Class MailFolder : Public Id, DisplayName As String : End Class
	Public Class EmailAddress : Public Address As String : End Class
	Public Class Recipient : Public EmailAddress As EmailAddress : End Class
	Public Class ItemBody : Public Content As String : End Class
	Public Class Attachment : Public Name As String : End Class
	Public Class FileAttachment : Inherits Attachment : Public ContentBytes As Byte() : End Class
	Public Class ItemAttachment : Inherits Attachment : End Class
	Public Class Message
		Public Id, Subject As String, IsRead As Boolean?, From As Recipient, SentDateTime As DateTimeOffset?
		Public ToRecipients As List(Of Recipient), Body As ItemBody
	End Class

	Public Interface IUserMailFoldersCollectionPage : Inherits IList(Of MailFolder) : End Interface
	Public Interface IMailFolderMessagesCollectionPage : Inherits IList(Of Message) : End Interface
	Public Interface IMessageAttachmentsCollectionPage : Inherits IList(Of Attachment) : End Interface
	Friend Class FolderPage : Inherits List(Of MailFolder) : Implements IUserMailFoldersCollectionPage : End Class
	Friend Class MessagePage : Inherits List(Of Message) : Implements IMailFolderMessagesCollectionPage : End Class
	Friend Class AttachmentPage : Inherits List(Of Attachment) : Implements IMessageAttachmentsCollectionPage : End Class

	' The client is also each request builder of its chains: Users(id).MailFolders(id).Messages(id)... then GetAsync etc.
	Public Class GraphServiceClient
		Private ReadOnly BaseUrl As String, Provider As DelegateAuthenticationProvider, Root As String = Environment.GetEnvironmentVariable("GRAPH_MAILBOX")
		Private User, Folder, Id, Part, Destination As String

		''' <summary>
		''' httpProvider is ignored. The real client sends requests through it to BaseUrl, while
		''' this stub answers from files under GRAPH_MAILBOX.
		''' </summary>
		Public Sub New(baseUrl As String, provider As DelegateAuthenticationProvider, httpProvider As Object)
			Me.BaseUrl = baseUrl
			Me.Provider = provider
		End Sub

		Public Function Users(id As String) As GraphServiceClient
			Return [With](Sub(c) c.User = id)
		End Function
		Public Function MailFolders(Optional id As String = Nothing) As GraphServiceClient
			Return [With](Sub(c) c.Folder = id)
		End Function
		Public Function Messages(Optional id As String = Nothing) As GraphServiceClient
			Return [With](Sub(c) c.Id = id)
		End Function
		Public Function Content() As GraphServiceClient
			Return [With](Sub(c) c.Part = "$value")
		End Function
		Public Function Attachments() As GraphServiceClient
			Return [With](Sub(c) c.Part = "attachments")
		End Function
		Public Function Move(destinationId As String) As GraphServiceClient
			Return [With](Sub(c) c.Destination = If(destinationId, ""))
		End Function
		Public Function Request() As GraphServiceClient
			Return Me
		End Function
		Private Function [With](change As Action(Of GraphServiceClient)) As GraphServiceClient
			Dim builder = CType(MemberwiseClone(), GraphServiceClient)
			change(builder)
			Return builder
		End Function

		Public Function GetAsync() As Task(Of Object)
			Return Send(HttpMethod.Get, Nothing)
		End Function
		Public Function PostAsync() As Task(Of Object)
			Return Send(HttpMethod.Post, Nothing)
		End Function
		Public Function UpdateAsync(update As Message) As Task(Of Object)
			Return Send(New HttpMethod("PATCH"), update)
		End Function
		Public Function DeleteAsync() As Task(Of Object)
			Return Send(HttpMethod.Delete, Nothing)
		End Function

		' As the real client, has the authentication provider sign each request.
		Private Function Send(method As HttpMethod, update As Message) As Task(Of Object)
			Dim request As New HttpRequestMessage(method, BaseUrl)
			Try
				' Unlike the real client, this stub blocks here and returns an already completed
				' task.
				Provider.Authenticate(request).GetAwaiter().GetResult()
			Catch ex As Exception
				Throw New ServiceException("An error occurred sending the request: " & ex.Message, ex)
			End Try
			' Any non-empty Bearer value passes; the real service also checks that the token is
			' valid.
			If request.Headers.Authorization?.Scheme <> "Bearer" OrElse request.Headers.Authorization.Parameter = "" Then Throw New ServiceException("InvalidAuthenticationToken")
			Return Task.FromResult(Answer(method, update, Path.Combine(Root, User)))
		End Function

		Private Function Answer(method As HttpMethod, update As Message, userDir As String) As Object
			If Not Directory.Exists(userDir) Then Throw New ServiceException("ErrorInvalidUser: " & User)
			If Id Is Nothing AndAlso Folder Is Nothing Then
				Dim folders As New FolderPage()
				folders.AddRange(Directory.GetDirectories(userDir).Select(Function(d) New MailFolder With {.Id = Path.GetFileName(d), .DisplayName = Path.GetFileName(d)}))
				Return folders
			ElseIf Id Is Nothing Then
				Dim messages As New MessagePage()
				' All messages come back in one page, sorted by file name. The real service
				' returns pages of limited size, with a link to the next page.
				messages.AddRange(Directory.GetFiles(FolderDir(userDir, Folder), "*.eml").OrderBy(Function(f) f).Select(AddressOf ToMessage))
				Return messages
			End If
			Dim file = Directory.GetFiles(userDir, Id & ".eml", SearchOption.AllDirectories).FirstOrDefault()
			If file Is Nothing Then Throw New ServiceException("ErrorItemNotFound: " & Id)
			If Part = "$value" Then Return New MemoryStream(System.IO.File.ReadAllBytes(file))
			If Destination IsNot Nothing Then
				Dim moved = Path.Combine(FolderDir(userDir, Destination), Path.GetFileName(file))
				System.IO.File.Move(file, moved)
				Return ToMessage(moved)
			ElseIf method = HttpMethod.Delete Then
				System.IO.File.Delete(file)
				Return Nothing
			End If
			Dim mail = MimeMessage.Load(file)
			If Part = "attachments" Then
				Dim attachments As New AttachmentPage()
				For Each attachment In mail.Attachments.OfType(Of MimePart)()
					Dim bytes As New MemoryStream()
					attachment.Content.DecodeTo(bytes)
					attachments.Add(New FileAttachment With {.Name = attachment.FileName, .ContentBytes = bytes.ToArray()})
				Next
				attachments.AddRange(mail.Attachments.OfType(Of MessagePart)().Select(Function(m) New ItemAttachment With {.Name = m.ContentDisposition.FileName}))
				Return attachments
			End If
			' Only IsRead is taken from the update; the real PATCH applies every property that is
			' set.
			mail.Headers("Status") = If(update.IsRead, "RO", "O")
			mail.WriteTo(file)
			Return ToMessage(file)
		End Function

		Private Shared Function FolderDir(userDir As String, id As String) As String
			If id = "" OrElse Not Directory.Exists(Path.Combine(userDir, id)) Then Throw New ServiceException("ErrorInvalidIdMalformed: folder " & id)
			Return Path.Combine(userDir, id)
		End Function

		Private Shared Function ToMessage(file As String) As Message
			Dim mail = MimeMessage.Load(file)
			Return New Message With {.Id = Path.GetFileNameWithoutExtension(file), .Subject = mail.Subject, .IsRead = If(mail.Headers("Status"), "").Contains("R"),
				.From = Recipient(mail.From.Mailboxes.First()), .SentDateTime = mail.Date, .ToRecipients = mail.To.Mailboxes.Select(AddressOf Recipient).ToList(),
				.Body = New ItemBody With {.Content = If(mail.HtmlBody, mail.TextBody)}}
		End Function

		Private Shared Function Recipient(box As MailboxAddress) As Recipient
			Return New Recipient With {.EmailAddress = New EmailAddress With {.Address = box.Address}}
		End Function
	End Class
End Namespace
