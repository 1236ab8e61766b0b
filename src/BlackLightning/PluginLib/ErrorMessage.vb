Imports System.ComponentModel

Namespace BlackLightning.PluginLib
	''' <summary>Informational or error messages for BL's internal use, not to be sent by plugins or packet handlers</summary>
	<Serializable()>
	Public Class ErrorMessage
		Inherits Message
		''' <summary>
		''' Either field may be Nothing, depending on which constructor was used.
		''' </summary>
		Private _Message As Message
		Private _Exception As Exception

		''' <summary>Creates an error message containing the message that caused the error</summary>
		''' <param name="M">The message containing the error information</param>
		Public Sub New(ByVal M As Message)
			' When only a message is given, Exception is Nothing.
			Me.New(M, Nothing)
		End Sub

		''' <summary>Creates an error message containing an exception</summary>
		''' <param name='X'>The exception containing the error information</param>
		Public Sub New(ByVal X As exception)
			' When only an exception is given, Message is Nothing.
			Me.New(nothing, X)
		End Sub

		''' <summary>Creates an error message containing the given message and its exception</summary>
		''' <param name="M">The message containing the error information</param>
		''' <param name="X">The exception containing the error information</param>
		Public Sub New(ByVal M As Message, ByVal X As Exception)
			' Neither argument is checked, so both may be Nothing.
			_Message = M
			_Exception = X
		End Sub

		''' <summary>Gets the message that caused the error, or nothing</summary>
		Public ReadOnly Property Message() As Message
			Get
				Return _Message
			End Get
		End Property

		''' <summary>Gets the exception that caused the error, or nothing</summary>
		Public ReadOnly Property Exception() As exception
			Get
				Return _Exception
			End Get
		End Property
	End Class
End Namespace
