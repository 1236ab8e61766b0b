Namespace BlackLightning.PluginLib.Modules
	''' <summary>Defines a packet type that provides a source and destination and the packet processing as it moves through handlers and the network</summary>
	''' <remarks>BL and PacketHandlers use different variations of this packet type</remarks>
	<Serializable()> _
	Public MustInherit Class BLPacket
		Inherits TelroVik.Net.Packet
		Implements ICloneable

		''' <summary>Gets the source of the packet</summary>
		Public ReadOnly Property Source() As Program
			Get
				Return _Source
			End Get
		End Property
		''' <summary>Gets the destination of the packet</summary>
		Public ReadOnly Property Destination() As Program
			Get
				Return _Destination
			End Get
		End Property

		''' <summary>Gets the previous state as stored in the head-most state, or Nothing for the head-most state</summary>
		Public ReadOnly Property PreviousState() As BLPacket
			Get
				Return _Previous
			End Get
		End Property
		''' <summary>Gets the number of previous states, including the head-most state</summary>
		Public ReadOnly Property PreviousStates() As Integer
			Get
				Return _States
			End Get
		End Property

		''' <summary>Gets whether or not the packet has not reached BL's last handlers, the network, and the other source since this packet was created or copied</summary>
		Public ReadOnly Property Suppressed() As Boolean
			Get
				Return _Suppressed
			End Get
		End Property

		''' <summary>Returns a deep clone of the packet, including its processing states</summary>
		''' <returns>A deep clone of the current packet</returns>
		Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone

		''' <summary>
		''' This is Friend, so only this assembly can advance a packet to its next processing state.
		''' </summary>
		Friend MustOverride Function GetNextState() As BLPacket

		''' <summary>Copies the given packet</summary>
		''' <param name="P">The packet to copy</param>
		''' <param name="DeepCopyOrNextState">Whether to copy all processing states or whether to copy only the source, destination, and data</param>
		Protected Sub New(ByVal P As BLPacket, ByVal DeepCopyOrNextState As Boolean)
			' In the deep-copy form, the whole previous chain is cloned and the state count is
			' kept. In the next-state form, the new packet links to P itself and counts one more
			' state; for example, a fresh packet with 1 state advanced twice has 3 states.
			MyBase.New(P)
			Me._Source = P._Source
			Me._Destination = P._Destination
			' The suppression flag is copied in both modes, so a suppressed packet stays
			' suppressed in later states and in clones.
			Me._Suppressed = P._Suppressed
			If (DeepCopyOrNextState) Then
				' Each previous state's Clone does its own deep copy, so the entire chain is
				' duplicated recursively; TryCast gives Nothing if Clone returns something that is
				' not a BLPacket.
				Me._Previous = If(P._Previous Is Nothing, Nothing, TryCast(P._Previous.Clone(), BLPacket))
				Me._States = P._States
			Else
				' P is shared rather than copied, so later changes to P show through
				' PreviousState.
				Me._Previous = P
				Me._States = P._States + 1
			End If
		End Sub

		''' <summary>Creates a packet with the given information</summary>
		''' <param name="Source">The external program that sent the data</param>
		''' <param name="Destination">The intended recipient of the data</param>
		''' <param name="Data">The raw input string; see TelroVik.Net.Packet.RawInput for more information</param>
		Protected Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Data As String)
			MyBase.New(Data)
			Me._Source = Source
			Me._Destination = Destination
			Me._Previous = Nothing
			' A new packet counts itself as its single state and has no previous state.
			Me._States = 1
			Me._Suppressed = False
		End Sub


		''' <summary>Indicates that the packet has not reached BL's last handlers, the network, and the other source</summary>
		Public Sub Suppress()
			' This only sets the flag; nothing in this class clears it.
			Me._Suppressed = True
		End Sub

		Private _Source As Program
		Private _Destination As Program
		Private _Previous As BLPacket
		Private _States As Integer
		Private _Suppressed As Boolean
	End Class
End Namespace
