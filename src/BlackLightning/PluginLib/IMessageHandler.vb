Namespace BlackLightning.PluginLib
    ''' <summary>
    ''' Defines the callback method for Message events; see IMessageHandler.SendMessage.
    ''' </summary>
    Public Delegate Sub SendMessageEventHandler(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
    ''' <summary>
    ''' Describes a class capable of handling internal messages.
    ''' </summary>
    Public Interface IMessageHandler
        ''' <summary>
        ''' Defines an event raised to send a message to BlackLightning and/or other plugins.
        ''' </summary>
        Event SendMessage As SendMessageEventHandler
        ''' <summary>
        ''' Handles an incoming message.
        ''' </summary>
        ''' <param name="Message">The message to be handled.</param>
        Sub HandleMessage(ByVal Message As Message)
    End Interface
End Namespace
