' The settings, read from the registry key below under the same names, and the current mail's values.
Public Module Globals
	''' <summary>
	''' The registry key all settings are read from; the tests' Settings helper writes under this
	''' same constant, so both stay in step.
	''' </summary>
	Public Const SettingsKey As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration"

	Public eMailServer, GraphAuthorityFormat, eMailUsername, eMailPassword, SharedMailboxEmail, emailProfileName As String
	Public eMailfilter, eMailattachmentFile, DownloadOption, eMailAttachmentPath, BackUpeMailPath As String
	Public SaveUnknownAttachment, SaveUnknownAttachmentPath, emailDeleteMoveBox, EnableAutoReply As String
	Public emailDeleteMove As Boolean
	Public OutgoingSMTPserver As String, OutgoingSMTPport As Integer
	Public AttachmentFileStatusOK As String = "OK", AttachmentFileStatusNG As String = "NG"

	Public GraphServiceClient As Microsoft.Graph.GraphServiceClient
	Public InboxFolderID, emailMoveToFolderID, MailUID, SuccessMail As String
	Public OutgoingSMTPsubject, OutgoingSMTPtoAddress, OutgoingSMTPsentdate, OutgoingSMTPbody, MailtoAddress As String
	Public AttachmentFileCount As Integer

	Public Sub ReadSettings()
		For Each name In {"eMailServer", "eMailUsername", "eMailPassword", "SharedMailboxEmail", "emailProfileName", "eMailfilter", "eMailattachmentFile", "DownloadOption",
				"eMailAttachmentPath", "BackUpeMailPath", "SaveUnknownAttachment", "SaveUnknownAttachmentPath", "emailDeleteMoveBox", "EnableAutoReply"}
			' Each name must match a Public String field of Globals exactly, because GetField is
			' case-sensitive. A misspelt name makes GetField return Nothing, and SetValue then
			' throws NullReferenceException.
			GetType(Globals).GetField(name).SetValue(Nothing, Setting(name))
		Next
		GraphAuthorityFormat = Setting("GraphAuthorityFormat", "https://login.microsoftonline.com/{0}")
		' Only the exact text "1" gives True. Text such as "true", "yes" or a missing value all
		' give False.
		emailDeleteMove = Setting("emailDeleteMove") = "1"
		OutgoingSMTPserver = Setting("OutgoingSMTPserver", "localhost")
		' CInt throws on text such as "abc", which ends the whole check in CheckMail's handler.
		OutgoingSMTPport = CInt(Setting("OutgoingSMTPport", "25"))
	End Sub

	Private Function Setting(name As String, Optional defaultValue As String = "") As String
		' GetValue returns defaultValue when the value is missing but Nothing when the key itself
		' is missing, so the If covers both cases.
		Return If(My.Computer.Registry.GetValue(SettingsKey, name, defaultValue), defaultValue)
	End Function
End Module
