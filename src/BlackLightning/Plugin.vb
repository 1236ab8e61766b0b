Imports TelroVik.Configuration
Imports TelroVik.IO
Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Policy

Namespace BlackLightning

    ''' Implements the lifetime and high-level functionality of a plugin.
    Friend Class Plugin
        Inherits MarshalByRefObject
        Implements IPlugin
        Implements IPacketHandler
        Implements IMessageHandler

        ''' <summary>
        ''' Options in this category belong to the host; plugins may not register them or change
        ''' their values through messages.
        ''' </summary>
        Private Const OptionCategory As String = "Black Lightning"
        Private Const AllowOnNetworkOptionName As String = "Allow on Network"
        Private Const AllowOnNetworkOptionDescription As String = "Whether or not the plugin is allowed to use networking to communicate with other computers or servers."
        Private Const AllowOnNetworkOptionDefault As Boolean = False

        Private _Name As String
        Private _Filename As String

        Private _Domain As AppDomain
        Private _Proxy As PluginProxy

        Private _Modules As Dictionary(Of String, [Module])

        Private _Options As OptionSet
        Private _Folder As String

        ''' Creates a plugin object from the given filename.
        Public Sub New(ByVal Filename As String)
            'Ensure file name is standardized
            If Not Filename.ToLower().EndsWith(".dll") Then
                ' The check ignores case, so "Foo.DLL" is kept as is and "Foo" becomes "Foo.dll".
                Filename &= ".dll"
            End If

            'Ensure the plugin exists as specified
            If Not FileUtil.Exists(Filename, True) Then
                Throw New LoadException("File does not exist: " & Filename)
            End If

            _Filename = Filename
            ' Always drops four characters, the extension ensured above: "Foo.dll" gives Name
            ' "Foo".
            _Name = Filename.Substring(0, Filename.Length - 4) 'Trim appended ".dll"
            ' Per-plugin data folder; it is also the only extra path the sandbox grants file
            ' access to.
            _Folder = BlackLightning.PreferencesPath & _Name
            _Options = Nothing
        End Sub

        ''' Actually performs loading of the plugin by creating a new AppDomain to load and execute the plugin in, then initializing a proxy object in the new AppDomain which can be used to invoke it's methods.
        ''' <param name="LoadMessage">If provided, HandleMessage is called with this message before initialization is returned.</param>
        Public Sub Initialize(ByVal Options As OptionSet, ByVal LoadMessage As LoadedMessage)
            'Initialize options
            _Options = Options
            ' Options must be stored before CreateAppDomain, which reads the networking option
            ' from them. The network grant is fixed when the domain is created, so a changed
            ' option applies only on the next load.
            _Options.IconIndex = BlackLightning.FileIconIndex
            _Options.SelectedIconIndex = BlackLightning.FileIconIndex
            AddHandler _Options.OptionValueChanged, AddressOf OptionValueChanged

            'Create domain
            _Domain = CreateAppDomain()

            'Load plugin in AppDomain
            Try
                ' Creates PluginProxy from this application's assembly inside the new domain; the
                ' result is a remoting proxy, and every later call on _Proxy crosses the domain
                ' boundary.
                _Proxy = TryCast(_Domain.CreateInstanceAndUnwrap(Reflection.Assembly.GetExecutingAssembly().FullName, "BlackLightning.PluginProxy"), PluginProxy)
                _Proxy.Initialize(BlackLightning.ApplicationPath & _Filename)
            Catch ex As Exception
                ' _Proxy is still Nothing if creation itself failed; the domain is unloaded either
                ' way, and the options let go of this plugin, so a failed load does not keep it alive.
                If Me._Proxy IsNot Nothing Then
                    Me._Proxy.Unload()
                End If
                RemoveHandler _Options.OptionValueChanged, AddressOf OptionValueChanged
                AppDomain.Unload(_Domain)
                Throw New LoadException("Unable to load plugin from filename: " & Filename, ex)
            End Try

            'Check version
            If Not BlackLightning.IsVersionCompatible(_Proxy.BLVersion) Then
                ' Only the options' handler is attached yet; it goes with the proxy and domain.
                _Proxy.Unload()
                RemoveHandler _Options.OptionValueChanged, AddressOf OptionValueChanged
                AppDomain.Unload(_Domain)
                Throw New LoadException("The plugin could not be loaded because it is not compatible with the current version of Black Lightning.")
            End If

            'Ensure data folder exists
            Directory.CreateDirectory(_Folder)

            'Wire up to receive plugin events
            AddHandler _Proxy.SendMessage, AddressOf MessageReceived_Plugin
            ' Attached before the load message is sent, so anything the plugin sends while
            ' handling it is forwarded.
            AddHandler _Proxy.SendPacket, AddressOf PacketReceived_Plugin

            If LoadMessage IsNot Nothing Then
                LoadMessage.DataFolder = _Folder
                HandleMessage(LoadMessage)
            End If

            'Load plugin's modules
            _Modules = New Dictionary(Of String, [Module])
        End Sub

