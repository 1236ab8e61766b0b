Imports TelroVik.Configuration

Namespace BlackLightning.PluginLib
	''' <summary>Informs BlackLightning to show the options</summary>
	<Serializable()> _
	Public Class ShowOptionsMessage
		Inherits Message

		''' <summary>Initializes a new instance</summary>
		Public Sub New()

		End Sub
	End Class

	''' <summary>Informs BlackLightning to register an option</summary>
	<Serializable()> _
	Public Class RegisterOptionMessage
		Inherits OptionMessage
		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object)
			' Each shorter constructor passes Nothing or False for the next parameter and
			' delegates, so all validation happens in the full constructor.
			Me.New(Name, ValueType, DefaultValue, Nothing)
		End Sub

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String)
			' The category defaults to Nothing.
			Me.New(Name, ValueType, DefaultValue, Description, Nothing)
		End Sub

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String)
			' Hidden defaults to False.
			Me.New(Name, ValueType, DefaultValue, Description, Category, False)
		End Sub

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is usually omitted from display to the user</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, _
			ByVal Hidden As Boolean)
			' ReadOnly defaults to False.
			Me.New(Name, ValueType, DefaultValue, Description, Category, Hidden, False)
		End Sub

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is
		''' usually omitted from display to the user (if true, invisible from display)</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, _
			ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean)
			' An EncryptKey of Nothing means no encryption.
			Me.New(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], Nothing)
		End Sub

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is
		''' usually omitted from display to the user (if true, invisible from display)</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		''' <param name='EncryptKey'>The key to use to encrypt the option's value in the config file, or Nothing for no encryption</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, _
			ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String)
			' The editor defaults to Nothing.
			Me.New(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Nothing)
		End Sub

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is
		''' usually omitted from display to the user (if true, invisible from display)</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		''' <param name='EncryptKey'>The key to use to encrypt the option's value in the config file, or Nothing for no encryption</param>
		''' <param name='Editor'>The editor for displaying an option in the UI, or Nothing for no editor</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, _
			ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ByVal Editor As Type)
			' A converter of Nothing selects the default converter.
			Me.New(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor, Nothing)
		End Sub

		''' <summary>
		''' These initializers run only in the constructor that calls MyBase.New, before its body,
		''' which then overwrites every field.
		''' </summary>
		Dim _DefaultValue As Object = Nothing
		Dim _ValueType As Type = Nothing
		Dim _Description As String = Nothing
		Dim _Category As String = Nothing
		Dim _Hidden As Boolean = False
		Dim _ReadOnly As Boolean = False
		Dim _Editor As Type = Nothing
		Dim _Converter As Type = Nothing
		Dim _EncryptKey As String = Nothing

		''' <summary>Initializes a new instance with the given information about the option</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is
		''' usually omitted from display to the user (if true, invisible from display)</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		''' <param name='EncryptKey'>The key to use to encrypt the option's value in the config file, or Nothing for no encryption</param>
		''' <param name='Editor'>The editor for displaying an option in the UI, or Nothing for no editor</param>
		''' <param name="Converter">The type converter to use to with a custom configuration editor, or nothing for Blacklightning's default converter</param>
		Public Sub New(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, _
			ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ByVal Editor As Type, _
			ByVal Converter As Type)
			' The name is set first through OptionMessage.
			MyBase.New(Name)
			' ValueType must not be Nothing, since IsMarshalByRef would throw a
			' NullReferenceException. Types that marshal by reference are rejected with an
			' ArgumentException, and it is raised in the sender's constructor, before the message
			' is sent.
			If (ValueType.IsMarshalByRef) Then Throw New ArgumentException("The given value type '" & ValueType.Name & _
				"' marshals by reference (probably inherits from MarshalByRefObject) and cannot be used as an option's value type.")
			_ValueType = ValueType
			' DefaultValue is not checked against ValueType and may be Nothing.
			_DefaultValue = DefaultValue
			_Description = Description
			_Category = Category
			_Hidden = Hidden
			_ReadOnly = [ReadOnly]
			' The Editor and Converter types are only stored here; nothing creates instances of
			' them.
			_Editor = Editor
			_Converter = Converter
			_EncryptKey = EncryptKey
		End Sub


		''' <summary>Gets the option's value type</summary>
		Public ReadOnly Property ValueType() As Type
			Get
				Return _ValueType
			End Get
		End Property

		''' <summary>Gets the option's description</summary>
		Public ReadOnly Property Description() As String
			Get
				Return _Description
			End Get
		End Property

		''' <summary>Gets the option's default value</summary>
		Public ReadOnly Property DefaultValue() As Object
			Get
				Return _DefaultValue
			End Get
		End Property

		''' <summary>Gets the option's category</summary>
		Public ReadOnly Property Category() As String
			Get
				Return _Category
			End Get
		End Property

		''' <summary>Gets whether the option is usually omitted from display to the user</summary>
		Public ReadOnly Property Hidden() As Boolean
			Get
				Return _Hidden
			End Get
		End Property

		''' <summary>Gets whether the option is read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</summary>
		Public ReadOnly Property [ReadOnly]() As Boolean
			Get
				Return _ReadOnly
			End Get
		End Property

		''' <summary>Gets the option's editor</summary>
		Public ReadOnly Property Editor() As Type
			Get
				Return _Editor
			End Get
		End Property

		''' <summary>Gets the type converter to use to with a custom configuration editor</summary>
		Public ReadOnly Property Converter() As Type
			Get
				Return _Converter
			End Get
		End Property

		''' <summary>Gets the key to use to encrypt the option's value, or Nothing for no encryption</summary>
		Public ReadOnly Property EncryptKey() As String
			Get
				Return _EncryptKey
			End Get
		End Property

		''' <summary>
		''' This is Friend, so only this assembly builds initializers. Name is not passed,
		''' ValueIndices is passed through unchanged, and all other metadata is copied as stored.
		''' </summary>
		Friend Function GetInitializer(ByVal ValueIndices As Integer()) As OptionInitializer
			Return New OptionInitializer(_ValueType, _DefaultValue, _Description, _Category, _Hidden, _ReadOnly, _EncryptKey, _Editor, _Converter, ValueIndices)
		End Function
	End Class
End Namespace
