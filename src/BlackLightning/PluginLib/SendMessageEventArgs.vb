Namespace BlackLightning.PluginLib
	''' <summary>Provides information about a SendMessage event</summary>
	<Serializable()> _
	Public Class SendMessageEventArgs
		Inherits System.EventArgs

		Private _Message As Message
		
		''' <summary>Initializes a SendMessage event argument from the given message</summary>
		Public Sub New(ByVal Message As Message)
			' The message reference is stored as given, so every subscriber sees the very object
			' the sender built.
			_Message = Message
		End Sub


		''' <summary>Gets the message to send</summary>
		Public ReadOnly Property Message() As Message
			Get
				Return _Message
			End Get
		End Property
	End Class
End Namespace
