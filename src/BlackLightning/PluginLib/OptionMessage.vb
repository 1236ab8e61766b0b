Namespace BlackLightning.PluginLib
	''' <summary>The base type of all option-related messages</summary>
	<Serializable()> _
	Public Class OptionMessage
		Inherits Message

		Private _Name As String

		''' <summary>Initializes an option message with the given option name</summary>
		''' <param name="Name">The name of the option</param>
		Public Sub New(ByVal Name As String)
			' The name is the key shared by the register, unregister, change and changed messages;
			' it is not validated here.
			_Name = Name
		End Sub


		''' <summary>Gets the name of the option</summary>
		Public ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property
	End Class
End Namespace
