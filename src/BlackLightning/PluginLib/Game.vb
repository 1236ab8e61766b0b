' Lists the games and their variants that SalFile converts to and from its short stored game
' codes.
Namespace BlackLightning.PluginLib
    Public Enum Game
        GemStone
        GemStonePlatinum
        GemStoneDevelopment
        DragonRealms
        DragonRealmsPlatinum
        DragonRealmsFallen
        DragonRealmsDevelopment
        ModusOperandi
        ModusOperandiDevelopment
        AllianceOfHeroes
        AllianceOfHeroesDevelopment
    End Enum
End Namespace
