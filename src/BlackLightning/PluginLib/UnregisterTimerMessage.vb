Namespace BlackLightning.PluginLib
	''' <summary>Informs BlackLightning to unregister a timer</summary>
	<Serializable()> _
	Public Class UnregisterTimerMessage
		Inherits TimerMessage

		''' <summary>Creates an unregister timer message with the given ID</summary>
		''' <param name="ID">The ID number of the timer</param>
		Public Sub New(ByVal ID As Integer)
			' Only the ID is carried.
			MyBase.New(ID)
		End Sub
	End Class
End Namespace
