Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules

<Assembly: BLVersion("1.0.0.0")>
<Assembly: BLPlugin(GetType(TestPlugin.OptionsPlugin))>

Namespace TestPlugin
    ''' <summary>
    ''' A plugin for the tests: on load it asks for what the option rules refuse and changes an
    ''' option of its own, and once loaded it reaches for the program's own option; it tells the
    ''' front end what comes back.
    ''' </summary>
    Public Class OptionsPlugin
        Inherits Plugin

        Public Overrides Function GetProperty(ByVal [Property] As PluginProperty) As Object
            Return Nothing
        End Function

        Public Overrides Sub HandlePacket(ByRef Packet As BLPacket)
        End Sub

        Public Overrides Sub HandleMessage(ByVal Message As Message)
            If TypeOf Message Is LoadedMessage Then
                RegisterOption("Reserved", GetType(String), "", Nothing, "Black Lightning")
                ChangeOptionValue("Missing", "x")
                UnregisterOption("Missing")
                RegisterOption("Own", GetType(String), "first")
                ChangeOptionValue("Own", "second")
                RegisterTimer(1, Date.Now)
            ElseIf TypeOf Message Is TimerExpiredMessage Then
                RegisterOption("Allow on Network", GetType(Boolean), True, Nothing, "Mine")
                UnregisterOption("Allow on Network")
            ElseIf TypeOf Message Is ErrorMessage Then
                SendToFrontEnd("Error: " & DirectCast(Message, ErrorMessage).Exception.Message)
            ElseIf TypeOf Message Is OptionValueChangedMessage Then
                Dim Changed As OptionValueChangedMessage = DirectCast(Message, OptionValueChangedMessage)
                SendToFrontEnd("Changed: " & Changed.Name & " = " & CStr(Changed.NewValue))
            End If
        End Sub
    End Class
End Namespace
