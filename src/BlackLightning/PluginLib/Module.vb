Namespace BlackLightning.PluginLib.Modules
	''' <summary>Associates one of more classes as plugins containing one or more modules of various types</summary>
	<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
	Public Class BLModuleAttribute
		Inherits Attribute

		''' <summary>
		''' AllowMultiple is True, so one assembly can declare several module types, one attribute
		''' each; the type is not checked here.
		''' </summary>
		Private _Type As Type

		''' <summary>Creates a new Module plugin attribute with the given type</summary>
		''' <param name="Type">The type that implements BlackLightning.PluginLib.IPlugin</param>
		Public Sub New(ByVal Type As Type)
			_Type = Type
		End Sub


		''' <summary>Gets or sets the type that implements the module</summary>
		Public Property Type() As Type
			Get
				Return _Type
			End Get
			Set(ByVal value As Type)
				' The setter allows the type to be given as a named argument; the value is not
				' validated.
				_Type = value
			End Set
		End Property
	End Class

	''' <summary>Imports a given class's name as an assembly attribute usable by another assembly</summary>
	<AttributeUsage(AttributeTargets.Class)> _
	Public Class ModuleNameAttribute
		Inherits Attribute

		Private _Name As String

		''' <summary>Creates a new ModuleName attribute with the given name</summary>
		''' <param name="Name">The name to import</param>
		Public Sub New(ByVal Name As String)
			' The name is stored as given and is not checked for uniqueness or emptiness.
			_Name = Name
		End Sub


		''' <summary>Gets or sets the name to import and show the user</summary>
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal value As String)
				_Name = Value
			End Set
		End Property
	End Class

	''' <summary>Receives BLPackets and BL Messages and sends BLPackets </summary>
	''' <remarks>All implementing classes should also inherit Attribute and allow a constructor with the signature (IPacketHandler, IMessageHandler) to allow a chance for immutable object creation</remarks>
	Public MustInherit Class [Module]
		Inherits PacketHandler
		Implements IModule

		''' <summary>Gets the value of the specified property</summary>
		''' <param name="Property">The property to retrieve</param>
		''' <returns>The value of the property</returns>
		Public MustOverride Function GetProperty(ByVal [Property] As ModuleProperty) As Object Implements IModule.GetProperty

		''' <summary>Initializes Module in its base state</summary>
		Protected Sub New()

		End Sub
	End Class
End Namespace
