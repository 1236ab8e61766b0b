Imports BlackLightning.PluginLib

Namespace BlackLightning.PluginLib.Modules
    ''' <summary>
    ''' Same members as a plugin, but queried with ModuleProperty, which has no
    ''' ReceiveModulePackets.
    ''' </summary>
    Public Interface IModule
        Inherits IPacketHandler, IMessageHandler

        ''' <summary>
        ''' Requests information about the module or one of the properties of the module.
        ''' </summary>
        ''' <param name="Property"></param>
        ''' <returns></returns>
        Function GetProperty(ByVal [Property] As ModuleProperty) As Object

    End Interface
End Namespace
