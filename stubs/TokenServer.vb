' Stand-in for the sign-in service's token endpoint (client credentials), over https on localhost, which MSAL
' reaches through an authority such as https://localhost:8443/tfp/{0}/signin. Stubs.exe PORT CLIENT_ID SECRET CERT.pfx
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Public Module TokenServer
	Sub Main(args As String())
		Start(CInt(args(0)), args(1), args(2), args(3))
		Console.WriteLine("Token endpoint listening on port " & args(0))
		Threading.Thread.Sleep(Threading.Timeout.Infinite)
	End Sub

	Public Sub Start(port As Integer, clientId As String, clientSecret As String, certificateFile As String)
		Dim certificate As New X509Certificate2(certificateFile, "")
		Dim listener As New TcpListener(IPAddress.Loopback, port)
		listener.Start()
		Task.Run(Sub() Serve(listener, certificate, clientId, clientSecret))
	End Sub

	Private Sub Serve(listener As TcpListener, certificate As X509Certificate2, clientId As String, clientSecret As String)
		Do
			Using client = listener.AcceptTcpClient(), ssl As New SslStream(client.GetStream())
				Try
					ssl.AuthenticateAsServer(certificate)
					Answer(ssl, clientId, clientSecret)
				Catch ex As Exception
					Console.Error.WriteLine(ex.Message)
				End Try
			End Using
		Loop
	End Sub

	' Answers a POST of client_id and client_secret with a new bearer token, or the OAuth error invalid_client.
	Private Sub Answer(ssl As Stream, clientId As String, clientSecret As String)
		' Method and path are never read, so any request is treated as a token request.
		Dim reader As New StreamReader(ssl), line As String, length As Integer
		Do
			line = reader.ReadLine()
			If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15))
		Loop Until line = ""
		Dim body(length - 1) As Char
		reader.ReadBlock(body, 0, length)
		Dim form = New String(body).Split("&"c).Select(Function(pair) pair.Split("="c)).ToLookup(Function(pair) pair(0), Function(pair) Uri.UnescapeDataString(pair(1).Replace("+", " ")))
		' Only client_id and client_secret are checked. grant_type and scope are ignored, whereas
		' an OAuth token endpoint requires grant_type.
		Dim known = form("client_id").Contains(clientId) AndAlso form("client_secret").Contains(clientSecret)
		Dim json = If(known, "{""token_type"":""Bearer"",""expires_in"":3600,""access_token"":""" & Guid.NewGuid().ToString("N") & """}",
			"{""error"":""invalid_client"",""error_description"":""Invalid client secret provided.""}")
		Dim writer As New StreamWriter(ssl)
		writer.Write("HTTP/1.1 " & If(known, "200 OK", "401 Unauthorized") & vbCrLf & "Content-Type: application/json" & vbCrLf &
			"Content-Length: " & json.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & json)
		writer.Flush()
	End Sub
End Module
