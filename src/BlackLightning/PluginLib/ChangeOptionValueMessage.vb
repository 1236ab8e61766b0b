Namespace BlackLightning.PluginLib
	''' <summary>Informs BlackLightning to change the option's value</summary>
	<Serializable()> _
	Public Class ChangeOptionValueMessage
		Inherits OptionMessage

		Private _Value As Object

		''' <summary>Initializes a change option value message with the given option name and value to set</summary>
		''' <param name="Name">The name of the option</param>
		''' <param name="Value">The value of the option</param>
		Public Sub New(ByVal Name As String, ByVal Value As Object)
			MyBase.New(Name)
			' Value is stored as given and is not checked against the option's registered type.
			_Value = Value
		End Sub


		''' <summary>Gets the new value</summary>
		Public ReadOnly Property Value() As Object
			Get
				Return _Value
			End Get
		End Property
	End Class
End Namespace
