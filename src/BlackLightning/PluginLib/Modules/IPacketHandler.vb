Namespace BlackLightning.PluginLib.Modules
    ''' <summary>
    ''' Describes a class capable of handling packets.
    ''' </summary>
    Public Interface IPacketHandler
        Inherits IMessageHandler

        ''' <summary>
        ''' Defines an event raised to send a packet to the next handler in the packet chain.
        ''' </summary>
        Event SendPacket As SendPacketEventHandler

        ''' <summary>
        ''' Handles an incoming packet.
        ''' </summary>
        ''' <param name="Packet">The packet to be
        ''' handled.</param>
        Sub HandlePacket(ByRef Packet As BLPacket)
    End Interface
End Namespace
