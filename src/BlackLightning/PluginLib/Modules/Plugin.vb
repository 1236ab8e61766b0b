Namespace BlackLightning.PluginLib.Modules

#Region "Plugin Class"

    ''' <summary>
    ''' Used to specify that an assembly contains a Black Lightning plugin and what the type of the plugin is.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=False)> _
    Public Class BLPluginAttribute
        Inherits Attribute

        ''' <summary>
        ''' Set from the constructor or the Type property. The attribute is assembly-level and
        ''' single-use, so one assembly names at most one plugin type here.
        ''' </summary>
        Private _Type As Type

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.BLPluginAttribute.
        ''' </summary>
        ''' <param name="Type">The type of the plugin.</param>
        Public Sub New(ByVal Type As Type)
            ' The type is stored as given, with no check that it derives from Plugin.
            _Type = Type
        End Sub

        ''' <summary>
        ''' Gets or sets the type of the plugin.
        ''' </summary>
        Public Property Type() As Type
            Get
                Return _Type
            End Get
            Set(ByVal Value As Type)
                _Type = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Can be subclassed in a class library to create a new Black Lightning plugin.
    ''' </summary>
    Public MustInherit Class Plugin
        Inherits PacketHandler
        Implements IPlugin

#Region "IPlugin Implementation"

        ''' <summary>
        ''' Returns the value of the specified plugin property.
        ''' </summary>
        ''' <param name="Property">The property for which to return the value.</param>
        Public MustOverride Function GetProperty(ByVal [Property] As PluginProperty) As Object Implements IPlugin.GetProperty

#End Region

    End Class

#End Region

#Region "Packet Handling Management Classes"

    ''' <summary>
    ''' Represents a message for registering or unregistering a packet. Should be subclassed.
    ''' </summary>
    <Serializable()> _
    Public Class PacketRegistrationMessage
        Inherits Message

        ''' <summary>
        ''' Set once in the constructor and exposed read-only, so a registration message always
        ''' carries the filter it was built with. The message is marked Serializable, so this filter
        ''' is serialized along with it.
        ''' </summary>
        Private _Filter As BLPacketFilter

        ''' <summary>
        ''' Gets the packet filter to register or unregister.
        ''' </summary>
        Public ReadOnly Property Filter() As BLPacketFilter
            Get
                Return _Filter
            End Get
        End Property

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.PacketRegistrationMessage.
        ''' </summary>
        ''' <param name="Filter">The packet filter to register or unregister.</param>
        Public Sub New(ByVal Filter As BLPacketFilter)
            _Filter = Filter
        End Sub

    End Class

    ''' <summary>
    ''' Used to register to receive packets.
    ''' </summary>
    ''' <remarks>
    ''' To register to receive a packet, send a BlackLightning.PluginLib.Modules.RegisterPacketMessage to your package.
    ''' Don't forget to unregister when you're done listening for packets.
    ''' To unregister, send a BlackLightning.PluginLib.Modules.UnregisterPacketMessage to your package.
    ''' If an exact match is specified for a packet source, destination, or other dynamic property, the packet will both match the specified values and match as null.
    ''' Note that using string.Empty in the filter has the same effect as using a null value.
    ''' </remarks>
    <Serializable()> _
    Public Class RegisterPacketMessage
        Inherits PacketRegistrationMessage

        ''' <summary>
        ''' Priority and NewThread are fixed at construction. The shorter constructors default them
        ''' to Priority.Normal and False.
        ''' </summary>
        Private _Priority As Priority
        Private _NewThread As Boolean

        ''' <summary>
        ''' Gets the priority to use when receiving the packet.
        ''' </summary>
        Public ReadOnly Property Priority() As Priority
            Get
                Return _Priority
            End Get
        End Property

        ''' <summary>
        ''' Gets whether to receive the packet in a new thread.
        ''' </summary>
        Public ReadOnly Property NewThread() As Boolean
            Get
                Return _NewThread
            End Get
        End Property

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RegisterPacketMessage.
        ''' </summary>
        ''' <param name="Filter">The BlackLightning.PluginLib.Modules.BLPacketFilter to use when receiving packets.</param>
        Public Sub New(ByVal Filter As BLPacketFilter)
            ' Defaults to Priority.Normal, with no new thread for delivery.
            Me.New(Filter, Priority.Normal, False)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RegisterPacketMessage.
        ''' </summary>
        ''' <param name="Filter">The BlackLightning.PluginLib.Modules.BLPacketFilter to use when receiving packets.</param>
        ''' <param name="Priority">The priority to use when receiving the packet.</param>
        Public Sub New(ByVal Filter As BLPacketFilter, ByVal Priority As Priority)
            ' Only the thread choice is defaulted here, to False.
            Me.New(Filter, Priority, False)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RegisterPacketMessage.
        ''' </summary>
        ''' <param name="Filter">The BlackLightning.PluginLib.Modules.BLPacketFilter to use when receiving packets.</param>
        ''' <param name="Priority">The priority to use when receiving the packet.</param>
        ''' <param name="NewThread">Whether to receive the packet in a new thread.</param>
        Public Sub New(ByVal Filter As BLPacketFilter, ByVal Priority As Priority, ByVal NewThread As Boolean)
            ' The filter is kept by the base class. This class adds only the priority and the
            ' thread choice.
            MyBase.New(Filter)
            _Priority = Priority
            _NewThread = NewThread
        End Sub
    End Class

    ''' <summary>
    ''' Used to unregister to receive packets.
    ''' </summary>
    ''' <seealso cref="BlackLightning.PluginLib.Modules.RegisterPacketMessage"/>
    <Serializable()> _
    Public Class UnregisterPacketMessage
        Inherits PacketRegistrationMessage

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.UnregisterPacketMessage.
        ''' </summary>
        ''' <param name="Filter">The BlackLightning.PluginLib.Modules.BLPacketFilter specified when registering to receive a packet or which matches the filter specified when registering.</param>
        Public Sub New(ByVal Filter As BLPacketFilter)
            ' Unregistration carries only a filter. Per the remarks above, it may be the filter
            ' used to register or one that matches it.
            MyBase.New(Filter)
        End Sub

    End Class

