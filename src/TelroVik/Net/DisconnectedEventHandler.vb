' Callback signature for handlers that receive the sender and a DisconnectedEventArgs.
Namespace TelroVik.Net
    Public Delegate Sub DisconnectedEventHandler(ByVal Sender As Object, ByVal e As DisconnectedEventArgs)
End Namespace
