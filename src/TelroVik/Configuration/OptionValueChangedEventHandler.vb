' Callback signature for handlers that receive the sender and an OptionValueChangedEventArgs.
Namespace TelroVik.Configuration
    Public Delegate Sub OptionValueChangedEventHandler(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
End Namespace
