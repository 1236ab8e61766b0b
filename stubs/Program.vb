Namespace Stubs
    ''' <summary>
    ''' Starts one stand-in: "login-server DATAFILE GAMEPORT", "game-server PORT", or, given the path
    ''' of a session file as the program's launcher is, the launcher with its front end.
    ''' </summary>
    Public Module Program
        Public Sub Main(ByVal Args As String())
            If Args.Length = 3 AndAlso Args(0) = "login-server" Then
                Dim Server As New LoginServer(Args(1), Integer.Parse(Args(2)))
                Console.WriteLine("Login server stand-in on port " & Server.Port & ".")
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            ElseIf Args.Length = 2 AndAlso Args(0) = "game-server" Then
                Dim Server As New GameServer(Integer.Parse(Args(1)))
                Console.WriteLine("Game server stand-in on port " & Server.Port & ".")
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            ElseIf Args.Length = 1 Then
                Launcher.Run(Args(0))
            Else
                Console.WriteLine("Usage: Stubs login-server DATAFILE GAMEPORT | game-server PORT | SESSIONFILE")
            End If
        End Sub
    End Module
End Namespace
