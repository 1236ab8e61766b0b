Imports System.Net
Imports BlackLightning.PluginLib.LoginClients

Namespace BlackLightning
    ''' <summary>
    ''' The connection to a front end that the launcher starts, and the handshake that hands the
    ''' front end on to the game server.
    ''' </summary>
    Friend MustInherit Class FrontEnd
        Inherits TelroVik.Net.PacketConnection

        Private _SalFile As SalFile
        Private _Identification As String

        Protected Sub New(ByVal PacketTerminator As String, ByVal AppendTerminator As Boolean, ByVal SendNewLine As String, ByVal ReceiveNewLine As String)
            MyBase.New(PacketTerminator, AppendTerminator, SendNewLine, ReceiveNewLine)
        End Sub

        ''' Makes the front end that the session file names.
        Public Shared Function Create(ByVal SalFile As SalFile) As FrontEnd
            Dim Result As FrontEnd
            If SalFile.FrontEnd = PluginLib.FrontEnd.StormFront Then Result = New StormFront Else Result = New Wizard
            Result._SalFile = SalFile
            Return Result
        End Function

        Public MustOverride ReadOnly Property ExecutableFilename() As String

        ''' Passes the front end's handshake on to the game server and the server's answer back.
        Public MustOverride Sub Handshake(ByVal Server As TelroVik.Net.Connection, ByVal FirstConnection As Boolean)

        ''' The session file whose key the handshake sends.
        Public Property SalFile() As SalFile
            Get
                Return _SalFile
            End Get
            Set(ByVal Value As SalFile)
                _SalFile = Value
            End Set
        End Property

        ''' The identification line the front end sent on its first connection.
        Protected Property Identification() As String
            Get
                Return _Identification
            End Get
            Set(ByVal Value As String)
                _Identification = Value
            End Set
        End Property

        ''' Listens on a loopback port, starts the launcher with a copy of the session file that
        ''' points there, and accepts the front end's connection.
        Public Sub ExecuteAndConnect(ByVal LauncherPath As String)
            Dim Listener As New TelroVik.Net.Connection
            Listener.Socket.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            Listener.Socket.Listen(1)
            Dim LocalSalFile As New SalFile(_SalFile)
            LocalSalFile.GameHost = IPAddress.Loopback.ToString
            LocalSalFile.GamePort = DirectCast(Listener.Socket.LocalEndPoint, IPEndPoint).Port
            Process.Start(LauncherPath, """" & LocalSalFile.Save(IO.Path.GetTempPath) & """")
            Connection = Listener.Accept()
            Listener.Disconnect()
        End Sub

        ''' Brings the front end's window to the foreground.
        Public Sub BringToFront()
            For Each FrontEndProcess As Process In Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(ExecutableFilename))
                BlackLightning.SetForegroundWindow(FrontEndProcess.MainWindowHandle)
            Next
        End Sub
    End Class
End Namespace
