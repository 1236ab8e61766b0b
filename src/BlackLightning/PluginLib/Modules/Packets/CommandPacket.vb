Imports System.Text.RegularExpressions

Namespace BlackLightning.PluginLib.Modules.Packets

#Region "Generalized Command Packets and Packet Filters"

    ''' <summary>
    ''' Represents an abstract command packet. Command packets are analogous to StormFront/Wizard commands. Instances of command packets always represent commands being sent to a program (from the user or otherwise).
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class CommandPacket
        Inherits BLPacket

        ''' <summary>
        ''' _Args holds the parsed arguments in order, and filters index it by position.
        ''' </summary>
        Private _Command As String
        Private _Args As String()

        ''' <summary>
        ''' Data is the raw text the command came from. Command and Arguments are its parsed parts,
        ''' stored as given; the array reference is kept, not copied.
        ''' </summary>
        Protected Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Data As String, ByVal Command As String, ByVal Arguments As String())
            MyBase.New(Source, Destination, Data)

            _Command = Command
            _Args = Arguments
        End Sub

        ''' <summary>
        ''' Copy constructor shared by Clone and GetNextState.
        ''' </summary>
        Protected Sub New(ByVal P As CommandPacket, ByVal DeepCopyOrNextState As Boolean)
            MyBase.New(P, DeepCopyOrNextState)

            _Command = P._Command

            ' The argument array is copied into a new array, so replacing an element in one packet
            ' does not affect the other. P._Args must not be Nothing here.
            ReDim _Args(P._Args.Length - 1)
            P._Args.CopyTo(_Args, 0)
        End Sub

        ''' <summary>
        ''' Gets or sets the command of the packet.
        ''' </summary>
        Public Property Command() As String
            Get
                Return _Command
            End Get
            Set(ByVal value As String)
                _Command = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the arguments of the command.
        ''' </summary>
        Public Property Arguments() As String()
            Get
                Return _Args
            End Get
            Set(ByVal value As String())
                ' Stores the caller's array itself, so later changes to that array show through
                ' this packet.
                _Args = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Provides filtering for command packets. Should be subclassed.
    ''' </summary>
    <Serializable()> _
    Public Class CommandPacketFilter
        Inherits BLPacketFilter

        ''' <summary>
        ''' All four default to Nothing, meaning "match anything". Each one that is set adds a
        ''' condition, and every condition must pass.
        ''' </summary>
        Private _CommandString As String = Nothing
        Private _CommandRegex As Regex = Nothing
        Private _ArgStrings As String() = Nothing
        Private _ArgRegexes As Regex() = Nothing

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Command">The exact match for the command of the command packets.</param>
        Public Sub New(ByVal Command As String)
            MyBase.New()

            _CommandString = Command
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Command">The regular expression match for the command of the command packets.</param>
        Public Sub New(ByVal Command As Regex)
            MyBase.New()

            _CommandRegex = Command
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Command">The exact match for the command of the command packets.</param>
        ''' <param name="Arguments">The exact matches for the first several arguments of the command packets.</param>
        Public Sub New(ByVal Command As String, ByVal Arguments As String())
            MyBase.New()

            _CommandString = Command
            ' Argument matches are positional prefixes. For example, {"a", "b"} checks only the
            ' first two arguments, and further arguments are allowed.
            _ArgStrings = Arguments
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Command">The regular expression match for the command of the command packets.</param>
        ''' <param name="Arguments">The regular expression matches for the first several arguments of the command packets.</param>
        Public Sub New(ByVal Command As Regex, ByVal Arguments As Regex())
            MyBase.New()

            _CommandRegex = Command
            _ArgRegexes = Arguments
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program)
            MyBase.New(Source, Destination)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        ''' <param name="Command">The exact match for the command of the command packets.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Command As String)
            MyBase.New(Source, Destination)

            _CommandString = Command
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        ''' <param name="Command">The regular expression match for the command of the command packets.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Command As Regex)
            MyBase.New(Source, Destination)

            _CommandRegex = Command
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        ''' <param name="Command">The exact match for the command of the command packets.</param>
        ''' <param name="Arguments">The exact matches for the first several arguments of the command packets.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Command As String, ByVal Arguments As String())
            MyBase.New(Source, Destination)

            _CommandString = Command
            _ArgStrings = Arguments
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.CommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        ''' <param name="Command">The regular expression match for the command of the command packets.</param>
        ''' <param name="Arguments">The regular expression matches for the first several arguments of the command packets.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Command As Regex, ByVal Arguments As Regex())
            MyBase.New(Source, Destination)

            _CommandRegex = Command
            _ArgRegexes = Arguments
        End Sub

        ''' <summary>
        ''' Gets or sets the exact match for the command of the command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property CommandString() As String
            Get
                Return _CommandString
            End Get
            Set(ByVal value As String)
                _CommandString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the command of the command packets.
        ''' </summary>
        Public Property CommandRegex() As Regex
            Get
                Return _CommandRegex
            End Get
            Set(ByVal value As Regex)
                _CommandRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the exact matches for the first several arguments of the command packets. Take precedence over the regular expression matches.
        ''' </summary>
        Public Property ArgumentStrings() As String()
            Get
                Return _ArgStrings
            End Get
            Set(ByVal value As String())
                _ArgStrings = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression matches for the first several arguments of the command packets.
        ''' </summary>
        Public Property ArgumentRegexes() As Regex()
            Get
                Return _ArgRegexes
            End Get
            Set(ByVal value As Regex())
                _ArgRegexes = value
            End Set
        End Property

        ''' <summary>
        ''' Returns whether the specified packet matches the packet filter.
        ''' </summary>
        ''' <param name="Packet">The packet to test for a match.</param>
        ''' <returns>True if the specified packet matches the filter; otherwise false.</returns>
        Public Overrides Function DynamicMatch(ByVal Packet As BLPacket) As Boolean
            ' Packets that are not CommandPackets, including Nothing, fail at once.
            Dim BLP As CommandPacket = TryCast(Packet, CommandPacket)

            If BLP Is Nothing Then
                Return False
            End If

            If _CommandString IsNot Nothing AndAlso _CommandString <> BLP.Command Then
                Return False
            End If

            ' NewLine is folded to LF before matching, as in RawBLPacketFilter.
            If _CommandRegex IsNot Nothing AndAlso Not _CommandRegex.IsMatch(BLP.Command.Replace(Environment.NewLine, vbLf)) Then
                Return False
            End If

            ' A packet with fewer arguments than the filter has entries fails. For example, filter
            ' {"get"} passes args {"get", "sword"} and fails args {}.
            If _ArgStrings IsNot Nothing Then
                If _ArgStrings.Length > BLP.Arguments.Length Then
                    Return False
                End If

                For i As Integer = 0 To (_ArgStrings.Length - 1)
                    If _ArgStrings(i) <> BLP.Arguments(i) Then
                        Return False
                    End If
                Next
            End If

            ' The same prefix rule applies to regexes: pattern i is tested only against argument
            ' i.
            If _ArgRegexes IsNot Nothing Then
                If _ArgRegexes.Length > BLP.Arguments.Length Then
                    Return False
                End If

                For i As Integer = 0 To (_ArgRegexes.Length - 1)
                    If Not _ArgRegexes(i).IsMatch(BLP.Arguments(i).Replace(Environment.NewLine, vbLf)) Then
                        Return False
                    End If
                Next
            End If

            ' The base filter's checks run only after all command and argument tests pass.
            Return MyBase.DynamicMatch(BLP)
        End Function

    End Class

#End Region

End Namespace
