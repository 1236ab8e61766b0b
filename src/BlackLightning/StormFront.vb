Imports BlackLightning.PluginLib.Modules
Imports BlackLightning.PluginLib.Modules.Packets.StormFront

Namespace BlackLightning
    ''' <summary>Wraps StormFront.exe, which connects and handshakes as Wizard does.</summary>
    Friend Class StormFront
        Inherits Wizard

        Public Overrides ReadOnly Property ExecutableFilename() As String
            Get
                Return "StormFront.exe"
            End Get
        End Property

        ''' Reads what the front end sends as a speech command, else a command, else raw data.
        Protected Overrides Function CreatePacket(ByVal Data As String) As TelroVik.Net.Packet
            Dim Packet As BLPacket = SFSpeechCommandPacket.Parse(Program.FrontEnd, Data)
            If Packet Is Nothing Then Packet = SFCommandPacket.Parse(Program.FrontEnd, Data)
            If Packet Is Nothing Then Packet = New RawBLPacket(Program.FrontEnd, Program.GameServer, Data)
            Return Packet
        End Function
    End Class
End Namespace
