Namespace BlackLightning.PluginLib
	''' <summary>Notifies the plugin of a timer expiration</summary>
	<Serializable()> _
	Public Class TimerExpiredMessage
		Inherits TimerMessage

		''' <summary>Creates a timer expired message with the given ID</summary>
		''' <param name="ID">The ID number of the timer</param>
		Public Sub New(ByVal ID As Integer)
			' One message is sent per expiration, so a timer that missed several intervals
			' delivers several messages with the same ID in a row.
			MyBase.New(ID)
		End Sub
	End Class
End Namespace