#Region "Properties"
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property Filename As String
            Get
                Return _Filename
            End Get
        End Property

        Public ReadOnly Property DataFolder As String
            Get
                Return _Folder
            End Get
        End Property

        Public ReadOnly Property LoadedModules As List(Of String)
            Get
                'Create storage for names
                Dim Names() As String = New String(Me._Modules.Keys.Count - 1) {}
                ' With no modules Count is 0 and the upper bound is -1, giving an empty array. The
                ' list is a copy, so callers may unload modules while iterating it.
                Me._Modules.Keys.CopyTo(Names, 0)

                'Load into list
                Dim L As List(Of String) = New List(Of String)(Names.Length)
                For Each Name As String In Names
                    L.Add(Name)
                Next
                Return L
            End Get
        End Property

        Public ReadOnly Property Options As TelroVik.Configuration.OptionSet
            Get
                Return Me._Options
            End Get
        End Property

        Public ReadOnly Property Author As String
            Get
                Return _Proxy.Author
            End Get
        End Property

        Public ReadOnly Property WebSite As String
            Get
                Return _Proxy.WebSite
            End Get
        End Property

        Public ReadOnly Property Version As Version
            Get
                Return _Proxy.Version
            End Get
        End Property

        Public ReadOnly Property BLVersion As Version
            Get
                Return _Proxy.BLVersion
            End Get
        End Property

        Public ReadOnly Property HelpText As String
            Get
                Dim S As Object = Me.GetProperty(PluginLib.Modules.PluginProperty.HelpText)
                ' Nothing also results when the plugin throws; a value that is not a String comes
                ' back as Nothing rather than this text.
                If S Is Nothing Then
                    Return "This plugin does not provide any help text."
                Else
                    Return TryCast(S, String)
                End If
            End Get
        End Property

        Public ReadOnly Property ReceiveModulePackets As Boolean
            Get
                Dim Value As Object = Me.GetProperty(PluginLib.Modules.PluginProperty.ReceiveModulePackets)
                ' Nothing, including the result of a plugin exception, means False; a non-Boolean
                ' value makes DirectCast throw InvalidCastException.
                If Value Is Nothing Then
                    Return False
                Else
                    Return DirectCast(Value, Boolean)
                End If
            End Get
        End Property

        Public ReadOnly Property ReceiveInternalOptionUpdates As Boolean
            Get
                Dim PropertyValue As Object = Me.GetProperty(PluginLib.Modules.PluginProperty.ReceiveInternalOptionUpdates)
                ' Any value that is not a Boolean, including Nothing, counts as False.
                If TypeOf PropertyValue Is Boolean Then
                    Return DirectCast(PropertyValue, Boolean)
                Else
                    Return False
                End If
            End Get
        End Property
