Namespace BlackLightning.PluginLib
	''' <summary>The base type of all messages exchanged with BlackLightning</summary>
	<Serializable()> _
	Public Class Message

		''' <summary>Creates a message</summary>
		Public Sub New()

		End Sub
	End Class
End Namespace
