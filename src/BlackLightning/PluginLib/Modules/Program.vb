Namespace BlackLightning.PluginLib.Modules
    ''' <summary>
    ''' Enumerates the three parties involved in packet traffic: the game server, the
    ''' BlackLightning "switchboard," and the front end.
    ''' </summary>
    Public Enum Program
        ''' <summary>
        ''' Specifies BlackLightning itself as the program.
        ''' </summary>
        BlackLightning = 0
        ''' <summary>
        ''' Specifies the game server as the program.
        ''' </summary>
        GameServer = 1
        ''' <summary>
        ''' Specifies the front end as the program.
        ''' </summary>
        FrontEnd = 2
    End Enum
End Namespace
