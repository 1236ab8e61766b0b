' Serves named strings, icons and one bitmap from this assembly's embedded resource set through
' shared read-only properties. Each property passes its own key and the shared resourceCulture to
' a single cached ResourceManager. The ResourceManager property creates that manager on first use,
' so every other property depends on it. Setting Culture changes every later lookup, because the
' getters read resourceCulture on each call and keep no values of their own.
Option Strict On
Option Explicit On


Namespace BlackLightning.Properties
	
	<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
	 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
	Friend Class Resources
		
		''' <summary>
		''' Stays Nothing until the ResourceManager property first runs, and is then reused by every
		''' lookup.
		''' </summary>
		Private Shared resourceMan As Global.System.Resources.ResourceManager
		
		''' <summary>
		''' Passed to every lookup; while it is Nothing, the ResourceManager resolves resources with
		''' the current thread's CurrentUICulture.
		''' </summary>
		Private Shared resourceCulture As Global.System.Globalization.CultureInfo
		
		Friend Sub New()
			MyBase.New()
		End Sub
		
		'<summary>
		'  Returns the cached ResourceManager instance used by this class.
		'</summary>
		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
		Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				' The check and the assignment are not locked, so concurrent first calls may each
				' build a manager, and the last assignment is the one kept.
				If Object.ReferenceEquals(resourceMan, Nothing) Then
					' The base name must match the embedded resource's name inside this assembly,
					' or every lookup fails.
					Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("BlackLightning.Properties.Resources", GetType(Resources).Assembly)
					resourceMan = temp
				End If
				Return resourceMan
			End Get
		End Property
		
		'<summary>
		'  Overrides the current thread's CurrentUICulture property for all
		'  resource lookups using this strongly typed resource class.
		'</summary>
		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
		Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
			Get
				Return resourceCulture
			End Get
			Set(ByVal Value As Global.System.Globalization.CultureInfo)
				' Only later lookups are affected; values already returned to callers do not
				' change.
				resourceCulture = value
			End Set
		End Property
		
		Friend Shared ReadOnly Property About() As String
			Get
				' GetString returns Nothing when the key is absent from the resource set for the
				' culture and its fallbacks.
				Return ResourceManager.GetString("About", resourceCulture)
			End Get
		End Property
		
		Friend Shared ReadOnly Property BlackLightningFileIcon() As System.Drawing.Icon
			Get
				' The stored object is cast with CType, so a non-Icon entry throws
				' InvalidCastException, while a missing entry gives Nothing.
				Dim obj As Object = ResourceManager.GetObject("BlackLightningFileIcon", resourceCulture)
				Return CType(obj,System.Drawing.Icon)
			End Get
		End Property
		
		Friend Shared ReadOnly Property BlackLightningFilesIcon() As System.Drawing.Icon
			Get
				Dim obj As Object = ResourceManager.GetObject("BlackLightningFilesIcon", resourceCulture)
				Return CType(obj,System.Drawing.Icon)
			End Get
		End Property
		
		Friend Shared ReadOnly Property BlackLightningGearIcon() As System.Drawing.Icon
			Get
				Dim obj As Object = ResourceManager.GetObject("BlackLightningGearIcon", resourceCulture)
				Return CType(obj,System.Drawing.Icon)
			End Get
		End Property
		
		Friend Shared ReadOnly Property BlackLightningIcon() As System.Drawing.Icon
			Get
				Dim obj As Object = ResourceManager.GetObject("BlackLightningIcon", resourceCulture)
				Return CType(obj,System.Drawing.Icon)
			End Get
		End Property
		
		Friend Shared ReadOnly Property BlackLightningKeyIcon() As System.Drawing.Icon
			Get
				Dim obj As Object = ResourceManager.GetObject("BlackLightningKeyIcon", resourceCulture)
				Return CType(obj,System.Drawing.Icon)
			End Get
		End Property
		
		Friend Shared ReadOnly Property BlackLightningKeysIcon() As System.Drawing.Icon
			Get
				Dim obj As Object = ResourceManager.GetObject("BlackLightningKeysIcon", resourceCulture)
				Return CType(obj,System.Drawing.Icon)
			End Get
		End Property
		
		Friend Shared ReadOnly Property EarliestCompatibleVersion() As String
			Get
				Return ResourceManager.GetString("EarliestCompatibleVersion", resourceCulture)
			End Get
		End Property
		
		Friend Shared ReadOnly Property Help() As String
			Get
				Return ResourceManager.GetString("Help", resourceCulture)
			End Get
		End Property
		
		Friend Shared ReadOnly Property LoadUsage() As String
			Get
				Return ResourceManager.GetString("LoadUsage", resourceCulture)
			End Get
		End Property
		
		Friend Shared ReadOnly Property LoadViot() As String
			Get
				Return ResourceManager.GetString("LoadViot", resourceCulture)
			End Get
		End Property
		
		Friend Shared ReadOnly Property bVfgo() As System.Drawing.Bitmap
			Get
				' The lookup and cast follow the icon getters, with Bitmap as the target type.
				Dim obj As Object = ResourceManager.GetObject("bVfgo", resourceCulture)
				Return CType(obj,System.Drawing.Bitmap)
			End Get
		End Property
		
		Friend Shared ReadOnly Property UnloadUsage() As String
			Get
				Return ResourceManager.GetString("UnloadUsage", resourceCulture)
			End Get
		End Property
	End Class
End Namespace
