Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules

Namespace BlackLightning

    ''' Wraps an IModule object and provides functionality which allows the object to be safely marshaled across application domains and to allow exceptions thrown within the wrapped object to be handled properly.
    Friend Class ModuleProxy
        Inherits MarshalByRefObject
        Implements IModule
        Implements IPacketHandler
        Implements IMessageHandler

        ''' <summary>
        ''' Lives in the plugin's domain next to the module, so exceptions the module throws are
        ''' caught here before they cross to the host.
        ''' </summary>
        Private _Module As IModule

        Public Sub New(ByVal [Module] As IModule)
            _Module = [Module]

            ' The module's events are re-raised with this proxy as sender; Unload must remove
            ' these same two handlers.
            AddHandler _Module.SendMessage, AddressOf MessageReceived
            AddHandler _Module.SendPacket, AddressOf PacketReceived
        End Sub

#Region "IModule"

        Public ReadOnly Property Name As String
            Get
                ' The name comes from the first ModuleNameAttribute, inherited ones included, and
                ' falls back to the bare type name when there is none.
                With Me._Module.GetType()
                    Dim Atts As Object() = .GetCustomAttributes(GetType(ModuleNameAttribute), True)
                    If Atts.Length = 0 Then
                        Return .Name
                    Else
                        Return DirectCast(Atts(0), ModuleNameAttribute).Name
                    End If
                End With
            End Get
        End Property

        Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage
        Private Sub OnSendMessage(ByVal e As SendMessageEventArgs)
            RaiseEvent SendMessage(Me, e)
        End Sub

        Public Event SendPacket As SendPacketEventHandler Implements IPacketHandler.SendPacket
        Private Sub OnSendPacket(ByVal e As SendPacketEventArgs)
            RaiseEvent SendPacket(Me, e)
        End Sub

        ''' Forwards this call to the wrapped module and protects against exceptions thrown by the wrapped module from interfering with program flow.  If the wrapped module throws an exception, it is re-formatted as a packet and broadcast.
        Public Function GetProperty(ByVal [Property] As ModuleProperty) As Object Implements IModule.GetProperty
            Try
                Return _Module.GetProperty([Property])
            Catch ex As Exception
                ' The exception reaches only listeners of SendPacket; the caller just gets
                ' Nothing.
                OnSendPacket(New SendPacketEventArgs(New Modules.Packets.ExceptionPacket(ex)))
                Return Nothing
            End Try
        End Function

        ''' Forwards this call to the wrapped module and protects against exceptions thrown by the wrapped module from interfering with program flow.  If the wrapped module throws an exception, it is re-formatted as a packet and broadcast.
        Public Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
            Try
                _Module.HandleMessage(Message)
            Catch ex As Exception
                OnSendPacket(New SendPacketEventArgs(New Modules.Packets.ExceptionPacket(ex)))
            End Try
        End Sub

        ''' Forwards this call to the wrapped module and protects against exceptions thrown by the wrapped module from interfering with program flow.  If the wrapped module throws an exception, it is re-formatted as a packet and broadcast.
        Public Sub HandlePacket(ByRef Packet As BLPacket) Implements IPacketHandler.HandlePacket
            Try
                ' Packet is ByRef, so a module that replaces it hands the new packet back to the
                ' caller; on an exception the caller keeps whatever the module had assigned before
                ' throwing.
                _Module.HandlePacket(Packet)
            Catch ex As Exception
                OnSendPacket(New SendPacketEventArgs(New Modules.Packets.ExceptionPacket(ex)))
            End Try
        End Sub

#End Region

        ''' Unloads this object from BL by detaching event handlers.
        Public Sub Unload()
            RemoveHandler _Module.SendMessage, AddressOf MessageReceived
            RemoveHandler _Module.SendPacket, AddressOf PacketReceived
        End Sub

        ''' Returns Nothing so that the remoted object never expires.
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Private Sub MessageReceived(ByVal Sender As Object, ByVal e As SendMessageEventArgs)
            OnSendMessage(e)
        End Sub

        Private Sub PacketReceived(ByVal Sender As Object, ByVal e As SendPacketEventArgs)
            OnSendPacket(e)
        End Sub

    End Class

End Namespace
