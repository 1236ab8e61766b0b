Imports System.Text.RegularExpressions

Namespace BlackLightning.PluginLib.Modules.Packets

#Region "Generalized SpeechCommand Packet and PacketFilter"

    ''' <summary>
    ''' Represents an abstract speech command packet. Speech command packets are analogous to StormFront/Wizard say and talk commands. Instances of speech command packets always represent speech being sent to a program (from the user or otherwise).
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SpeechCommandPacket
        Inherits BLPacket

        ''' <summary>
        ''' Any of these may be Nothing. The StormFront parser leaves every modifier it did not find
        ''' as Nothing.
        ''' </summary>
        Private _Text As String
        Private _Target As String
        Private _Tone As String
        Private _Style As String
        Private _Language As String
        Private _Throw As String

        ''' <summary>
        ''' Data is the raw text. The other arguments are its parsed parts and are stored as given.
        ''' </summary>
        Protected Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Data As String, ByVal Text As String, ByVal Target As String, ByVal Tone As String, ByVal Style As String, ByVal Language As String, ByVal [Throw] As String)
            MyBase.New(Source, Destination, Data)

            _Text = Text
            _Target = Target
            _Tone = Tone
            _Style = Style
            _Language = Language
            _Throw = [Throw]
        End Sub

        ''' <summary>
        ''' Copy constructor shared by Clone and GetNextState. All six fields are strings, so the
        ''' copy carries the same values.
        ''' </summary>
        Protected Sub New(ByVal P As SpeechCommandPacket, ByVal DeepCopyOrNextState As Boolean)
            MyBase.New(P, DeepCopyOrNextState)

            _Text = P._Text
            _Target = P._Target
            _Tone = P._Tone
            _Style = P._Style
            _Language = P._Language
            _Throw = P._Throw
        End Sub

        ''' <summary>
        ''' Gets or sets the text to speak.
        ''' </summary>
        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the target of the speech.
        ''' </summary>
        Public Property Target() As String
            Get
                Return _Target
            End Get
            Set(ByVal value As String)
                _Target = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the tone of the speech.
        ''' </summary>
        Public Property Tone() As String
            Get
                Return _Tone
            End Get
            Set(ByVal value As String)
                _Tone = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the speech style to use for the speech.
        ''' </summary>
        Public Property Style() As String
            Get
                Return _Style
            End Get
            Set(ByVal value As String)
                _Style = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the language in which to speak.
        ''' </summary>
        Public Property Language() As String
            Get
                Return _Language
            End Get
            Set(ByVal value As String)
                _Language = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the modifiers to the speech.
        ''' </summary>
        Public Property [Throw]() As String
            Get
                Return _Throw
            End Get
            Set(ByVal value As String)
                _Throw = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Provides filtering for speech command packets.
    ''' </summary>
    <Serializable()> _
    Public Class SpeechCommandPacketFilter
        Inherits BLPacketFilter

        ''' <summary>
        ''' Each field pair defaults to Nothing, which places no constraint on that field. When both
        ''' the string and the regex of a pair are set, both must pass.
        ''' </summary>
        Private _TextString As String = Nothing
        Private _TextRegex As Regex = Nothing
        Private _TargetString As String = Nothing
        Private _TargetRegex As Regex = Nothing
        Private _ToneString As String = Nothing
        Private _ToneRegex As Regex = Nothing
        Private _StyleString As String = Nothing
        Private _StyleRegex As Regex = Nothing
        Private _LanguageString As String = Nothing
        Private _LanguageRegex As Regex = Nothing
        Private _ThrowString As String = Nothing
        Private _ThrowRegex As Regex = Nothing

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.SpeechCommandPacketFilter.
        ''' </summary>
        ''' <param name="Text">The exact match for the text of the speech command packets.</param>
        Public Sub New(ByVal Text As String)
            MyBase.New()

            _TextString = Text
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.SpeechCommandPacketFilter.
        ''' </summary>
        ''' <param name="Text">The regular expression match for the text of the speech command packets.</param>
        Public Sub New(ByVal Text As Regex)
            MyBase.New()

            _TextRegex = Text
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.SpeechCommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program)
            MyBase.New(Source, Destination)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.SpeechCommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        ''' <param name="Text">The exact match for the text of the speech command packets.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String)
            MyBase.New(Source, Destination)

            _TextString = Text
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.SpeechCommandPacketFilter.
        ''' </summary>
        ''' <param name="Source">The program from which the packets were sent.</param>
        ''' <param name="Destination">The destination of the packets (the program for which they are meant).</param>
        ''' <param name="Text">The regular expression match for the text of the speech command packets.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As Regex)
            MyBase.New(Source, Destination)

            _TextRegex = Text
        End Sub

        ''' <summary>
        ''' Gets or sets the exact match for the text of the speech command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property TextString() As String
            Get
                Return _TextString
            End Get
            Set(ByVal value As String)
                _TextString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the text of the speech command packets.
        ''' </summary>
        Public Property TextRegex() As Regex
            Get
                Return _TextRegex
            End Get
            Set(ByVal value As Regex)
                _TextRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the exact match for the target of the speech command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property TargetString() As String
            Get
                Return _TargetString
            End Get
            Set(ByVal value As String)
                _TargetString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the target of the speech command packets.
        ''' </summary>
        Public Property TargetRegex() As Regex
            Get
                Return _TargetRegex
            End Get
            Set(ByVal value As Regex)
                _TargetRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the exact match for the tone of the speech command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property ToneString() As String
            Get
                Return _ToneString
            End Get
            Set(ByVal value As String)
                _ToneString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the tone of the speech command packets.
        ''' </summary>
        Public Property ToneRegex() As Regex
            Get
                Return _ToneRegex
            End Get
            Set(ByVal value As Regex)
                _ToneRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the exact match for the speech style of the speech command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property StyleString() As String
            Get
                Return _StyleString
            End Get
            Set(ByVal value As String)
                _StyleString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the speech style of the speech command packets.
        ''' </summary>
        Public Property StyleRegex() As Regex
            Get
                Return _StyleRegex
            End Get
            Set(ByVal value As Regex)
                _StyleRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the exact match for the language of the speech command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property LanguageString() As String
            Get
                Return _LanguageString
            End Get
            Set(ByVal value As String)
                _LanguageString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the language of the speech command packets.
        ''' </summary>
        Public Property LanguageRegex() As Regex
            Get
                Return _LanguageRegex
            End Get
            Set(ByVal value As Regex)
                _LanguageRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the exact match for the speech modifiers of the speech command packets. Takes precedence over the regular expression match.
        ''' </summary>
        Public Property ThrowString() As String
            Get
                Return _ThrowString
            End Get
            Set(ByVal value As String)
                _ThrowString = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the regular expression match for the speech modifiers of the speech command packets.
        ''' </summary>
        Public Property ThrowRegex() As Regex
            Get
                Return _ThrowRegex
            End Get
            Set(ByVal value As Regex)
                _ThrowRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Returns whether the specified packet matches the packet filter.
        ''' </summary>
        ''' <param name="Packet">The packet to test for a match.</param>
        ''' <returns>True if the specified packet matches the filter; otherwise false.</returns>
        Public Overrides Function DynamicMatch(ByVal Packet As BLPacket) As Boolean
            ' Packets that are not SpeechCommandPackets, including Nothing, fail at once.
            Dim BLP As SpeechCommandPacket = TryCast(Packet, SpeechCommandPacket)

            If BLP Is Nothing Then
                Return False
            End If

            ' Checks run in field order and stop at the first failure. None of them has side
            ' effects, so reordering them does not change the result.
            If _TextString IsNot Nothing AndAlso _TextString <> BLP.Text Then
                Return False
            End If

            ' NewLine is folded to LF before every regex test in this method, so patterns see one
            ' character per line break. A modifier that the packet lacks matches no regex.
            If _TextRegex IsNot Nothing AndAlso Not _TextRegex.IsMatch(BLP.Text.Replace(Environment.NewLine, vbLf)) Then
                Return False
            End If

            ' In VB, a Nothing string compares equal to "". An exact match of "" therefore also
            ' passes a packet whose Target is Nothing, consistent with the remark that
            ' string.Empty acts like null.
            If _TargetString IsNot Nothing AndAlso _TargetString <> BLP.Target Then
                Return False
            End If

            If _TargetRegex IsNot Nothing AndAlso (BLP.Target Is Nothing OrElse Not _TargetRegex.IsMatch(BLP.Target.Replace(Environment.NewLine, vbLf))) Then
                Return False
            End If

            If _ToneString IsNot Nothing AndAlso _ToneString <> BLP.Tone Then
                Return False
            End If

            If _ToneRegex IsNot Nothing AndAlso (BLP.Tone Is Nothing OrElse Not _ToneRegex.IsMatch(BLP.Tone.Replace(Environment.NewLine, vbLf))) Then
                Return False
            End If

            If _StyleString IsNot Nothing AndAlso _StyleString <> BLP.Style Then
                Return False
            End If

            If _StyleRegex IsNot Nothing AndAlso (BLP.Style Is Nothing OrElse Not _StyleRegex.IsMatch(BLP.Style.Replace(Environment.NewLine, vbLf))) Then
                Return False
            End If

            If _LanguageString IsNot Nothing AndAlso _LanguageString <> BLP.Language Then
                Return False
            End If

            If _LanguageRegex IsNot Nothing AndAlso (BLP.Language Is Nothing OrElse Not _LanguageRegex.IsMatch(BLP.Language.Replace(Environment.NewLine, vbLf))) Then
                Return False
            End If

            If _ThrowString IsNot Nothing AndAlso _ThrowString <> BLP.Throw Then
                Return False
            End If

            If _ThrowRegex IsNot Nothing AndAlso (BLP.Throw Is Nothing OrElse Not _ThrowRegex.IsMatch(BLP.Throw.Replace(Environment.NewLine, vbLf))) Then
                Return False
            End If

            ' The base filter's checks run only after every speech field test passes.
            Return MyBase.DynamicMatch(BLP)
        End Function

    End Class

#End Region

End Namespace
