Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules

Namespace BlackLightning

    ''' The program's side of a loaded module: it is to a ModuleProxy what Plugin is to a PluginProxy.
    Friend Class [Module]
        Inherits MarshalByRefObject
        Implements IPacketHandler

        Private _Plugin As Plugin
        Private _Proxy As ModuleProxy
        Private _Name As String

        Public Sub New(ByVal Plugin As Plugin, ByVal Proxy As ModuleProxy)
            _Plugin = Plugin
            _Proxy = Proxy
            _Name = Proxy.Name
            AddHandler _Proxy.SendMessage, AddressOf MessageReceived
            AddHandler _Proxy.SendPacket, AddressOf PacketReceived
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' Sends a message object to BL, with this module as sender.
        Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage

        ''' Sends a packet to BL, with this module as sender.
        Public Event SendPacket As SendPacketEventHandler Implements IPacketHandler.SendPacket

        Public Function GetProperty(ByVal [Property] As ModuleProperty) As Object
            Return _Proxy.GetProperty([Property])
        End Function

        Public Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
            _Proxy.HandleMessage(Message)
        End Sub

        ''' Sends a packet to the module, and then to its plugin when the plugin asks for its modules' packets.
        Public Sub HandlePacket(ByRef Packet As BLPacket) Implements IPacketHandler.HandlePacket
            _Proxy.HandlePacket(Packet)
            If _Plugin.ReceiveModulePackets Then _Plugin.HandlePacket(Packet)
        End Sub

        ''' Detaches from the proxy object.
        Public Sub Unload()
            RemoveHandler _Proxy.SendMessage, AddressOf MessageReceived
            RemoveHandler _Proxy.SendPacket, AddressOf PacketReceived
            _Proxy.Unload()
        End Sub

        ''' Returns Nothing so that the remoted object never expires.
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Private Sub MessageReceived(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            RaiseEvent SendMessage(Me, e)
        End Sub

        Private Sub PacketReceived(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            RaiseEvent SendPacket(Me, e)
        End Sub
    End Class

End Namespace
