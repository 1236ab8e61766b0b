Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules
Imports System.Reflection
Imports System.Reflection.Emit

Namespace BlackLightning


    ''' Loads a plugin and provides a way to access it's module types.
    '''<remarks>This class resides in the application's assembly rather than the plugin asembly, in order to ensure that it can always be instantiated regardless of the skeleton the plugin employs.</remarks>
    Friend Class PluginProxy
        Inherits MarshalByRefObject
        Implements IPlugin
        Implements IPacketHandler
        Implements IMessageHandler

        Private _Assembly As Assembly

        ''' <summary>
        ''' Nothing when the assembly has no BLPluginAttribute; the forwarding members then do
        ''' nothing or return Nothing, while modules stay loadable.
        ''' </summary>
        Private _Plugin As IPlugin
        Private _ModuleTypes As Dictionary(Of String, Type)
        Private _BLVersion As Version

        ''' <summary>
        ''' CreateInstanceAndUnwrap needs this public parameterless constructor; all setup happens
        ''' in Initialize.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' Loads the given assembly and caches information needed to perform operations on it.
        Public Sub Initialize(ByVal AssemblyName As String)
            'Load the assembly into the AppDomain
            _Assembly = Reflection.Assembly.LoadFrom(AssemblyName)

            'Get the BLVersion
            Dim BLVersionAttributes As Object() = _Assembly.GetCustomAttributes(GetType(BLVersionAttribute), True)
            ' Exactly one BLVersionAttribute is required; none or several both fail the load. A
            ' malformed version string makes the Version constructor throw.
            If BLVersionAttributes.Length <> 1 Then
                Throw New LoadException("The assembly '" & AssemblyName & "' is not tagged with a BLVersion attribute.")
            End If
            _BLVersion = New Version(TryCast(BLVersionAttributes(0), BLVersionAttribute).Version)

            'Load the module Types from the assembly attributes
            _ModuleTypes = New Dictionary(Of String, Type)
            Dim ModuleAttributes As Object() = _Assembly.GetCustomAttributes(GetType(BLModuleAttribute), True)
            For Each ModuleAttribute As BLModuleAttribute In ModuleAttributes
                'Get name from ModuleName attribute, if it exists, otherwise get name form class name
                Dim ModuleName As String = ModuleAttribute.Type.Name
                Dim ModuleNameAttributes As Object() = ModuleAttribute.Type.GetCustomAttributes(GetType(ModuleNameAttribute), True)
                If ModuleNameAttributes.Length <> 0 Then
                    ModuleName = DirectCast(ModuleNameAttributes(0), ModuleNameAttribute).Name
                End If

                ' Two modules resolving to the same name make Add throw ArgumentException, which
                ' aborts Initialize.
                _ModuleTypes.Add(ModuleName, ModuleAttribute.Type)
            Next

            'Load the plugin object
            _Plugin = LoadPlugin()
            If _Plugin IsNot Nothing Then
                'Wire up message and packet receivers
                AddHandler _Plugin.SendMessage, AddressOf MessageReceived
                AddHandler _Plugin.SendPacket, AddressOf PacketReceived
            End If
        End Sub

#Region "Properties"

        Public ReadOnly Property Version As Version
            Get
                ' Comes from the assembly's own version, independent of BLVersion.
                Return _Assembly.GetName().Version
            End Get
        End Property

        Public ReadOnly Property Author As String
            Get
                Dim AuthorNames() As Object = _Assembly.GetCustomAttributes(GetType(AuthorAttribute), True)
                ' Nothing when the attribute is absent; only the first attribute is used.
                If AuthorNames.Length = 0 Then
                    Return Nothing
                Else
                    Return DirectCast(AuthorNames(0), AuthorAttribute).Name
                End If
            End Get
        End Property

        Public ReadOnly Property WebSite As String
            Get
                Dim WebSites() As Object = _Assembly.GetCustomAttributes(GetType(WebSiteAttribute), True)
                If WebSites.Length = 0 Then
                    Return Nothing
                Else
                    Return DirectCast(WebSites(0), WebSiteAttribute).URL
                End If
            End Get
        End Property

        Public ReadOnly Property BLVersion As Version
            Get
                Return Me._BLVersion
            End Get
        End Property
#End Region

#Region "Events"
        ''' Sends a message object to BL.
        Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage
        Private Sub OnSendMessage(ByVal e As SendMessageEventArgs)
            RaiseEvent SendMessage(Me, e)
        End Sub

        ''' Sends a packet to BL.
        Public Event SendPacket As SendPacketEventHandler Implements IPacketHandler.SendPacket
        Private Sub OnSendPacket(ByVal e As SendPacketEventArgs)
            RaiseEvent SendPacket(Me, e)
        End Sub
#End Region

        ''' Forwards this call to the wrapped plugin and protects against exceptions thrown by the wrapped plugin from interfering with program flow.  If the wrapped plugin throws an exception, it is re-formatted as a packet and broadcast.
        Public Function GetProperty(ByVal [Property] As PluginLib.Modules.PluginProperty) As Object Implements IPlugin.GetProperty
            ' With no plugin object, property reads return Nothing, the same as when the plugin
            ' throws.
            If _Plugin Is Nothing Then Return Nothing
            Try
                Return _Plugin.GetProperty([Property])
            Catch ex As Exception
                ' Exceptions are caught inside the plugin domain and sent on as an
                ' ExceptionPacket, so they never propagate to the host caller.
                OnSendPacket(New SendPacketEventArgs(New Modules.Packets.ExceptionPacket(ex)))
                Return Nothing
            End Try
        End Function

        ''' Forwards this call to the wrapped plugin and protects against exceptions thrown by the wrapped plugin from interfering with program flow.  If the wrapped plugin throws an exception, it is re-formatted as a packet and broadcast.
        Public Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
            If _Plugin Is Nothing Then Exit Sub
            Try
                _Plugin.HandleMessage(Message)
            Catch ex As Exception
                OnSendPacket(New SendPacketEventArgs(New Modules.Packets.ExceptionPacket(ex)))
            End Try
        End Sub

        ''' Forwards this call to the wrapped plugin and protects against exceptions thrown by the wrapped plugin from interfering with program flow.  If the wrapped plugin throws an exception, it is re-formatted as a packet and broadcast.
        Public Sub HandlePacket(ByRef Packet As BLPacket) Implements IPacketHandler.HandlePacket
            If _Plugin Is Nothing Then Exit Sub
            Try
                _Plugin.HandlePacket(Packet)
            Catch ex As Exception
                OnSendPacket(New SendPacketEventArgs(New Modules.Packets.ExceptionPacket(ex)))
            End Try
        End Sub

        ''' Loads a module and wraps it in a ModuleProxy object, which prevents any exceptions from interfering with program flow.  If a module throws an exception, the ModuleProxy object catches it and re-formats it as a packet and broadcasts it.
        '''<param name="Name">The name of the module type to load.</param>
        Public Function LoadModule(ByVal Name As String) As ModuleProxy
            Dim ModuleType As Type = Nothing
            Try
                ' Validation runs first so a missing interface or constructor fails with its own
                ' message rather than at Invoke.
                ValidateModule(Name)
                ModuleType = _ModuleTypes.Item(Name)
                Dim ModuleObject As Object = ModuleType.GetConstructor(New Type() {}).Invoke(New Object() {})
                If Not TypeOf ModuleObject Is IModule Then
                    Throw New LoadException("Constructing an instance of type '" & ModuleType.Name & "' resulted in a type which is not derived from IModule.")
                End If

                ' The wrapper is created in this domain, next to the module, so module exceptions
                ' are caught before crossing to the host.
                Return New ModuleProxy(TryCast(ModuleObject, IModule))
            Catch ex As LoadException
                ' LoadExceptions from validation keep their message; exception types not listed
                ' here propagate unwrapped.
                Throw
            Catch ex As KeyNotFoundException
                Throw New LoadException("No module named '" & Name & "' exists in this plugin.", ex)
            Catch ex As TargetInvocationException
                ' Invoke wraps whatever the module constructor threw; it stays reachable as the
                ' inner exception.
                Throw New LoadException("The module '" & Name & "' threw an exception during construction.", ex)
            End Try
        End Function

        ''' Unhooks message and packet handlers from the wrapped plugin and releases references to the plugin.
        Public Sub Unload()
            If _Plugin IsNot Nothing Then
                RemoveHandler _Plugin.SendMessage, AddressOf MessageReceived
                RemoveHandler _Plugin.SendPacket, AddressOf PacketReceived
            End If
            ' After Unload, ScanForModules and LoadModule can no longer be used; the assembly
            ' itself stays loaded until its domain is unloaded.
            _Assembly = Nothing

            'Nullify reference
            _Plugin = Nothing
            If Me._ModuleTypes IsNot Nothing Then
                _ModuleTypes.Clear()
                _ModuleTypes = Nothing
            End If
        End Sub

        ''' Returns the names of the module types declared by the plugin assembly.
        Public Function ScanForModules() As String()
            ' No modules gives upper bound -1, an empty array.
            Dim Modules() As String = New String(_ModuleTypes.Keys.Count - 1) {}
            _ModuleTypes.Keys.CopyTo(Modules, 0)
            Return Modules
        End Function

        ''' Confirms that a module implements IModule, implements a default constructor, and is of the correct type.
        '''<param name="Name">The name of the module to validate.</param>
        Public Sub ValidateModule(ByVal Name As String)
            Dim T As Type
            Try
                T = _ModuleTypes.Item(Name)
            Catch ex As KeyNotFoundException
                Throw New LoadException("No module named '" & Name & "' exists in this plugin.", ex)
            End Try

            'Ensure that the type implements the IModule interface
            Dim Interfaces() As Type = T.FindInterfaces(System.Reflection.Module.FilterTypeName, GetType(IModule).Name)
            ' FilterTypeName matches by simple name, so any interface named IModule counts
            ' whatever its namespace; more than one match is rejected.
            If Interfaces.Length < 1 Then
                Throw New LoadException("The type '" & T.Name & "' does not implement the IModule interface.")
            End If
            If Interfaces.Length > 1 Then
                Throw New LoadException("The type '" & T.Name & "' appears to implement the IModule interface more than once.")
            End If

            ' GetConstructor with an empty Type array finds only a public instance parameterless
            ' constructor; Nothing means there is none.
            Dim Constructor As ConstructorInfo = T.GetConstructor(New Type() {})
            'Ensure there is a default constructor
            If (Constructor Is Nothing OrElse Constructor.IsAbstract OrElse Not Constructor.IsPublic) OrElse Constructor.IsStatic Then
                Throw New LoadException("The type '" & T.Name & "' does not support a default constructor.")
            End If
        End Sub

        ''' Returns Nothing so that the remoted object never expires.
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' Locates a type with the correct attribute and which implements the IPlugin interface, and constructs an instance of that type.
        Private Function LoadPlugin() As IPlugin
            ' A missing BLPluginAttribute is not an error; the plugin then runs without a plugin
            ' object.
            Dim T As Type = ScanForPlugin()
            If T Is Nothing Then
                Return Nothing
            End If

            ValidatePlugin(T)

            Try
                ' Constructor exceptions arrive wrapped in TargetInvocationException and are
                ' re-thrown as LoadException.
                Dim P As Object = T.GetConstructor(New Type() {}).Invoke(New Object() {})
                If (Not TypeOf P Is IPlugin) Then
                    Throw New LoadException("Constructing an instance of type '" & T.Name & "' resulted in a type which is not derived from IPlugin")
                End If
                Return TryCast(P, IPlugin)
            Catch ex As TargetInvocationException
                Throw New LoadException("The plugin threw an exception during construction.", ex)
            End Try
        End Function

        ''' Locates the type named by the plugin attribute of the assembly.
        Private Function ScanForPlugin() As Type
            Dim PluginAttributes As Object() = _Assembly.GetCustomAttributes(GetType(BLPluginAttribute), True)
            If PluginAttributes.Length = 0 Then
                Return Nothing
            Else
                ' Only the first BLPluginAttribute is used.
                Return DirectCast(PluginAttributes(0), BLPluginAttribute).Type
            End If
        End Function

        ''' Ensures that a given type implements the BL IPlugin interface and implements a default constructor.
        Private Sub ValidatePlugin(ByVal T As Type)
            ' Same rule as ValidateModule: matched by simple name, exactly one match required.
            Dim Interfaces() As Type = T.FindInterfaces(System.Reflection.Module.FilterTypeName, GetType(IPlugin).Name)
            If Interfaces.Length < 1 Then
                Throw New LoadException("The type '" & T.Name & "' does not implement the IPlugin interface.")
            End If
            If Interfaces.Length > 1 Then
                Throw New LoadException("The type '" & T.Name & "' appears to implement the IPlugin interface more than once.")
            End If

            Dim Constructor As ConstructorInfo = T.GetConstructor(New Type() {})
            'Ensure there is a default constructor
            If Constructor Is Nothing OrElse Constructor.IsAbstract OrElse Not Constructor.IsPublic OrElse Constructor.IsStatic Then
                Throw New LoadException("The type '" & T.Name & "' does not support a default constructor.")
            End If
        End Sub

#Region "Proxy Events"
        Private Sub MessageReceived(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            OnSendMessage(e)
        End Sub


        Private Sub PacketReceived(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            OnSendPacket(e)
        End Sub
#End Region
    End Class

End Namespace
