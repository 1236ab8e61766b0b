Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules

Imports BlackLightning.PluginLib.Modules.Packets

<Assembly: BLVersion("1.0.0.0")>
<Assembly: BLPlugin(GetType(SamplePlugin.SamplePlugin))>
<Assembly: BLModule(GetType(SamplePlugin.EchoModule))>
<Assembly: BLModule(GetType(SamplePlugin.EchoModule2))>
<Assembly: BLModule(GetType(SamplePlugin.Timers))>

Namespace SamplePlugin
''' <summary>
''' SamplePlugin is the plugin type named by the BLPlugin assembly attribute. On load it registers
''' the echo-on and echo-off commands and a Boolean option, and it keeps _EchoPackets in line with
''' that option through OptionValueChangedMessage.
''' </summary>
Friend Class SamplePlugin
    Implements BlackLightning.PluginLib.Modules.IPlugin, BlackLightning.PluginLib.Modules.IPacketHandler, BlackLightning.PluginLib.IMessageHandler


#Region "      Constants       "
    ''' <summary>
    ''' GetProperty returns this text for PluginProperty.HelpText.
    ''' </summary>
    Private Const HelpText As String = "This plugin contains the Echo module."

    ''' <summary>
    ''' Registration on load, the change requests in HandlePacket and the name check in
    ''' HandleMessage_OptionValueChanged all use this one constant, so they always refer to the same
    ''' option.
    ''' </summary>
    Private Const EchoPacketsOptionName As String = "Echo Packets"
    Private Const EchoPacketsOptionDescription As String = "If turned on then all packets sent to modules in this plugin will be echoed to the front end."
    ''' <summary>
    ''' With a default of False, packets are not echoed until echo-on is used or the option is
    ''' changed some other way.
    ''' </summary>
    Private Const EchoPacketsOptionDefault As Boolean = False

#End Region

#Region "      Events      "

    ''' <summary>
    ''' Every registration and option change request from this class leaves through this event, with
    ''' Me as the sender.
    ''' </summary>
    Public Event SendMessage(Sender As Object, e As BlackLightning.PluginLib.SendMessageEventArgs) Implements BlackLightning.PluginLib.IMessageHandler.SendMessage
    ''' <summary>
    ''' Every packet this class sends goes through this event, including the welcome, farewell,
    ''' confirmation and echo text.
    ''' </summary>
    Public Event SendPacket(Sender As Object, e As BlackLightning.PluginLib.Modules.SendPacketEventArgs) Implements BlackLightning.PluginLib.Modules.IPacketHandler.SendPacket

#End Region

#Region "      Properties      "

    ''' <summary>
    ''' This field is written only in HandleMessage_OptionValueChanged and read only by GetProperty,
    ''' so it shows the last option value reported back to the plugin.
    ''' </summary>
    Private _EchoPackets As Boolean = False

#End Region

#Region "      Methods     "

    ''' <summary>
    ''' Only HelpText and ReceiveModulePackets are answered; any other property returns Nothing.
    ''' </summary>
    Public Function GetProperty([Property] As BlackLightning.PluginLib.Modules.PluginProperty) As Object Implements BlackLightning.PluginLib.Modules.IPlugin.GetProperty

        Select Case [Property]
            Case PluginProperty.HelpText
                Return HelpText
            Case PluginProperty.ReceiveModulePackets
                ' This is the current option value. Per the option description, True makes packets
                ' sent to this plugin's modules come here too.
                Return _EchoPackets
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Dispatch is by runtime type, and each TryCast therefore succeeds. Message types not listed
    ''' here are ignored, and so is Nothing, because TypeOf on Nothing is False.
    ''' </summary>
    Public Sub HandleMessage(Message As BlackLightning.PluginLib.Message) Implements BlackLightning.PluginLib.IMessageHandler.HandleMessage

        If TypeOf (Message) Is LoadedMessage Then
            HandleMessage_Loaded(TryCast(Message, LoadedMessage))
        ElseIf TypeOf (Message) Is UnloadedMessage Then
            HandleMessage_Unloaded(TryCast(Message, UnloadedMessage))
        ElseIf TypeOf (Message) Is OptionValueChangedMessage Then
            HandleMessage_OptionValueChanged(TryCast(Message, OptionValueChangedMessage))
        End If

    End Sub

    ''' <summary>
    ''' The order of steps is echo-on filter, echo-off filter, option registration, then the welcome
    ''' packet, each raised as a separate event.
    ''' </summary>
    Private Sub HandleMessage_Loaded(Message As LoadedMessage)

        ' Each command gets its own filter so that HandlePacket receives echo-on and echo-off. The
        ' endpoint arguments are passed in the reverse order of the reply packets.
        Dim CommandFilterOn As CommandPacketFilter = New CommandPacketFilter(Program.FrontEnd, Program.BlackLightning, "echo-on")
        Dim OnMsg As RegisterPacketMessage = New RegisterPacketMessage(CommandFilterOn)
        RaiseEvent SendMessage(Me, New SendMessageEventArgs(OnMsg))

        Dim CommandFilterOff As CommandPacketFilter = New CommandPacketFilter(Program.FrontEnd, Program.BlackLightning, "echo-off")
        Dim OffMsg As RegisterPacketMessage = New RegisterPacketMessage(CommandFilterOff)
        RaiseEvent SendMessage(Me, New SendMessageEventArgs(OffMsg))

        ' The option type is taken from the default value, so the option is registered as Boolean.
        ' The DirectCast in HandleMessage_OptionValueChanged depends on that.
        Dim RegisterEchoOption As RegisterOptionMessage = _
            New RegisterOptionMessage(EchoPacketsOptionName, EchoPacketsOptionDefault.GetType, EchoPacketsOptionDefault, EchoPacketsOptionDescription)
        RaiseEvent SendMessage(Me, New SendMessageEventArgs(RegisterEchoOption))

        ' The welcome text is built with Program.BlackLightning first and Program.FrontEnd second,
        ' the same order as every reply in this class.
        Dim Packet As RawBLPacket = _
             New RawBLPacket(Program.BlackLightning, Program.FrontEnd, "Welcome to the Sample Plugin.")

        RaiseEvent SendPacket(Me, New SendPacketEventArgs(Packet))

    End Sub

    ''' <summary>
    ''' Only a farewell is sent; the filters and the option registered on load are not withdrawn
    ''' here.
    ''' </summary>
    Private Sub HandleMessage_Unloaded(Message As UnloadedMessage)

        Dim Packet As RawBLPacket = _
             New RawBLPacket(Program.BlackLightning, Program.FrontEnd, "Thanks for using the Sample Plugin.")

        RaiseEvent SendPacket(Me, New SendPacketEventArgs(Packet))

    End Sub

    ''' <summary>
    ''' Changes to options with other names are ignored.
    ''' </summary>
    Private Sub HandleMessage_OptionValueChanged(Message As OptionValueChangedMessage)
        If Message.Name = EchoPacketsOptionName Then
            ' NewValue must be a boxed Boolean; any other type makes DirectCast throw
            ' InvalidCastException.
            _EchoPackets = DirectCast(Message.NewValue, Boolean)
        End If
    End Sub

    ''' <summary>
    ''' echo-on and echo-off each ask the host to change the option, confirm the change to the front
    ''' end and suppress the packet. Any other command is echoed back and then passes on.
    ''' </summary>
    Public Sub HandlePacket(ByRef Packet As BlackLightning.PluginLib.Modules.BLPacket) Implements BlackLightning.PluginLib.Modules.IPacketHandler.HandlePacket

        Dim CmdPacket As CommandPacket = TryCast(Packet, CommandPacket)
        ' Assumes every packet arriving here is a CommandPacket.
        If (CmdPacket.Command = "echo-on") Then

            ' turn echo all on

            Dim ChangeOptionMessage As ChangeOptionValueMessage = _
                New ChangeOptionValueMessage(EchoPacketsOptionName, True)
            ' The field is not set here. The host is asked to change the option, and _EchoPackets
            ' is updated when the OptionValueChangedMessage arrives.
            RaiseEvent SendMessage(Me, New SendMessageEventArgs(ChangeOptionMessage))

            ' The confirmation goes out right after the change request, in the same call.
            Dim ReplyPacket As RawBLPacket = _
             New RawBLPacket(Program.BlackLightning, Program.FrontEnd, "Echo all turned on.")


            RaiseEvent SendPacket(Me, New SendPacketEventArgs(ReplyPacket))

            ' The packet is suppressed so the command is not forwarded any further.
            CmdPacket.Suppress()

        ElseIf (CmdPacket.Command = "echo-off") Then

            ' turn echo all off

            Dim ChangeOptionMessage As ChangeOptionValueMessage = _
                New ChangeOptionValueMessage(EchoPacketsOptionName, False)
            ' This mirrors the echo-on branch but requests False.
            RaiseEvent SendMessage(Me, New SendMessageEventArgs(ChangeOptionMessage))


            Dim ReplyPacket As RawBLPacket = _
             New RawBLPacket(Program.BlackLightning, Program.FrontEnd, "Echo all turned off.")


            RaiseEvent SendPacket(Me, New SendPacketEventArgs(ReplyPacket))

            ' As with echo-on, suppression keeps echo-off from travelling any further.
            CmdPacket.Suppress()

        Else
            ' Other commands are echoed and not suppressed, so they continue on. Example: command
            ' "look" with arguments {"at","door"} gives "look at door". With no arguments a
            ' trailing space remains.
            Dim ResultText As String = CmdPacket.Command + " " + String.Join(" ", CmdPacket.Arguments)
            ' The echo reply uses the same endpoint order as the other replies, while the original
            ' command packet is left unsuppressed.
            Dim ReplyPacket As RawBLPacket = New RawBLPacket(Program.BlackLightning, Program.FrontEnd, ResultText)
            RaiseEvent SendPacket(Me, New SendPacketEventArgs(ReplyPacket))
        End If
    End Sub

#End Region


End Class

''' <summary>
''' Implements the plugin interfaces directly and raises its own events. EchoModule2 gives the same
''' behaviour through the [Module] base helpers.
''' </summary>
<ModuleName("Echo")> _
Public Class EchoModule
    Implements BlackLightning.PluginLib.Modules.IModule, BlackLightning.PluginLib.Modules.IPacketHandler, BlackLightning.PluginLib.IMessageHandler

#Region "      Constants       "
    ''' <summary>
    ''' GetProperty returns this text for ModuleProperty.HelpText.
    ''' </summary>
    Private Const HelpText As String = "This module implements the @echo command."
    Private Const EchoUsage As String = "@echo [string]" & vbNewLine & _
        "  string: The string to echo to the front end."
