' A packet handler that also answers PluginProperty queries through its own GetProperty.
Namespace BlackLightning.PluginLib.Modules
    Public Interface IPlugin
        Inherits IPacketHandler

        Function GetProperty(ByVal [Property] As PluginProperty) As Object

    End Interface
End Namespace
