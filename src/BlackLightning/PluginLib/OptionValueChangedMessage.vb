Namespace BlackLightning.PluginLib
	''' <summary>Informs plugins of changes to the option's value</summary>
	<Serializable()> _
	Public Class OptionValueChangedMessage
		Inherits OptionMessage

		Private _OldValue As Object
		Private _NewValue As Object

		''' <summary>Initializes an option value changed message with the given option name, old value, and new value</summary>
		''' <param name="Name">The name of the option</param>
		''' <param name="OldValue">The old value of the option</param>
		''' <param name="NewValue">The new value of the option</param>
		Public Sub New(ByVal Name As String, ByVal OldValue As Object, ByVal NewValue As Object)
			MyBase.New(Name)
			' Either value may be Nothing, and nothing here checks that the old and new values
			' differ.
			_OldValue = OldValue
			_NewValue = NewValue
		End Sub


		''' <summary>Gets the old value</summary>
		Public ReadOnly Property OldValue() As Object
			Get
				Return _OldValue
			End Get
		End Property

		''' <summary>Gets the new value</summary>
		Public ReadOnly Property NewValue() As Object
			Get
				Return _NewValue
			End Get
		End Property
	End Class
End Namespace
