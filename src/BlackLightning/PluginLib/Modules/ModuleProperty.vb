Namespace BlackLightning.PluginLib.Modules
    ''' <summary>
    ''' Enumerates the properties that may optionally be requested of a plugin by
    ''' the server.
    ''' </summary>
    Public Enum ModuleProperty
        ''' <summary>
        ''' Requests a description of the plugin and its use.
        ''' </summary>
        HelpText
        ''' <summary>
        ''' Asks the module if it wishes to receive internal messages relating to option
        ''' changes (OptionValueChanging and OptionValueChanged messages).  Return a
        ''' System.Boolean value of True to receive option-change messages, or False
        ''' otherwise.
        ''' </summary>
        ReceiveInternalOptionUpdates
    End Enum
End Namespace
