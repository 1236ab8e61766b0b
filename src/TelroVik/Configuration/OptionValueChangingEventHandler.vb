' Callback signature for handlers that receive the sender and an OptionValueChangingEventArgs.
Namespace TelroVik.Configuration
    Public Delegate Sub OptionValueChangingEventHandler(ByVal Sender As Object, ByVal e As OptionValueChangingEventArgs)
End Namespace
