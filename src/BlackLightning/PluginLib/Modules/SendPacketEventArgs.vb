Namespace BlackLightning.PluginLib.Modules
	''' <summary>Provides information about a SendPacket event</summary>
	<Serializable()> _
	Public Class SendPacketEventArgs
		Inherits EventArgs
		Private _Packet As BLPacket

		''' <summary>Creates a SendPacket event argument with the given packet</summary>
		''' <param name='Packet'>The packet to send</param>
		Public Sub New(ByVal Packet As BLPacket)
			' The packet reference is stored as given, so a change one subscriber makes to it is
			' seen by later subscribers and by the sender.
			_Packet = Packet
		End Sub

		''' <summary>Gets the packet that is currently being sent</summary>
		Public ReadOnly Property Packet() As BLPacket
			Get
				Return _Packet
			End Get
		End Property
	End Class
End Namespace
