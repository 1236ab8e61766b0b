Namespace BlackLightning.PluginLib
	''' <summary>Defines a plugin's version number</summary>
	<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=False)>
	Public Class BLVersionAttribute
		Inherits Attribute
		''' <summary>
		''' This applies at assembly level, once per assembly, and the version is kept as a
		''' free-form string that is not parsed here.
		''' </summary>
		Private _Version As String

		''' <summary>Creates a new Version attribute with the given version number</summary>
		''' <param name="Version">The version number to assign</param>
		Public Sub New(ByVal Version As String)
			_Version = Version
		End Sub


		''' <summary>Gets or sets the version number to assign</summary>
		Public Property Version() As String
			Get
				Return _Version
			End Get
			Set(ByVal value As String)
				' Attribute properties with setters can also be assigned as named arguments where
				' the attribute is applied.
				_Version = value
			End Set
		End Property
	End Class

	''' <summary>Credits a plugin's author</summary>
	<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=False)>
	Public Class AuthorAttribute
		Inherits Attribute

		''' <summary>
		''' AllowMultiple is False, so an assembly carries at most one Author attribute, holding a
		''' single name string.
		''' </summary>
		Private _Name As String

		''' <summary>Creates a new Author attribute with the given name</summary>
		''' <param name="Name">The author name to assign</param>
		Public Sub New(ByVal Name As String)
			_Name = Name
		End Sub


		''' <summary>Gets or sets the author name to assign</summary>
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal value As String)
				_Name = Value
			End Set
		End Property
	End Class

	''' <summary>Defines a plugin's website</summary>
	<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=False)>
	Public Class WebSiteAttribute
		Inherits Attribute
		Private _URL As String

		''' <summary>Creates a new Web Site attribute with the given URL</summary>
		''' <param name="URL">The URL to assign</param>
		Public Sub New(ByVal URL As String)
			' The URL is stored as given and is not validated or normalised.
			_URL = URL
		End Sub


		''' <summary>Gets or sets the URL to assign</summary>
		Public Property URL() As String
			Get
				Return _URL
			End Get
			Set(ByVal value As String)
				_URL = value
			End Set
		End Property
	End Class
End Namespace
