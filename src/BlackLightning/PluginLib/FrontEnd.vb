' Lists the two front-end clients that SalFile maps its stored client codes onto.
Namespace BlackLightning.PluginLib
    Public Enum FrontEnd
        StormFront
        Wizard
    End Enum
End Namespace
