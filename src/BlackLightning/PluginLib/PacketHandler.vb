Imports BlackLightning.PluginLib.Modules

Namespace BlackLightning.PluginLib.Modules
	''' <summary>Provides events for sending packets to and receiving packets from the next packet handler or Blacklightning</summary>
	Public MustInherit Class PacketHandler
		Inherits MessageHandler
		Implements IPacketHandler

		''' <summary>Invoked when this plugin wants to send a packet</summary>
		Public Event SendPacket As SendPacketEventHandler Implements IPacketHandler.SendPacket

		''' <summary>Called to handle sending a packet</summary>
		''' <param name="E">Information about the event (the packet being sent)</param>
		Protected Sub OnSendPacket(ByVal E As SendPacketEventArgs)
			' When there are no subscribers, the packet is dropped without any error.
			RaiseEvent SendPacket(Me, E)
		End Sub


		''' <summary>Sends a packet from this plugin</summary>
		''' <param name="P">The packet to send</param>
		Protected Overloads Sub Send(ByVal P As BLPacket)
			' Overloads keeps MessageHandler.Send(Message) callable alongside this packet form.
			OnSendPacket(New SendPacketEventArgs(P))
		End Sub

		''' <summary>Send a message to the FrontEnd</summary>
		''' <param name='Data'>The data to send</param>
		Protected Sub SendToFrontEnd(ByVal Data As String)
			' The source is BlackLightning, so a filter that requires Source FrontEnd or
			' GameServer does not match packets injected this way.
			Send(New RawBLPacket(Program.BlackLightning, Program.FrontEnd, Data))
		End Sub

		''' <summary>Send a message to the GameServer</summary>
		''' <param name='Data'>The data to send</param>
		Protected Sub SendToGameServer(ByVal Data As String)
			' As with SendToFrontEnd, the injected packet's source is BlackLightning rather than
			' the front end.
			Send(New RawBLPacket(Program.BlackLightning, Program.GameServer, Data))
		End Sub

		''' <summary>Registers a packet with the given filter with the default priority and multithreading policy</summary>
		''' <param name="Filter">The filter deriving the packets that should be sent to the packet handler</param>
		Protected Sub RegisterPacket(ByVal Filter As BLPacketFilter)
			' Registration travels as a message through MessageHandler.Send, not through the
			' SendPacket event.
			Send(New RegisterPacketMessage(Filter))
		End Sub

		''' <summary>Registers a packet with the given filter with the given priority and the default multithreading policy</summary>
		''' <param name="Filter">The filter deriving the packets that should be sent to the packet handler</param>
		''' <param name="Priority">The order at which this packet handler will recieve packets relative to other packets</param>
		Protected Sub RegisterPacket(ByVal Filter As BLPacketFilter, ByVal Priority As Priority)
			Send(New RegisterPacketMessage(Filter, Priority))
		End Sub

		''' <summary>Registers a packet with the given filter with the given priority and multithreading policy</summary>
		''' <param name="Filter">The filter deriving the packets that should be sent to the packet handler</param>
		''' <param name="Priority">The order which this packet handler will recieve packets relative to other packets</param>
		''' <param name="NewThread">Determines whether or not this handler desires to process packets on a new thread</param>
		Protected Sub RegisterPacket(ByVal Filter As BLPacketFilter, ByVal Priority As Priority, ByVal NewThread As Boolean)
			Send(New RegisterPacketMessage(Filter, Priority, NewThread))
		End Sub

		''' <summary>Unregisters a packet with the given filter</summary>
		''' <param name="Filter">The filter deriving the packets that should be sent to the packet handler</param>
		Protected Sub UnregisterPacket(ByVal Filter As BLPacketFilter)
			Send(New UnregisterPacketMessage(Filter))
		End Sub

		''' <summary>Initializes PacketHandler in its default state</summary>
		Protected Sub New()

		End Sub

		''' <summary>Handles a packet sent to this packet handler</summary>
		''' <param name="Packet">The packet to handle</param>
		Public MustOverride Sub HandlePacket(ByRef Packet As BLPacket) Implements IPacketHandler.HandlePacket
	End Class
End Namespace
