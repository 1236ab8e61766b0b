Namespace BlackLightning.PluginLib
	''' <summary>Informs BlackLightning to unregister an option</summary>
	<Serializable()> _
	Public Class UnregisterOptionMessage
		Inherits OptionMessage

		''' <summary>Initializes an unregister option message with the given option name</summary>
		''' <param name="Name">The name of the option</param>
		Public Sub New(ByVal Name As String)
			' Only the name is needed; no metadata travels with an unregister.
			MyBase.New(Name)
		End Sub
	End Class
End Namespace
