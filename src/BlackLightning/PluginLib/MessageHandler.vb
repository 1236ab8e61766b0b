Namespace BlackLightning.PluginLib
	''' <summary>Provides events for sending messages</summary>
	Public MustInherit Class MessageHandler
		Implements IMessageHandler

		''' <summary>Invoked when this plugin wants to send a message</summary>
		Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage

		''' <summary>Called to handle sending a message</summary>
		''' <param name="E">Information about the event (the message to send)</param>
		Protected Sub OnSendMessage(ByVal E As SendMessageEventArgs)
			' When there are no subscribers, RaiseEvent does nothing, and messages sent before the
			' host subscribes are dropped without any error.
			RaiseEvent SendMessage(Me, E)
		End Sub


		''' <summary>Sends a message from this plugin</summary>
		''' <param name="M">The message to send</param>
		Protected Sub Send(ByVal M As Message)
			' Every option and timer helper below goes through here, so one SendMessage
			' subscription receives all of this handler's requests.
			OnSendMessage(New SendMessageEventArgs(M))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object)
			' The remaining metadata is filled by RegisterOptionMessage: Description and Category
			' are Nothing, Hidden and ReadOnly are False, and there is no encryption key, editor
			' or converter. ValueType must not be Nothing or marshal by reference, or the message
			' constructor throws here in the plugin before anything is sent.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String)
			' This is the same as above with a description; the category stays Nothing and both
			' flags stay False.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String)
			' Hidden and ReadOnly default to False.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is usually omitted from display to the user</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean)
			' ReadOnly defaults to False, and no encryption key, editor or converter is set.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is usually omitted from display to the user</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean)
			' There is no encryption key, editor or converter.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly]))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is usually omitted from display to the user</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		''' <param name='EncryptKey'>The key to use to encrypt the option's value in the config file, or nothing for no encryption</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String)
			' An EncryptKey of Nothing means the value is stored unencrypted.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is usually omitted from display to the user</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		''' <param name='EncryptKey'>The key to use to encrypt the option's value in the config file, or nothing for no encryption</param>
		''' <param name='Editor'>The editor for displaying an option in the UI, or nothing for no editor</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ByVal Editor As Type)
			' The converter stays Nothing, meaning the default converter.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor))
		End Sub

		''' <summary>Registers an option in BL's main config file</summary>
		''' <param name='Name'>The setting's name on the config file</param>
		''' <param name='ValueType'>The type of value the option holds</param>
		''' <param name='DefaultValue'>The default value of the option</param>
		''' <param name='Description'>The option's description that may be displayed to the user</param>
		''' <param name='Category'>The option's category as it may be displayed to the user</param>
		''' <param name='Hidden'>Determines whether or not this option is usually omitted from display to the user</param>
		''' <param name='ReadOnly'>Determines whether or not this option is
		''' read-only (if true, disallows all modifications of value and metadata--set in the main config file only)</param>
		''' <param name='EncryptKey'>The key to use to encrypt the option's value in the config file, or nothing for no encryption</param>
		''' <param name='Editor'>The editor for displaying an option in the UI, or nothing for no editor</param>
		''' <param name='Converter'>The type converter to use to with a custom configuration editor, or nothing for Blacklightning's default converter</param>
		Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ByVal Editor As Type, ByVal Converter As Type)
			' This is the full form; every argument is passed through without change.
			Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor, Converter))
		End Sub

		''' <summary>Unregisters an option in BL's main config file</summary>
		''' <param name="Name">The setting's name on the config file</param>
		Protected Sub UnregisterOption(ByVal Name As String)
			' Only the name is sent; no metadata is needed to unregister.
			Send(New UnregisterOptionMessage(Name))
		End Sub

		''' <summary>Requests an option to be changed</summary>
		''' <param name="Name">The name of the setting in the config file</param>
		''' <param name="Value">The new value to assign</param>
		Protected Sub ChangeOptionValue(ByVal Name As String, ByVal Value As Object)
			' This only sends a request; nothing here changes the stored value or checks Value
			' against the registered type.
			Send(New ChangeOptionValueMessage(Name, Value))
		End Sub

		''' <summary>Requests the user to view options</summary>
		Protected Sub ShowOptions()
			' The message carries no data.
			Send(New ShowOptionsMessage)
		End Sub

		''' <summary>Registers a non-repeating timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Start">The initial expiration time</param>
		Protected Sub RegisterTimer(ByVal ID As Integer, ByVal Start As Date)
			' This gives ExpireCount 1 and interval 0: one expiration at Start, after which the
			' timer dies.
			Send(New RegisterTimerMessage(ID, Start))
		End Sub

		''' <summary>Registers a repeating, infinite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Interval">The interval between expirations</param>
		Protected Sub RegisterTimer(ByVal ID As Integer, ByVal Interval As Integer)
			' Start is taken when the message is built, so the first expiration is due at once;
			' ExpireCount 0 means repeat without limit.
			Send(New RegisterTimerMessage(ID, Interval))
		End Sub

		''' <summary>Registers a repeating, finite timer with an interval from the current time</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="ExpireCount">The number of times this timer will expire and send a message</param>
		''' <param name="Interval">The interval between expirations</param>
		Protected Sub RegisterTimer(ByVal ID As Integer, ByVal ExpireCount As Integer, ByVal Interval As Integer)
			' The first of the ExpireCount expirations is due immediately, and the rest follow one
			' Interval apart.
			Send(New RegisterTimerMessage(ID, ExpireCount, Interval))
		End Sub

		''' <summary>Registers a repeating, infinite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Start">The initial expiration time</param>
		''' <param name="Interval">The interval between expirations</param>
		Protected Sub RegisterTimer(ByVal ID As Integer, ByVal Start As Date, ByVal Interval As Integer)
			' ExpireCount 0 means unlimited repeats, beginning at Start.
			Send(New RegisterTimerMessage(ID, Start, Interval))
		End Sub

		''' <summary>Registers a repeating finite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Start">The initial expiration time</param>
		''' <param name="ExpireCount">The number of times the timer will expire and send a message</param>
		''' <param name="Interval">The interval between expirations</param>
		Protected Sub RegisterTimer(ByVal ID As Integer, ByVal Start As Date, ByVal ExpireCount As Integer, ByVal Interval As Integer)
			' ExpireCount includes the expiration at Start. For example, 3 with interval 500 fires
			' at Start, at Start+500 and at Start+1000.
			Send(New RegisterTimerMessage(ID, Start, ExpireCount, Interval))
		End Sub

		''' <summary>Unregisters a timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		Protected Sub UnregisterTimer(ByVal ID As Integer)
			' Only the ID is carried; the sending handler is known to the host from the event
			' sender.
			Send(New UnregisterTimerMessage(ID))
		End Sub

		''' <summary>Handles notifications about important events</summary>
		''' <param name="Message">The message containing the information about the event</param>
		Public MustOverride Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
	End Class
End Namespace
