' A mail's attachments with their status, for the auto-reply.
Public Class AttachmentFiles
	Public FileNameHeader, FileStatusHeader As String
	Public Items As New List(Of AttachmentItem)
End Class

Public Class AttachmentItem
	Public Name, Status As String

	Public Sub New(name As String, status As String)
		Me.Name = name
		Me.Status = status
	End Sub
End Class