#End Region

        ''' Sends a message object to BL.
        Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage
        Private Sub OnSendMessage(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            ' Sender is passed through, so listeners see the Plugin for plugin traffic and the
            ' Module for module traffic.
            RaiseEvent SendMessage(Sender, e)
        End Sub

        ''' Sends a packet to BL.
        Public Event SendPacket As SendPacketEventHandler Implements IPacketHandler.SendPacket
        Private Sub OnSendPacket(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            RaiseEvent SendPacket(Sender, e)
        End Sub

        ''' Forwards this call to the proxy object.
        Public Function GetProperty(ByVal [Property] As PluginLib.Modules.PluginProperty) As Object Implements IPlugin.GetProperty
            Return _Proxy.GetProperty([Property])
        End Function

        ''' Sends a message to the plugin.
        ''' <param name="Message">The Message to send.</param>
        Public Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
            ' The plugin sees the LoadedMessage before the internal option below exists.
            _Proxy.HandleMessage(Message)

            '-- Options Initialization --
            'On-load: Initialize internal options for plugin if provided with options set.
            If _Options IsNot Nothing AndAlso TypeOf Message Is LoadedMessage Then
                ' Runs after every LoadedMessage while options are set: creates the option if
                ' missing and initializes it as a Boolean defaulting to False in the reserved
                ' category.
                With _Options.GetOrCreateOption(AllowOnNetworkOptionName)
                    .Initialize(New OptionInitializer(GetType(Boolean), False, AllowOnNetworkOptionDescription, OptionCategory, BlackLightning.GlobalOptionValueIndex, BlackLightning.UserOptionValueIndex, BlackLightning.CharacterOptionValueIndex))
                End With
            End If
        End Sub

        ''' Sends a packet to the plugin.
        ''' <param name="Packet">The packet object.  This value can be changed by the plugin.</param>
        Public Sub HandlePacket(ByRef Packet As BLPacket) Implements IPacketHandler.HandlePacket
            _Proxy.HandlePacket(Packet)
        End Sub

        ''' Returns the loaded module with the given name.
        ''' <param name="ModuleName">The name of the module to search for.</param>
        ''' <returns>The loaded Module object, or null if no module of the specified name is loaded.</returns>
        Public Function GetModuleByName(ByVal ModuleName As String) As [Module]
            Try
                ' A missing name returns Nothing instead of throwing.
                Return _Modules.Item(ModuleName)
            Catch ex As KeyNotFoundException
                Return Nothing
            End Try
        End Function

        ''' Loads the given module in the proxy object and sends it the given LoadMessage.  Forwards Message and Packet events sent by the module object.
        Public Sub LoadModule(ByVal Name As String, ByVal LoadMessage As LoadedMessage)
            If Me._Modules.ContainsKey(Name) Then
                Throw New LoadException("The module '" & Name & "' is already loaded from plugin: " & Me.Name)
            End If

            Dim LoadedModule As [Module]
            Try
                ' Any failure, including a module constructor exception, surfaces as LoadException
                ' and nothing is registered.
                LoadedModule = New [Module](Me, Me._Proxy.LoadModule(Name))
            Catch ex As Exception
                Throw New LoadException("Unable to load module '" & Name & "' from plugin: " & Me.Name, ex)
            End Try

            AddHandler LoadedModule.SendMessage, AddressOf MessageReceived_Module
            AddHandler LoadedModule.SendPacket, AddressOf PacketReceived_Module
            ' Handlers and the dictionary entry are in place before the load message, so output
            ' during load is forwarded. LoadMessage must not be Nothing.
            Me._Modules.Add(LoadedModule.Name, LoadedModule)

            'Set up data folder and send Load event
            LoadMessage.DataFolder = _Folder
            LoadedModule.HandleMessage(LoadMessage)
        End Sub

        ''' Sends an UnloadedMessage, removes the Module's event handlers, and unloads the module from the proxy object.
        ''' <param name="Name">The name of the module to unload.</param>
        Public Sub UnloadModule(ByVal Name As String)
            Dim M As [Module] = Nothing

            Try
                M = Me._Modules.Item(Name)
            Catch ex As KeyNotFoundException
                ' An unknown name raises LoadException and nothing is sent.
                Throw New LoadException("No module named '" & Name & "' currently loaded in plugin: " & Me._Name, ex)
            End Try

            ' Sent while the handlers are still attached, so anything the module sends in reply is
            ' still forwarded.
            M.HandleMessage(New UnloadedMessage())
            Me._Modules.Remove(M.Name) 'This will allow a module to remove and re-add itself during UnloadedMessage processing, though I don't know why it would
            RemoveHandler M.SendMessage, AddressOf Me.MessageReceived_Module
            RemoveHandler M.SendPacket, AddressOf Me.PacketReceived_Module
            M.Unload()
        End Sub

        ''' Unloads all modules currently loaded by the plugin.  Sends the UnloadedMessage to the plugin and wraps up the proxy object so that it can also be unloaded.
        '''<param name="MessageHandler">The target of a SendMessage handler to detach.</param>
        '''<param name="PacketHandler">The target of a SendPacket handler to detach.</param>
        Public Sub Unload(ByVal MessageHandler As SendMessageEventHandler, ByVal PacketHandler As SendPacketEventHandler)
            'Unload modules
            For Each ModuleName As String In Me.LoadedModules
                ' Iterates a copy of the names because UnloadModule removes from _Modules;
                ' enumerating the dictionary keys directly would throw InvalidOperationException.
                Me.UnloadModule(ModuleName)
            Next

            'Send UnloadedMessage
            HandleMessage(New UnloadedMessage())

            'Unhook MessageHandler and PacketHandler from SendMessage and SendPacket
            If MessageHandler IsNot Nothing Then
                ' Removes the caller's own handlers; Nothing skips that event.
                RemoveHandler SendMessage, MessageHandler
            End If
            If PacketHandler IsNot Nothing Then
                RemoveHandler SendPacket, PacketHandler
            End If

            'Unhook from proxy object
            RemoveHandler _Proxy.SendMessage, AddressOf MessageReceived_Plugin
            RemoveHandler _Proxy.SendPacket, AddressOf PacketReceived_Plugin

            'Unhook from options and release reference
            RemoveHandler Me._Options.OptionValueChanged, AddressOf OptionValueChanged
            Me._Options.UninitiazeAll(False) 'Hopefully 'False' is a safe-bet?  I assume that we dont want to remove the file when we unload.  (??)
            ' After this, Options returns Nothing and HandleMessage skips the internal option
            ' step.
            Me._Options = Nothing

            'Unwrap proxy object and release reference
            _Proxy.Unload()
            ' The domain is unloaded last, after every reference into it is released.
            _Proxy = Nothing

            'Unload assembly
            AppDomain.Unload(_Domain)
            _Domain = Nothing
        End Sub

        ''' Forwards this call to the proxy object, which returns the names of the modules declared by the plugin assembly.
        ''' <returns>A list of names of the modules the plugin potentially provides.</returns>
        Public Function ScanForModules() As String()
            Return _Proxy.ScanForModules()
        End Function

        ''' Forwards this call to the proxy object, which confirms that the module named is exposed by name and implements IModule, implements a default constructor, and is of the correct type.
        ''' <param name="Name">The name of the module to validate.</param>
        Public Sub ValidateModule(ByVal Name As String)
            _Proxy.ValidateModule(Name)
        End Sub

        ''' Returns Nothing so that the remoted object never expires.
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' Creates a specific policy for the AppDomain.
        Private Function CreateAppDomain() As AppDomain
            'Create Evidence
            Dim Evidence As New Evidence(AppDomain.CurrentDomain.Evidence)
            Evidence.AddHost(New ApplicationDirectory(BlackLightning.ApplicationPath))

            'Create AppDomain
            Dim Domain As AppDomain = AppDomain.CreateDomain(_Name, Evidence)

            'Create and apply permissions
            Dim Permissions As New PermissionSet(BlackLightning.DefaultPermissions)
            ' Beyond the default set, file access is granted only to this plugin's data folder.
            Permissions.AddPermission(New FileIOPermission(FileIOPermissionAccess.AllAccess, _Folder))

            Dim AllowNetworking As Boolean = False
            Dim NetworkingOption As TelroVik.Configuration.Option = Me._Options.GetOption(AllowOnNetworkOptionName)
            ' Only a String equal to True.ToString() enables networking; a missing option,
            ' Nothing, or a boxed Boolean leaves it off, since TryCast then yields Nothing.
            If NetworkingOption IsNot Nothing AndAlso TryCast(NetworkingOption.Value, String) = True.ToString() Then
                AllowNetworking = True
            End If
            If AllowNetworking Then
                Permissions.AddPermission(New Net.DnsPermission(PermissionState.Unrestricted))
                ' Outbound connections only, over any transport to any IPv4 address; -1 is
                ' SocketPermission.AllPorts. No Accept right is granted, so the plugin cannot
                ' listen.
                Permissions.AddPermission(New Net.SocketPermission(Net.NetworkAccess.Connect, Net.TransportType.All, "*.*.*.*", -1))
            End If
            ' The policy is set on the domain before any plugin code is loaded into it.
            Domain.SetAppDomainPolicy(BlackLightning.CreateSecurityPolicy(Permissions))

            Return Domain
        End Function

#Region "Proxy Events"
        Private Sub MessageReceived_Plugin(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            ' Option messages are handled here and never reach the host; all other messages are
            ' forwarded with this Plugin as sender.
            If TypeOf e.Message Is RegisterOptionMessage Then
                MessageReceived_Plugin_RegisterOption(TryCast(e.Message, RegisterOptionMessage))
            ElseIf TypeOf e.Message Is UnregisterOptionMessage Then
                MessageReceived_Plugin_UnregisterOption(TryCast(e.Message, UnregisterOptionMessage))
            ElseIf TypeOf e.Message Is ChangeOptionValueMessage Then
                MessageReceived_Plugin_ChangeOptionValue(TryCast(e.Message, ChangeOptionValueMessage))
            Else
                OnSendMessage(Me, e)
            End If
        End Sub

        Private Sub MessageReceived_Plugin_RegisterOption(ByVal Message As RegisterOptionMessage)
            ' An option of the reserved category is refused, whether named by the message's
            ' category or already registered under the name.
            If Message.Category = OptionCategory OrElse (_Options.HasOption(Message.Name) AndAlso _Options.GetOption(Message.Name).Category = OptionCategory) Then
                ' Errors go back to the plugin as an ErrorMessage instead of being thrown across
                ' the domain boundary.
                Me.HandleMessage(New ErrorMessage(Message, New InvalidOperationException("The category '" & OptionCategory & "' is reserved for internal use.")))
            Else
                With _Options.GetOrCreateOption(Message.Name)
                    .Initialize(Message.GetInitializer(New Integer() {BlackLightning.GlobalOptionValueIndex, BlackLightning.UserOptionValueIndex, BlackLightning.CharacterOptionValueIndex}))
                End With
            End If
        End Sub

        Private Sub MessageReceived_Plugin_UnregisterOption(ByVal Message As UnregisterOptionMessage)
            If Not _Options.HasOption(Message.Name) Then
                Me.HandleMessage(New ErrorMessage(Message, New ArgumentException("There is no registered option with the given name.")))
            ElseIf _Options.GetOption(Message.Name).Category = OptionCategory Then
                Me.HandleMessage(New ErrorMessage(Message, New InvalidOperationException("Options in the category '" & OptionCategory & "' are reserved for internal use.")))
            Else
                _Options.RemoveOption(Message.Name)
            End If
        End Sub

        Private Sub MessageReceived_Plugin_ChangeOptionValue(ByVal Message As ChangeOptionValueMessage)
            If Not _Options.HasOption(Message.Name) Then
                Me.HandleMessage(New ErrorMessage(Message, New ArgumentException("There is no registered option with the given name.")))
            Else
                Try
                    Dim o As TelroVik.Configuration.Option = _Options.GetOption(Message.Name)
                    ' Checked on the stored option, so naming a reserved option directly still
                    ' cannot change its value.
                    If o.Category = OptionCategory Then
                        Throw New InvalidOperationException("Options in the category '" & OptionCategory & "' are reserved for internal use.")
                    End If

                    o.Value = Message.Value
                    o.ApplyNewValue()
                Catch ex As Exception
                    ' Covers the reserved-category check and any failure setting or applying the
                    ' value.
                    Me.HandleMessage(New ErrorMessage(Message, ex))
                End Try
            End If
        End Sub


        Private Sub PacketReceived_Plugin(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            OnSendPacket(Me, e)
        End Sub

        Private Sub MessageReceived_Module(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            OnSendMessage(Sender, e)
        End Sub

        Private Sub PacketReceived_Module(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            OnSendPacket(Sender, e)
        End Sub
#End Region

        Private Sub OptionValueChanged(ByVal Sender As Object, ByVal e As TelroVik.Configuration.OptionValueChangedEventArgs)
            Dim ChangedOption As TelroVik.Configuration.Option = TryCast(Sender, TelroVik.Configuration.Option)
            ' Changes at any index other than LowestValueIndex are ignored.
            If e.ValueIndex <> ChangedOption.LowestValueIndex Then Exit Sub

            If ChangedOption.Category = OptionCategory Then
                ' Internal options reach the plugin only if it opts in through
                ' ReceiveInternalOptionUpdates, which asks the plugin on every change.
                If Not Me.ReceiveInternalOptionUpdates Then
                    Exit Sub
                End If
            End If

            Me.HandleMessage(New OptionValueChangedMessage(ChangedOption.Name, e.OldValue, e.NewValue))
        End Sub
    End Class

End Namespace