#End Region

#Region "      Events      "

    ''' <summary>
    ''' The registration message built in HandleMessage_Loaded leaves through this event.
    ''' </summary>
    Public Event SendMessage(Sender As Object, e As BlackLightning.PluginLib.SendMessageEventArgs) Implements BlackLightning.PluginLib.IMessageHandler.SendMessage
    ''' <summary>
    ''' Both the usage text and the echoed text are sent through this event.
    ''' </summary>
    Public Event SendPacket(Sender As Object, e As BlackLightning.PluginLib.Modules.SendPacketEventArgs) Implements BlackLightning.PluginLib.Modules.IPacketHandler.SendPacket

#End Region

#Region "      Methods     "

    ''' <summary>
    ''' Only HelpText is answered; every other property returns Nothing.
    ''' </summary>
    Public Function GetProperty([Property] As BlackLightning.PluginLib.Modules.ModuleProperty) As Object Implements BlackLightning.PluginLib.Modules.IModule.GetProperty

        Select Case [Property]
            Case ModuleProperty.HelpText
                Return HelpText
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Only Loaded and Unloaded are dispatched; any other message, or Nothing, is ignored.
    ''' </summary>
    Public Sub HandleMessage(Message As BlackLightning.PluginLib.Message) Implements BlackLightning.PluginLib.IMessageHandler.HandleMessage

        If TypeOf (Message) Is LoadedMessage Then
            HandleMessage_Loaded(TryCast(Message, LoadedMessage))
        ElseIf TypeOf (Message) Is UnloadedMessage Then
            HandleMessage_Unloaded(TryCast(Message, UnloadedMessage))
        End If

    End Sub

    ''' <summary>
    ''' The filter for "echo" is the only registration this module makes, and it is what routes the
    ''' command to HandlePacket.
    ''' </summary>
    Private Sub HandleMessage_Loaded(Message As LoadedMessage)

        Dim Filter As CommandPacketFilter = New CommandPacketFilter(Program.FrontEnd, Program.BlackLightning, "echo")
        Dim Msg As RegisterPacketMessage = New RegisterPacketMessage(Filter)
        RaiseEvent SendMessage(Me, New SendMessageEventArgs(Msg))

    End Sub

    ''' <summary>
    ''' Nothing is done on unload, so the "echo" filter is not withdrawn here.
    ''' </summary>
    Private Sub HandleMessage_Unloaded(Message As UnloadedMessage)

    End Sub

    Public Sub HandlePacket(ByRef Packet As BlackLightning.PluginLib.Modules.BLPacket) Implements BlackLightning.PluginLib.Modules.IPacketHandler.HandlePacket


        Dim CmdPacket As CommandPacket = TryCast(Packet, CommandPacket)
        ' A bare "@echo" replies with the usage text and is not suppressed. With arguments the
        ' command is suppressed; e.g. "@echo hello world" replies "hello world".
        If (CmdPacket.Arguments.Length = 0) Then

            Dim ReplyPacket As RawBLPacket = New RawBLPacket( _
                Program.BlackLightning, _
                Program.FrontEnd, _
                EchoUsage)
            RaiseEvent SendPacket(Me, New SendPacketEventArgs(ReplyPacket))

        Else

            ' The arguments are joined with single spaces, so a single argument comes back
            ' unchanged.
            Dim ResultText As String = String.Join(" ", CmdPacket.Arguments)
            Dim ReplyPacket As RawBLPacket = _
                New RawBLPacket(Program.BlackLightning, Program.FrontEnd, ResultText)
            RaiseEvent SendPacket(Me, New SendPacketEventArgs(ReplyPacket))

            CmdPacket.Suppress()
        End If

    End Sub

#End Region


End Class

''' <summary>
''' EchoModule2 gives the same "echo" registration, usage text and replies as EchoModule. It uses
''' the [Module] helpers RegisterPacket and SendToFrontEnd instead of raising its own events, and
''' both modules register a filter for the same command.
''' </summary>
<ModuleName("Echo2")> _
Public Class EchoModule2
    Inherits [Module]

