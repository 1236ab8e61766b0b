' Lists subscription states, from none through normal, premium, new, expired and trial.
Namespace BlackLightning.PluginLib.LoginClients
    Public Enum Subscription
        None
        Normal
        Premium
        [New]
        Expired
        Trial
    End Enum
End Namespace
