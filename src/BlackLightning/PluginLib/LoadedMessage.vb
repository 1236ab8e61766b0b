Imports BlackLightning.PluginLib.LoginClients

Namespace BlackLightning.PluginLib
	''' <summary>Raised after BlackLightning has created its directories, read files, etc.</summary>
	<Serializable()> _
	Public Class LoadedMessage
		Inherits Message

		''' <summary>
		''' Game and FrontEnd are nullable so that a load without a SAL file can leave them Nothing.
		''' </summary>
		Private _Game As Game? = Nothing
		Private _FrontEnd As FrontEnd? = Nothing
		Private _Character As String = Nothing
		Private _Folder As String

		''' <summary>Creates a loaded event message case a global config has been loaded</summary>
		''' <param name='DataFolder'>The folder to use as the starting point for text strings and plugin data</param>
		Public Sub New(ByVal DataFolder As String)
			' This is the DataFolder-only form: Game, FrontEnd and Character remain Nothing.
			_Folder = DataFolder
		End Sub

		''' <summary>Creates a loaded event message containing the given SAL file info</summary>
		''' <param name='SAL'>The SAL file to read</param>
		Public Sub New(ByVal SAL As SalFile)
			' This is the SAL-only form: DataFolder remains Nothing. SAL must not be Nothing.
			_Game = SAL.Game
			_FrontEnd = SAL.FrontEnd
			_Character = SAL.Character
		End Sub

		''' <summary>Creates a loaded event message containing the given SAL file info</summary>
		''' <param name='SAL'>The SAL file to read</param>
		''' <param name='DataFolder'>The folder to use as the starting point for text strings and plugin data</param>
		Public Sub New(ByVal SAL As SalFile, ByVal DataFolder As String)
			' This copies the SAL fields and also records the data folder.
			_Game = SAL.Game
			_FrontEnd = SAL.FrontEnd
			_Character = SAL.Character
			_Folder = DataFolder
		End Sub


		''' <summary>Gets or sets the game type being used</summary>
		Public Property Game() As Game?
			Get
				Return _Game
			End Get
			Set(ByVal value As Game?)
				_Game = value
			End Set
		End Property

		''' <summary>Gets or sets the binary being launched</summary>
		Public Property FrontEnd() As FrontEnd?
			Get
				Return _FrontEnd
			End Get
			Set(ByVal value As FrontEnd?)
				_FrontEnd = value
			End Set
		End Property

		''' <summary>Gets or sets the character being loaded or nothing if not a character file</summary>
		Public Property Character() As String
			Get
				Return _Character
			End Get
			Set(ByVal value As String)
				_Character = value
			End Set
		End Property

		''' <summary>Gets or sets the resource folder being loaded, or nothing if this is loading a global settings file</summary>
		Public Property DataFolder() As String
			Get
				Return _Folder
			End Get
			Set(ByVal value As String)
				_Folder = value
			End Set
		End Property
	End Class
End Namespace
