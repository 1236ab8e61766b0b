Namespace BlackLightning.PluginLib
	''' <summary>Raised after BlackLightning has finished with all files, cleans up remaining files, and is about to exit</summary>
	<Serializable()> _
	Public Class UnloadedMessage
		Inherits Message

		''' <summary>Creates an Unloaded message</summary>
		Public Sub New()

		End Sub
	End Class
End Namespace
