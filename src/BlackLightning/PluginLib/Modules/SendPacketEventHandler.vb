' Callback signature for IPacketHandler.SendPacket, which carries its data in SendPacketEventArgs.
Imports BlackLightning.PluginLib

Namespace BlackLightning.PluginLib.Modules
    Public Delegate Sub SendPacketEventHandler(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
End Namespace
