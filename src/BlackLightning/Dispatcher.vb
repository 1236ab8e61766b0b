Imports System.Threading
Imports BlackLightning.PluginLib.Modules
Imports BlackLightning.PluginLib.Modules.Packets

Namespace BlackLightning
    ''' <summary>
    ''' Relays packets between the front end and the game server. Every packet passes through the
    ''' handlers of the PacketRegistry before it reaches its destination; packets for Black
    ''' Lightning are its own @ commands.
    ''' </summary>
    Friend Class Dispatcher
        ''' <summary>
        ''' Supplies the PacketRegistry, PluginManager, Reconnect and Stop that the dispatcher
        ''' relies on.
        ''' </summary>
        Private _BlackLightning As BlackLightning
        Private _FrontEnd As FrontEnd
        Private _GameServer As GameServer
        ''' <summary>
        ''' Packets arrive on the reader threads, the timer thread and from plugins; one at a time
        ''' goes through the handlers. The lock is re-entrant, so a handler may send packets.
        ''' </summary>
        Private _Lock As New Object

        ''' <summary>
        ''' Both connections' PacketReceived events go to the same PacketReceived, so traffic from
        ''' either side enters SendPacket. Only the front end's Disconnected is handled, so losing
        ''' the front end stops the program, while nothing here reacts to the game server dropping.
        ''' </summary>
        Public Sub New(ByVal BL As BlackLightning, ByVal FrontEnd As FrontEnd, ByVal GameServer As GameServer)
            _BlackLightning = BL
            _FrontEnd = FrontEnd
            _GameServer = GameServer
            AddHandler _FrontEnd.PacketReceived, AddressOf PacketReceived
            AddHandler _FrontEnd.Disconnected, AddressOf FrontEnd_Disconnected
            AddHandler _GameServer.PacketReceived, AddressOf PacketReceived
        End Sub

        Public ReadOnly Property FrontEnd() As FrontEnd
            Get
                Return _FrontEnd
            End Get
        End Property

        ''' Starts reading both connections, each on a thread of its own, and returns.
        Public Sub Run()
            ' Each Listen call starts a background thread that calls CheckForPackets for as long
            ' as its connection reports Connected, so Run returns at once.
            Listen(_FrontEnd)
            Listen(_GameServer)
        End Sub

        ''' Hands the traffic over to a new game server connection.
        Public Sub Reconnect(ByVal GameServer As GameServer)
            ' The old connection is detached before Disconnect, so nothing it raises from this
            ' point on reaches SendPacket.
            RemoveHandler _GameServer.PacketReceived, AddressOf PacketReceived
            _GameServer.Disconnect()
            _GameServer = GameServer
            AddHandler _GameServer.PacketReceived, AddressOf PacketReceived
            ' The new connection gets its own reader thread, as in Run; without it, nothing would
            ' call CheckForPackets on it.
            Listen(_GameServer)
        End Sub

        ''' Passes a packet to the registered handlers in priority order until one suppresses it,
        ''' then on to its destination.
        Public Sub SendPacket(ByVal Packet As BLPacket)
            ' The whole chain runs inside the lock, from every handler through to the send at the
            ' destination. A packet that entered the synchronous handlers first is therefore also
            ' delivered first.
            SyncLock _Lock
                Dim Query As RegistrationQuery = _BlackLightning.PacketRegistry.Query(Packet)
                Dim Registration As PacketRegistration = Query.GetNext(Packet)
                While Registration IsNot Nothing
                    ' Each handler receives the packet that GetNextState returns. That packet is
                    ' then what later handlers, the Suppressed check and the destination see.
                    Packet = Packet.GetNextState()
                    If Registration.NewThread Then
                        ' Handler and State are declared inside the loop, so each new thread
                        ' captures this iteration's handler and packet. The thread runs outside
                        ' _Lock, so any SendPacket it makes waits until this call leaves the lock.
                        ' The dispatcher does not wait for it before checking Suppressed.
                        Dim Handler As IPacketHandler = Registration.Object, State As BLPacket = Packet
                        Call New Thread(Sub() Handler.HandlePacket(State)).Start()
                    Else
                        ' HandlePacket takes its packet ByRef, so a synchronous handler may
                        ' replace Packet, and the replacement is what continues. A new-thread
                        ' handler only changes its own State variable, so a replacement made there
                        ' never comes back.
                        Registration.Object.HandlePacket(Packet)
                    End If
                    ' Exit Sub inside SyncLock still releases the lock. A suppressed packet
                    ' reaches no later handler and is never delivered.
                    If Packet.Suppressed Then Exit Sub
                    Registration = Query.GetNext(Packet)
                End While

                ' A packet for Black Lightning that is not a CommandPacket, or one with any other
                ' destination, is dropped here.
                Select Case Packet.Destination
                    Case Program.FrontEnd
                        _FrontEnd.SendPacket(Packet)
                    Case Program.GameServer
                        _GameServer.SendPacket(Packet)
                    Case Program.BlackLightning
                        If TypeOf Packet Is CommandPacket Then RunCommand(DirectCast(Packet, CommandPacket))
                End Select
            End SyncLock
        End Sub

        ''' <summary>
        ''' The program's own replies also go through SendPacket, so handlers can see, change or
        ''' suppress them. This works from inside RunCommand because the lock is re-entrant.
        ''' </summary>
        Private Sub SendToFrontEnd(ByVal Text As String)
            SendPacket(New RawBLPacket(Program.BlackLightning, Program.FrontEnd, Text))
        End Sub

        ''' Answers the program's own commands; any other command ends here.
        Private Sub RunCommand(ByVal Command As CommandPacket)
            Dim Args As String() = Command.Arguments
            ' Command names are matched case-insensitively. A name with no Case here falls through
            ' and produces no reply.
            Select Case Command.Command.ToLower
                Case "about"
                    If Args.Length = 0 Then
                        SendToFrontEnd(String.Format(My.Resources.About, Application.ProductVersion))
                    ElseIf _BlackLightning.PluginManager.GetPlugin(Args(0)) Is Nothing Then
                        SendToFrontEnd("The plugin '" & Args(0) & "' is not loaded.")
                    Else
                        With _BlackLightning.PluginManager.GetPlugin(Args(0))
                            SendToFrontEnd("Plugin: " & .Name & vbLf & "Version: " & .Version.ToString & vbLf & "Author: " & .Author & vbLf & _
                                           "Web Site: " & .WebSite & vbLf & "Black Lightning Version: " & .BLVersion.ToString & vbLf & .HelpText)
                        End With
                    End If
                Case "help"
                    SendToFrontEnd(My.Resources.Help)
                Case "load", "unload"
                    If Args.Length = 0 Then
                        SendToFrontEnd(If(Command.Command.ToLower = "load", My.Resources.LoadUsage, My.Resources.UnloadUsage))
                        Exit Sub
                    End If
                    ' "load Foo" gives ModuleName Nothing, which means the whole plugin. "load Foo
                    ' Bar" names the module Bar. Any arguments after the second are ignored.
                    Dim ModuleName As String = If(Args.Length > 1, Args(1), Nothing)
                    Try
                        If Command.Command.ToLower = "load" Then
                            _BlackLightning.PluginManager.Load(Args(0), ModuleName)
                        Else
                            _BlackLightning.PluginManager.Unload(Args(0), ModuleName)
                        End If
                    Catch ex As LoadException
                        ' The failure is reported as a packet through SendPacket, so it passes
                        ' through the handlers like any other.
                        SendPacket(New ExceptionPacket(ex, True))
                    End Try
                Case "reconnect"
                    _BlackLightning.Reconnect()
            End Select
        End Sub

        ''' <summary>
        ''' Both connections' packets arrive here on their reader threads and wait for _Lock in
        ''' SendPacket.
        ''' </summary>
        Private Sub PacketReceived(ByVal Sender As Object, ByVal e As TelroVik.Net.PacketReceivedEventArgs)
            SendPacket(TryCast(e.Packet, BLPacket))
        End Sub

        Private Sub FrontEnd_Disconnected(ByVal Sender As Object, ByVal e As TelroVik.Net.DisconnectedEventArgs)
            ' With the handler removed first, a second Disconnected event from this front end does
            ' not call Stop again.
            RemoveHandler _FrontEnd.Disconnected, AddressOf FrontEnd_Disconnected
            _BlackLightning.Stop()
        End Sub

        Private Shared Sub Listen(ByVal Connection As TelroVik.Net.PacketConnection)
            Dim Reader As New Thread(Sub()
                                         While Connection.Connected
                                             Connection.CheckForPackets()
                                         End While
                                     End Sub)
            ' As a background thread, the reader does not keep the process alive. It ends once
            ' Connected turns false.
            Reader.IsBackground = True
            Reader.Start()
        End Sub
    End Class
End Namespace
