Namespace BlackLightning.PluginLib
	''' <summary>Provides an ID for the timer accompanying the message</summary>
	<Serializable()> _
	Public Class TimerMessage
		Inherits Message

		Private _ID As Integer

		''' <summary>Creates a timer message containing the given timer ID</summary>
		''' <param name="ID">The ID number of the timer</param>
		Public Sub New(ByVal ID As Integer)
			' Register, unregister and expired messages all share this ID, which identifies the
			' timer to its owner.
			_ID = ID
		End Sub

		''' <summary>Gets the ID of the associated timer</summary>
		Public ReadOnly Property ID() As Integer
			Get
				Return _ID
			End Get
		End Property
	End Class
End Namespace
