Imports System.Threading

' The service: checks the shared mailbox at start and then every CheckInterval milliseconds.
Public Class ImportService
	Inherits ServiceProcess.ServiceBase

	Private Const CheckInterval As Integer = 60000
	Private ReadOnly CheckTimer As New Timer(AddressOf RunCheck)

	Public Shared Sub Main()
		ServiceProcess.ServiceBase.Run(New ImportService())
	End Sub

	Protected Overrides Sub OnStart(args As String())
		' One-shot: due now with no period. The first check starts at once, and later checks are
		' scheduled only by RunCheck.
		CheckTimer.Change(0, Timeout.Infinite)
	End Sub

	Private Sub RunCheck(state As Object)
		CheckMail()
		' Re-armed only after the check ends, so checks never overlap. With a 10 s check, the next
		' starts 70 s after the previous one began.
		CheckTimer.Change(CheckInterval, Timeout.Infinite)
	End Sub

	Public Shared Sub CheckMail()
		' Settings are reread on every check. An exception skips the remaining steps, and only its
		' message is logged.
		Try
			SharedSubs.WriteToLogFile("Read settings")
			Globals.ReadSettings()
			Graph.LoadGraphClient()
			Globals.InboxFolderID = Graph.GetFolderID("Inbox").GetAwaiter().GetResult()
			Globals.emailMoveToFolderID = Graph.GetFolderID(Globals.emailDeleteMoveBox).GetAwaiter().GetResult()
			Graph.DownloadGraphMailAsync()
		Catch ex As System.Exception
			SharedSubs.WriteToLogFile(ex.Message)
		End Try
	End Sub
End Class
