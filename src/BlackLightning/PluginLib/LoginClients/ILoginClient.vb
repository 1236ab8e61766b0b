Imports BlackLightning.PluginLib

Namespace BlackLightning.PluginLib.LoginClients
    ''' <summary>
    ''' A login client is a message handler that turns login arguments into a SalFile holding the
    ''' host, port and key.
    ''' </summary>
    Public Interface ILoginClient
        Inherits IMessageHandler

        ''' <summary>
        ''' Requests information about the client or one of the properties of the client.
        ''' </summary>
        ''' <param name="Property"></param>
        ''' <returns></returns>
        Function GetProperty(ByVal [Property] As LoginClientProperty) As Object

        ''' <summary>
        ''' Logs in using the specified client and game.
        ''' </summary>
        ''' <param name="Args">The arguments to be processed.</param>
        Function Login(ByVal Args() As String) As SalFile

    End Interface
End Namespace
