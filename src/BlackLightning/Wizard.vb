' Adapts the Wizard.exe front end by wrapping its data in packets bound for the game server. It
' also relays the login handshake between the front end connection and the server.
Imports System.Text.RegularExpressions

Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.LoginClients
Imports BlackLightning.PluginLib.Modules

Namespace BlackLightning
	''' <summary>Wraps Wizard.exe</summary>
	Friend Class Wizard
		Inherits FrontEnd

		''' <summary>Creates a Wizard instance</summary>
		Public Sub New()
			MyBase.New(vbLf, True, vbLf, vbLf)
		End Sub


		Public Overrides ReadOnly Property ExecutableFilename() As String
			Get
				Return "Wizard.exe"
			End Get
		End Property

		Public Overrides Sub SendPacket(ByVal Packet As TelroVik.Net.Packet)
			MyBase.SendPacket(Packet)
		End Sub

		Protected Overrides Function CreatePacket(ByVal Data As String) As TelroVik.Net.Packet
			If Data = "GOOD" & Environment.NewLine Then
				Return New RawBLPacket(Program.FrontEnd, Program.GameServer, Data)
			Else
				Return New RawBLPacket(Program.FrontEnd, Program.GameServer, Data)
			End If
		End Function

		Public Overrides Sub Handshake(ByVal Server As TelroVik.Net.Connection, ByVal FirstConnection As Boolean)
			Dim header As String
			Dim responseRegex As Regex

			' The first connection learns Identification from the front end. Later connections
			' resend it with SalFile.Key, so a first connection must come before any later one.
			If (FirstConnection) Then
				Dim identRegex As Regex = New Regex("([0-9a-f]*)" & vbLf & "(.*)" & vbLf)
				header = Connection.Receive()

				' Receives are appended until a hexadecimal line and a second line have arrived.
				' For example, "ab12\nWIZ\n" sets Identification to "WIZ".
				While (Not identRegex.IsMatch(header))
					header &= Connection.Receive()
				End While

				Dim identMatch As Match = identRegex.Match(header)
				Identification = identMatch.Groups(2).Captures(0).Value
				Server.Send(header)
			Else
				Server.Send(SalFile.Key & vbLf & Identification & vbLf)
			End If

			responseRegex = New Regex(".*" & vbLf & ".*" & vbCrLf)
			header = Server.Receive()

			' The server's reply is buffered until an LF-ended line and a CRLF-ended line are both
			' present. It is then relayed unchanged to the front end.
			While (Not responseRegex.IsMatch(header))
				header &= Server.Receive()
			End While

			Connection.Send(header)
		End Sub
	End Class
End Namespace