#Region "      Constants       "
    Private Const HelpText As String = "This module implements the @echo command."
    Private Const EchoUsage As String = "@echo [string]" & vbNewLine & _
        "  string: The string to echo to the front end."
#End Region

#Region "      Methods     "

    Public Overrides Function GetProperty([Property] As BlackLightning.PluginLib.Modules.ModuleProperty) As Object

        Select Case [Property]
            Case ModuleProperty.HelpText
                Return HelpText
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Only Loaded and Unloaded are handled; any other message is ignored.
    ''' </summary>
    Public Overrides Sub HandleMessage(Message As BlackLightning.PluginLib.Message)

        If TypeOf (Message) Is LoadedMessage Then
            HandleMessage_Loaded(TryCast(Message, LoadedMessage))
        ElseIf TypeOf (Message) Is UnloadedMessage Then
            HandleMessage_Unloaded(TryCast(Message, UnloadedMessage))
        End If

    End Sub

    Private Sub HandleMessage_Loaded(Message As LoadedMessage)

        Dim Filter As CommandPacketFilter = New CommandPacketFilter(Program.FrontEnd, Program.BlackLightning, "echo")
        ' Here RegisterPacket takes the filter directly, where EchoModule builds a
        ' RegisterPacketMessage itself.
        Me.RegisterPacket(Filter)

    End Sub

    Private Sub HandleMessage_Unloaded(Message As UnloadedMessage)

    End Sub

    Public Overrides Sub HandlePacket(ByRef Packet As BlackLightning.PluginLib.Modules.BLPacket)


        Dim CmdPacket As CommandPacket = TryCast(Packet, CommandPacket)
        If (CmdPacket.Arguments.Length = 0) Then

            ' SendToFrontEnd takes only the text, whereas EchoModule builds a RawBLPacket with
            ' both endpoints.
            Me.SendToFrontEnd(EchoUsage)

        Else

            ' Example: the arguments {"hello","world"} give "hello world", and the command is then
            ' suppressed.
            Dim ResultText As String = String.Join(" ", CmdPacket.Arguments)
            Me.SendToFrontEnd(ResultText)

            CmdPacket.Suppress()
        End If

    End Sub

#End Region

End Class

End Namespace
