Namespace BlackLightning.PluginLib.Modules
    ''' <summary>
    ''' Enumerates the properties that may optionally be requested of a plugin by
    ''' BlackLightning.
    ''' </summary>
    Public Enum PluginProperty
        ''' <summary>
        ''' Requests a description of the plugin and its use.
        ''' </summary>
        HelpText
        ''' <summary>
        ''' Asks the plugin if it wishes to receive internal packets addressed to
        ''' Program.Plugin or Program.All from other plugins.  Such packets will have a
        ''' module code and OpCode of zero.  Return a system.Boolean value of True to
        ''' receive plugin packets, or. or False otherwise.
        ''' </summary>
        ReceiveModulePackets
        ''' <summary>
        ''' Asks the plugin if it wishes to receive internal messages relating to option
        ''' changes (OptionValueChanging and OptionValueChanged messages).  Return a
        ''' System.Boolean value of True to receive option-change messages, or False
        ''' otherwise.
        ''' </summary>
        ReceiveInternalOptionUpdates
    End Enum
End Namespace
