' A flag set in which Production, being zero, means the Development flag is not set.
Namespace BlackLightning.PluginLib.LoginClients
    <Flags()> _
    Public Enum GameType
        Production = 0
        Development = 1
    End Enum
End Namespace
