' Records game traffic to text files on the user's desktop, switched on and off through the log
' sub-command of dev. Once the plugin is loaded, packets flowing either way between the front end
' and the game server reach HandlePacket. Dev commands addressed to BlackLightning are turned into
' open, close and list actions on the shared _Logs list. Every other packet is appended to each
' open log whose direction matches. _Logs and _RootPath are created on LoadedMessage, so that
' message must come before any packet.
Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules
Imports BlackLightning.PluginLib.Modules.Packets

<Assembly: BLVersion("1.0.0.0")>
<Assembly: BLModule(GetType(DevPlugin.LogModule))>

Namespace DevPlugin

<ModuleName("Log")> _
Public Class LogModule
    Inherits [Module]

#Region " GetProperty "
    ''' <summary>
    ''' Every property yields Nothing, because the Select holds only an empty Case Else.
    ''' </summary>
    Public Overrides Function GetProperty([Property] As ModuleProperty) As Object
        Select Case [Property]
            Case Else
        End Select
        Return Nothing
    End Function
#End Region


#Region " HandleMessages "
    Public Overrides Sub HandleMessage(Message As BlackLightning.PluginLib.Message)
        ' Each LoadedMessage replaces the list, so any logs opened before it are dropped.
        If TypeOf Message Is LoadedMessage Then
            _Logs = New List(Of LogState)
            _RootPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            ' The first two filters cover both directions of game traffic. The third sends the log
            ' sub-command of dev, typed at the front end, to this module.
            Me.RegisterPacket(New BLPacketFilter(Program.FrontEnd, Program.GameServer))
            Me.RegisterPacket(New BLPacketFilter(Program.GameServer, Program.FrontEnd))
            Me.RegisterPacket(New CommandPacketFilter(Program.FrontEnd, Program.BlackLightning, "dev", _
                                                      New String() {"log"}))
        ElseIf TypeOf Message Is OptionValueChangedMessage Then
            Dim ChangedMessage As OptionValueChangedMessage = TryCast(Message, OptionValueChangedMessage)
            If ChangedMessage.Name = "" Then : _RootPath = TryCast(ChangedMessage.NewValue, String) : End If
        End If
    End Sub
#End Region

#Region " HandlePackets "
    Public Overrides Sub HandlePacket(ByRef Packet As BLPacket)
        ' Commands for BlackLightning are handled and then suppressed, so they never reach the
        ' game server. Any other non-null packet, including a command with another destination, is
        ' offered to the open logs.
        If TypeOf Packet Is CommandPacket AndAlso Packet.Destination = Program.BlackLightning Then
            HandlePacket_DevCommand(TryCast(Packet, CommandPacket))
            Packet.Suppress()
        ElseIf Packet IsNot Nothing Then
            HandlePacket_LogData(Packet)
        End If
    End Sub
    Private Sub HandlePacket_DevCommand(Packet As CommandPacket)
        ' Index 1 holds the sub-command and index 2 the log name. For example, arguments of length
        ' 2 with both pass this check, then exit at the length-3 check below. List needs no name.
        If Packet.Arguments.Length < 2 Then Exit Sub
        Dim DoIncoming As Boolean = False, DoOutgoing As Boolean = False, Close As Boolean = False, List As Boolean = False
        Dim SubCommand As String = Packet.Arguments(1).ToLower(), Name As String = Nothing
        Select Case SubCommand
            Case "in" : DoIncoming = True
            Case "out" : DoOutgoing = True
            Case "both" : DoIncoming = True : DoOutgoing = True
            Case "close" : Close = True
            Case "list" : List = True
            Case Else : Exit Sub
        End Select
        If List Then
            ListLogs()
        Else
            If Packet.Arguments.Length < 3 Then Exit Sub
            Name = Packet.Arguments(2)
            If Close Then
                CloseLog(Name)
            Else
                OpenLog(Name, DoIncoming, DoOutgoing)
            End If
        End If
    End Sub
    Private Sub HandlePacket_LogData(Packet As BLPacket)
        For Each Log As LogState In _Logs
            ' Traffic to the front end counts as incoming and traffic to the game server as
            ' outgoing. A log opened with both therefore writes each packet once, and a packet
            ' with any other destination is logged nowhere.
            If Packet.Destination = Program.FrontEnd AndAlso Log.Incoming Then
                LogData(Log.Filename, True, Packet.RawInput)
            ElseIf Packet.Destination = Program.GameServer AndAlso Log.Outgoing Then
                LogData(Log.Filename, False, Packet.RawInput)
            End If
        Next
    End Sub
#End Region


#Region " ListLogs, OpenLog, CloseLog, LogData "
    Private Sub ListLogs()
        Dim ResultText As New System.Text.StringBuilder
        ResultText.AppendLine("Currently open logs:")
        For Each Log As LogState In _Logs
            ResultText.Append("  ")
            ResultText.Append(Log.Filename)
            ResultText.Append(" (")
            If Log.Incoming AndAlso Log.Outgoing Then
                ResultText.Append("incoming, outgoing")
            ElseIf Log.Incoming Then
                ResultText.Append("incoming")
            ElseIf Log.Outgoing Then
                ResultText.Append("outgoing")
            End If
            ResultText.Append(")")
            ResultText.AppendLine()
        Next
        ' The list goes out as one message. With no open logs, only the heading line is sent.
        Me.SendToFrontEnd(ResultText.ToString())
    End Sub
    Private Sub OpenLog(Filename As String, Incoming As Boolean, Outgoing As Boolean)
        ' Filenames are the key. A second open with the same name is refused and keeps the first
        ' log's directions.
        For Each Log As LogState In _Logs
            If Log.Filename = Filename Then : Me.SendToFrontEnd(String.Format("A log with filename '{0}' is already active.", Filename)) : Exit Sub : End If
        Next
        _Logs.Add(New LogState(Filename, Incoming, Outgoing))
        Me.SendToFrontEnd(String.Format("Now logging to '{0}'.", Filename))
    End Sub
    Private Sub CloseLog(Filename As String)
        For Index As Integer = 0 To _Logs.Count - 1
            If _Logs(Index).Filename = Filename Then
                ' The sub exits right after removing, so the shifted indices are never visited.
                _Logs.RemoveAt(Index)
                Me.SendToFrontEnd(String.Format("Log '{0}' has been successfully closed.", Filename))
                Exit Sub
            End If
        Next
        Me.SendToFrontEnd(String.Format("Log '{0}' isn't currently open.", Filename))
    End Sub
    Private Sub LogData(Filename As String, Incoming As Boolean, Data As String)
        ' Newlines become the literal (\n) so each packet takes one line. For example, incoming
        ' text "look" followed by a newline is written as "incoming: look(\n)".
        Data = Data.Replace(Environment.NewLine, "(\n)")
        Data = String.Concat(If(Incoming, "incoming", "outgoing"), ": ", Data)
        ' The file is reopened in append mode for every packet and closed straight after. Nothing
        ' stays open between packets, and earlier content is kept.
        Filename = String.Concat(_RootPath, "\", Filename, ".txt")
        Dim FileWriter As New IO.StreamWriter(Filename, True)
        FileWriter.WriteLine(Data)
        FileWriter.Close()
    End Sub
#End Region


#Region " New "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region


#Region " Private Fields "
    Private _Logs As List(Of LogState)
    Private _RootPath As String
#End Region


#Region " Private Helper Classes "
    Private Class LogState
        Public Sub New(Filename As String, Incoming As Boolean, Outgoing As Boolean)
            _Filename = Filename
            _Incoming = Incoming
            _Outgoing = Outgoing
        End Sub
        Private _Filename As String
        Public ReadOnly Property Filename() As String
            Get
                Return _Filename
            End Get
        End Property
        Private _Incoming As Boolean
        Public ReadOnly Property Incoming() As Boolean
            Get
                Return _Incoming
            End Get
        End Property
        Private _Outgoing As Boolean
        Public ReadOnly Property Outgoing() As Boolean
            Get
                Return _Outgoing
            End Get
        End Property
    End Class
#End Region
End Class
End Namespace
