Imports BlackLightning.PluginLib.LoginClients
Imports BlackLightning.PluginLib.Modules

Namespace BlackLightning
    ''' <summary>The connection to the game server, once the front end's handshake has passed.</summary>
    Friend Class GameServer
        Inherits TelroVik.Net.PacketConnection

        Private Sub New(ByVal Connection As TelroVik.Net.Connection)
            ' Wraps a connection that is already open. The arguments use LF throughout, as lines
            ' from the game server are LF-terminated.
            MyBase.New(Connection, vbLf, True, vbLf, vbLf)
        End Sub

        Public Shared Function Create(ByVal SalFile As SalFile, ByVal Connection As TelroVik.Net.Connection, ByVal FirstConnection As Boolean) As GameServer
            Return New GameServer(Connection)
        End Function

        ''' <summary>
        ''' Every chunk from the server becomes a raw packet addressed to the front end. It passes
        ''' through the handlers in Dispatcher.SendPacket before it is sent on.
        ''' </summary>
        Protected Overrides Function CreatePacket(ByVal Data As String) As TelroVik.Net.Packet
            Return New RawBLPacket(Program.GameServer, Program.FrontEnd, Data)
        End Function
    End Class
End Namespace