#End Region

#Region "Raw Packet Handling classes"

    ''' <summary>
    ''' Represents a raw packet. Raw packets can contain any string of data. When writing modules and plugins that can be used by both StormFront and Wizard, use RawBLPackets instead of StormFront or Wizard commands.
    ''' </summary>
    <Serializable()> _
    Public Class RawBLPacket
        Inherits BLPacket

        ''' <summary>
        ''' This is the text that CreateOutput returns. The Data setter changes only this field, not
        ''' the raw data given to the base constructor.
        ''' </summary>
        Private _Data As String

        ''' <summary>
        ''' Gets or sets the data in the packet.
        ''' </summary>
        Public Property Data() As String
            Get
                Return _Data
            End Get
            Set(value As String)
                _Data = value
            End Set
        End Property

        ''' <summary>
        ''' Creates and returns a string that represents the output for the packet.
        ''' </summary>
        Public Overrides Function CreateOutput() As String
            ' The data is returned unchanged, with no framing or line ending added.
            Return _Data
        End Function

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RawBLPacket.
        ''' </summary>
        ''' <param name="Source">The program which sent the packet.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Data">The data in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Data As String)
            ' The same string goes to the base as the packet's raw data and into _Data, so both
            ' start out equal.
            MyBase.New(Source, Destination, Data)
            _Data = Data
        End Sub

        ''' <summary>
        ''' Shared by Clone (True) and GetNextState (False). The flag is passed on to the base, and
        ''' _Data is copied either way.
        ''' </summary>
        Protected Sub New(ByVal P As RawBLPacket, ByVal DeepCopyOrNextState As Boolean)
            MyBase.New(P, DeepCopyOrNextState)
            _Data = P._Data
        End Sub

        Public Overrides Function Clone() As Object
            Return New RawBLPacket(Me, True)
        End Function

        Friend Overrides Function GetNextState() As BLPacket
            Return New RawBLPacket(Me, False)
        End Function

    End Class

    ''' <summary>
    ''' A packet filter for matching raw packets.
    ''' </summary>
    <Serializable()> _
    Public Class RawBLPacketFilter
        Inherits BLPacketFilter

        ''' <summary>
        ''' Both default to Nothing, which places no constraint on the data. When both are set, a
        ''' packet has to pass both tests.
        ''' </summary>
        Private _DataString As String = Nothing
        Private _DataRegex As Text.RegularExpressions.Regex = Nothing

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RawBLPacketFilter.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RawBLPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program)
            MyBase.New(Source, Destination)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RawBLPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Input">The string to match exactly with the data in the packets that pass the filter.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Input As String)
            MyBase.New(Source, Destination)
            _DataString = Input
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.RawBLPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Input">The regular expression to match with the data in the packets that pass the filter.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Input As Text.RegularExpressions.Regex)
            MyBase.New(Source, Destination)
            _DataRegex = Input
        End Sub

        ''' <summary>
        ''' Gets or sets the exact match for the data in the packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property DataString() As String
            Get
                Return _DataString
            End Get
            Set(ByVal value As String)
                _DataString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the data in the packets.
        ''' </summary>
        Public Property DataRegex() As System.Text.RegularExpressions.Regex
            Get
                Return _DataRegex
            End Get
            Set(ByVal value As System.Text.RegularExpressions.Regex)
                _DataRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Returns whether the specified packet matches the packet filter.
        ''' </summary>
        ''' <param name="Packet">The packet to test for a match.</param>
        ''' <returns>True if the specified packet matches the filter; otherwise false.</returns>
        Public Overrides Function DynamicMatch(ByVal Packet As BLPacket) As Boolean
            ' Anything that is not a RawBLPacket, including Nothing, fails at once.
            Dim BLP As RawBLPacket = TryCast(Packet, RawBLPacket)

            If BLP Is Nothing Then
                Return False
            End If

            ' Compares the whole data string, not a prefix or substring.
            If _DataString IsNot Nothing AndAlso BLP.Data <> _DataString Then
                Return False
            End If

            ' Environment.NewLine is folded to a bare LF before matching, so a pattern sees one
            ' character per line break. For example, "a" & NewLine & "b" is tested as "a\nb".
            If _DataRegex IsNot Nothing AndAlso Not _DataRegex.IsMatch(BLP.Data.Replace(Environment.NewLine, vbLf)) Then
                Return False
            End If

            ' The base filter's own checks run only after every data test has passed.
            Return MyBase.DynamicMatch(BLP)
        End Function

    End Class

#End Region

End Namespace
