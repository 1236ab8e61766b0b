Namespace BlackLightning.PluginLib.LoginClients
    ''' <summary>
    ''' Enumerates the properties that may optionally be requested of a login client by
    ''' BlackLightning.
    ''' </summary>
    Public Enum LoginClientProperty
        ''' <summary>
        ''' Requests a description of the login client and its use.
        ''' </summary>
        HelpText
        ''' <summary>
        ''' Requests the username for the character pertaining to a given game.
        ''' </summary>
        Username
        ''' <summary>
        ''' Requests the password for the character pertaining to a given game.
        ''' </summary>
        Password
        ''' <summary>
        ''' Requests the code for the game to which the given character should be logged on.
        ''' </summary>
        GameCode
        ''' <summary>
        ''' Requests the name of the character to be logged on.
        ''' </summary>
        CharCode
        ''' <summary>
        ''' Requests the format of the "host" line for the front end used to load the
        ''' specified character.
        ''' </summary>
        FECode
    End Enum
End Namespace
