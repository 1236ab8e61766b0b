' Callback signature for handlers that receive the sender and a PacketReceivedEventArgs.
Namespace TelroVik.Net
    Public Delegate Sub PacketReceivedEventHandler(ByVal Sender As Object, ByVal e As PacketReceivedEventArgs)
End Namespace
