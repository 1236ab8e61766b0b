Imports TelroVik.Configuration
Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules
Imports BlackLightning.PluginLib.Modules.Packets

Namespace BlackLightning
    ''' <summary>
    ''' Loads the plugins, and carries what they and their modules send to the packet registry,
    ''' the timekeeper, the options dialog and the dispatcher.
    ''' </summary>
    Friend Class PluginManager
        Private _BlackLightning As BlackLightning
        ''' <summary>
        ''' Keyed by the Name the plugin object reports. The default string comparer makes lookups
        ''' case-sensitive.
        ''' </summary>
        Private _Plugins As New Dictionary(Of String, Plugin)

        ''' Loads the plugins named by the child sets of the Plugins option set.
        Public Sub New(ByVal BL As BlackLightning)
            _BlackLightning = BL
            For Each PluginOptions As OptionSet In PluginsOptions.Children
                Try
                    Load(PluginOptions.Name, Nothing)
                Catch ex As LoadException
                    BL.Dispatcher.SendPacket(New ExceptionPacket(ex, True))
                End Try
            Next
        End Sub

        Private ReadOnly Property PluginsOptions() As OptionSet
            Get
                ' Looked up again on each use, not cached.
                Return _BlackLightning.Options.GetOptionSet(BlackLightning.PluginsOptionSetName)
            End Get
        End Property

        ''' Returns the loaded plugin of the given name, or Nothing.
        Public Function GetPlugin(ByVal Name As String) As Plugin
            If _Plugins.ContainsKey(Name) Then Return _Plugins(Name) Else Return Nothing
        End Function

        ''' Loads a plugin with all its modules, or with ModuleName only; a loaded plugin loads ModuleName.
        Public Sub Load(ByVal PluginName As String, ByVal ModuleName As String)
            ' Traced cases: not loaded with no module loads the plugin and every module it finds.
            ' Not loaded with a module loads the plugin and only that module, at the last line.
            ' Loaded with no module throws. Loaded with a module loads just that module.
            Dim LoadedPlugin As Plugin = GetPlugin(PluginName)
            If LoadedPlugin Is Nothing Then
                LoadedPlugin = New Plugin(PluginName)
                ' The handlers are attached before Initialize, so anything the plugin raises
                ' during Initialize is already heard.
                AddHandler LoadedPlugin.SendMessage, AddressOf MessageReceived
                AddHandler LoadedPlugin.SendPacket, AddressOf PacketReceived
                ' GetOrCreateOptionSet gives the plugin a child set under Plugins. That child set
                ' is what the constructor iterates on the next start, so the plugin loads again
                ' then.
                LoadedPlugin.Initialize(PluginsOptions.GetOrCreateOptionSet(LoadedPlugin.Name), New LoadedMessage(_BlackLightning.SalFile))
                ' The plugin is recorded only after Initialize returns. If Initialize throws, the
                ' plugin is not added.
                _Plugins.Add(LoadedPlugin.Name, LoadedPlugin)
                If ModuleName Is Nothing Then
                    For Each Name As String In LoadedPlugin.ScanForModules()
                        ' Each module gets its own new LoadedMessage.
                        LoadedPlugin.LoadModule(Name, New LoadedMessage(_BlackLightning.SalFile))
                    Next
                End If
            ElseIf ModuleName Is Nothing Then
                Throw New LoadException("The plugin '" & PluginName & "' is already loaded.")
            End If
            If ModuleName IsNot Nothing Then LoadedPlugin.LoadModule(ModuleName, New LoadedMessage(_BlackLightning.SalFile))
        End Sub

        ''' Unloads one module of a plugin, or the plugin with all its modules.
        Public Sub Unload(ByVal PluginName As String, ByVal ModuleName As String)
            Dim LoadedPlugin As Plugin = GetPlugin(PluginName)
            ' The LoadException here reaches the front end through RunCommand's catch.
            If LoadedPlugin Is Nothing Then Throw New LoadException("The plugin '" & PluginName & "' is not loaded.")
            If ModuleName IsNot Nothing Then
                ' The module object is fetched before UnloadModule, so Forget can still reach its
                ' registrations and timers once the plugin has dropped it.
                Dim LoadedModule As [Module] = LoadedPlugin.GetModuleByName(ModuleName)
                LoadedPlugin.UnloadModule(ModuleName)
                Forget(LoadedModule)
            Else
                ' Registrations are made per sender, either a module or the plugin. Every module
                ' is therefore forgotten before the plugin itself.
                For Each Name As String In LoadedPlugin.LoadedModules
                    Forget(LoadedPlugin.GetModuleByName(Name))
                Next
                ' Receives the same two handlers that Load attached.
                LoadedPlugin.Unload(AddressOf MessageReceived, AddressOf PacketReceived)
                Forget(LoadedPlugin)
                _Plugins.Remove(PluginName)
            End If
        End Sub

        ''' Unloads every plugin; each sends its farewell first.
        Public Sub Unload()
            ' The keys are copied first, because Unload(Name, Nothing) removes entries from
            ' _Plugins, and changing a Dictionary while enumerating its Keys throws.
            For Each Name As String In New List(Of String)(_Plugins.Keys)
                Unload(Name, Nothing)
            Next
        End Sub

        ''' Drops the packet registrations and timers of an unloaded plugin or module.
        Private Sub Forget(ByVal Handler As IPacketHandler)
            _BlackLightning.PacketRegistry.Unregister(Handler)
            ' The list is locked so that the removal does not interleave with other code that
            ' locks the same Timers list.
            SyncLock _BlackLightning.Timekeeper.Timers
                ' RemoveAll drops each timer for which OwnerMatches(Handler).Check returns True.
                _BlackLightning.Timekeeper.Timers.RemoveAll(AddressOf New Timer.OwnerMatches(Handler).Check)
            End SyncLock
        End Sub

        Private Sub MessageReceived(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            ' Sender is the Plugin or Module that raised the event; Module raises with Me. Message
            ' types not listed here are ignored.
            If TypeOf e.Message Is RegisterPacketMessage Then
                Dim Message As RegisterPacketMessage = DirectCast(e.Message, RegisterPacketMessage)
                ' NewThread is stored with the registration, and Dispatcher.SendPacket reads it to
                ' decide whether the handler runs on its own thread.
                _BlackLightning.PacketRegistry.Register(TryCast(Sender, IPacketHandler), Message.Filter, Message.Priority, Message.NewThread)
            ElseIf TypeOf e.Message Is UnregisterPacketMessage Then
                _BlackLightning.PacketRegistry.Unregister(TryCast(Sender, IPacketHandler), DirectCast(e.Message, UnregisterPacketMessage).Filter)
            ElseIf TypeOf e.Message Is TimerMessage Then
                _BlackLightning.MessageReceived(Sender, e)
            ElseIf TypeOf e.Message Is ShowOptionsMessage Then
                _BlackLightning.ShowPluginOptions()
            End If
        End Sub

        Private Sub PacketReceived(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            ' Packets from plugins and modules pass through the whole handler chain, including the
            ' sender's own registrations.
            _BlackLightning.Dispatcher.SendPacket(e.Packet)
        End Sub
    End Class
End Namespace
