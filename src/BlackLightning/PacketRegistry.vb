Imports BlackLightning.PluginLib.Modules

Namespace BlackLightning
    ''' Tracks a collection of packet registrations, each consisting of the target IPacketHandler object, a packet filter which may be used by the target object, a priority, and whether to run the packet handler on a dedicated thread or not.
    Friend Class PacketRegistry

        ''' <summary>
        ''' Holds the target of Unregister(Object) only while RemoveAll runs, because the Predicate
        ''' given to RemoveAll receives just the registration. Being Shared, it is common to every
        ''' registry instance.
        ''' </summary>
        Private Shared _RemoveObject As IPacketHandler

        Private _Registrations As List(Of PacketRegistration)

        Private Shared Function MatchesStaticObject(ByVal Registration As PacketRegistration) As Boolean
            Return Registration.Object Is _RemoveObject
        End Function

        ''' Creates an empty packet registry.
        Public Sub New()
            _Registrations = New List(Of PacketRegistration)
        End Sub

        ''' Registers an object as a packet handler.
        ''' <param name="Object">The object to be called to handle a packet.</param>
        ''' <param name="Filter">The filter to apply to packets, which can be used by the packet registry to reject packets which the handler is not interested in, and can be used by the handler to further filter packets before acting on them.</param>
        ''' <param name="Priority">The priority of the object.</param>
        ''' <param name="NewThread">Whether or not to use a new thread to call the object, rather than calling it on the thread that sends the packet.</param>
        Public Sub Register(ByVal [Object] As IPacketHandler, ByVal Filter As BLPacketFilter, ByVal Priority As Priority, ByVal NewThread As Boolean)
            ' Duplicates are not checked, so the same object and filter may be registered twice
            ' and then appear twice in query results.
            _Registrations.Add(New PacketRegistration([Object], Filter, Priority, NewThread))
        End Sub

        ''' Unregisters an object as a packet handler.
        ''' <param name="Object">The object whose registration is to be removed.</param>
        ''' <param name="Filter">The filter object of the registration to be removed.</param>
        Public Sub Unregister(ByVal [Object] As IPacketHandler, ByVal Filter As BLPacketFilter)
            Dim Index As Integer = -1
            For I As Integer = 0 To _Registrations.Count - 1
                ' Both object and filter are compared by reference, and only the first match is
                ' removed, so a pair registered twice needs two calls. No match is silently
                ' ignored.
                If _Registrations.Item(I).Object Is [Object] AndAlso _
                   _Registrations.Item(I).Filter Is Filter Then
                    Index = I
                    Exit For
                End If
            Next

            If Index >= 0 Then
                _Registrations.RemoveAt(Index)
            End If
        End Sub

        ''' Removes all registrations for the specified object.
        ''' <param name="Object">The object who's registrations will be removed.</param>
        Public Sub Unregister(ByVal [Object] As IPacketHandler)
            _RemoveObject = [Object]
            _Registrations.RemoveAll(AddressOf MatchesStaticObject)
            _RemoveObject = Nothing
        End Sub

        ''' Begins a query for the registrations which match a packet based on the packet registration's filter.
        ''' Successive calls to the returned RegistrationQuery's GetNext method may be made until no more registrations are searched.  This provides a simple method of continuously filtering registrations, so that each registration call back does not need to apply its filter.
        ''' <returns>A RegistrationQuery object which provides a method of obtaining Registration objects.</returns>
        Public Function Query(ByVal Packet As BLPacket) As RegistrationQuery
            Dim StaticRegistrations As New List(Of PacketRegistration)
            For Each Registration As PacketRegistration In _Registrations
                ' StaticMatch runs once per query against the packet as first sent; DynamicMatch
                ' is deferred to GetNext.
                If Registration.Filter.StaticMatch(Packet) Then
                    StaticRegistrations.Add(Registration)
                End If
            Next

            ' The query gets its own list, so later Register or Unregister calls do not disturb a
            ' query in progress.
            Return New RegistrationQuery(StaticRegistrations)
        End Function

    End Class

    ''' Provides a method of obtaining packet registrations which are applicable and enabled.
    Friend Class RegistrationQuery

        Private _Registrations As List(Of PacketRegistration)
        ''' <summary>
        ''' A mutable struct enumerator; it must stay a non-ReadOnly field, or each MoveNext would
        ''' act on a copy and never advance.
        ''' </summary>
        Private _Enumerator As List(Of PacketRegistration).Enumerator

        Public Sub New(ByVal Registrations As List(Of PacketRegistration))
            _Registrations = Registrations
            ' Sorts the given list in place by ascending Priority value. List.Sort is not stable,
            ' so registrations of equal priority come in no guaranteed order.
            _Registrations.Sort()
            _Enumerator = _Registrations.GetEnumerator()
        End Sub

        ''' Filters a packet according to the given registrations.  Any which are applicable and enabled by the modules are returned.
        ''' <param name="Packet">A BLPacket object to filter the current registration.</param>
        ''' <returns>A PacketRegistration object to be called by BL, or null, indicating that there are no more registrations.</returns>
        Public Function GetNext(ByVal Packet As BLPacket) As PacketRegistration
            Do While _Enumerator.MoveNext()
                ' Filters against the packet passed in this call, so a handler that replaced the
                ' packet changes what later registrations match. Once the end is reached, every
                ' further call returns Nothing.
                If _Enumerator.Current.Filter.DynamicMatch(Packet) Then
                    Return _Enumerator.Current
                End If
            Loop
            Return Nothing
        End Function

    End Class

    ''' A four-element tuple consisting of a target IPacketHandler object, the BLPacketFilter used to filter packets before calling the object, the priority describing when the object should be called in the calling sequence, and whether to call it on a new thread.
    Friend Class PacketRegistration
        Implements IComparable

        Private _Object As IPacketHandler
        Private _Filter As BLPacketFilter
        Private _Priority As Priority
        Private _NewThread As Boolean

        Public Sub New(ByVal [Object] As IPacketHandler, ByVal Filter As BLPacketFilter, ByVal Priority As Priority, ByVal NewThread As Boolean)
            _Object = [Object]
            _Filter = Filter
            _Priority = Priority
            _NewThread = NewThread
        End Sub

        Public ReadOnly Property [Object] As IPacketHandler
            Get
                Return _Object
            End Get
        End Property

        Public ReadOnly Property Filter As BLPacketFilter
            Get
                Return _Filter
            End Get
        End Property

        Public ReadOnly Property Priority As Priority
            Get
                Return _Priority
            End Get
        End Property

        Public ReadOnly Property NewThread As Boolean
            Get
                Return _NewThread
            End Get
        End Property

        Public Function CompareTo(ByVal Obj As Object) As Integer Implements IComparable.CompareTo
            Dim Target As PacketRegistration = TryCast(Obj, PacketRegistration)
            If Target Is Nothing Then
                Throw New ArgumentException("Cannot compare a PacketRegistration to a '" & Obj.ToString() & "'.")
            End If

            ' Lower numeric priority sorts first: a registration with priority value 1 is returned
            ' before one with 5.
            Return CInt(Priority).CompareTo(CInt(Target.Priority))
        End Function
    End Class

End Namespace
