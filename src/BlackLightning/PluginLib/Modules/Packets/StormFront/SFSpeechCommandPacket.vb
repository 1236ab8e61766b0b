Imports System.Text

Namespace BlackLightning.PluginLib.Modules.Packets.StormFront

    ''' <summary>
    ''' Represents a StormFront speech command packet.
    ''' </summary>
    <Serializable()> _
    Public Class SFSpeechCommandPacket
        Inherits SpeechCommandPacket

        ''' <summary>
        ''' Returns a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket as parsed from the specified data, or Nothing if the data does not represent a StormFront speech command.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Data">The data to parse into a BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.</param>
        Public Shared Function Parse(ByVal Source As Program, ByVal Data As String) As SFSpeechCommandPacket
            Dim sCommand As String = Data.Trim

            If sCommand.Length < 4 Then
                Return Nothing
            End If

            If Not sCommand.StartsWith("<c>") Then
                Return Nothing
            End If

            sCommand = sCommand.Substring(3)

            ' Three forms are accepted: "say " in any case, a leading apostrophe, or a leading
            ' double quote. "<c>say hello", "<c>'hello" and "<c>""hello" all give text "hello".
            If sCommand.Length >= 4 AndAlso sCommand.Substring(0, 4).ToLower = "say " Then
                sCommand = sCommand.Substring(4)
            ElseIf sCommand.Length >= 1 AndAlso sCommand.StartsWith("'"c) Then
                sCommand = sCommand.Substring(1)
            ElseIf sCommand.Length >= 2 AndAlso sCommand.StartsWith(""""c) Then
                sCommand = sCommand.Substring(1)
            Else
                Return Nothing
            End If

            Dim sTarget As String = Nothing
            Dim sTone As String = Nothing
            Dim sStyle As String = Nothing
            Dim sLanguage As String = Nothing
            Dim sThrow As String = Nothing
            ' Modifiers are read from the front, one per word, until a word that is not a
            ' modifier. Each kind is taken once, so a second target word ends the scan and becomes
            ' part of the text.
            Dim pieces As String() = sCommand.Split(New Char() {" "c})
            Dim i As Integer = 0

            While i < pieces.Length
                Dim piece As String = pieces(i)

                ' A target may be written "::name", "@name" or "{name}". After each modifier,
                ' sCommand drops that word and the space after it, if any. For example, "<c>say
                ' @bob :quietly hi there" gives target "bob", tone "quietly", text "hi there".
                If sTarget Is Nothing AndAlso piece.Length > 2 AndAlso piece.StartsWith("::") Then
                    sTarget = piece.Substring(2)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sTarget Is Nothing AndAlso piece.Length > 1 AndAlso piece.StartsWith("@"c) Then
                    sTarget = piece.Substring(1)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sTarget Is Nothing AndAlso piece.Length > 2 AndAlso piece.StartsWith("{"c) AndAlso piece.EndsWith("}"c) Then
                    sTarget = piece.Substring(1, piece.Length - 2)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sTone Is Nothing AndAlso piece.Length > 1 AndAlso piece.StartsWith(":"c) Then
                    sTone = piece.Substring(1)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sStyle Is Nothing AndAlso piece.Length > 1 AndAlso piece.StartsWith("="c) Then
                    sStyle = piece.Substring(1)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sLanguage Is Nothing AndAlso piece.Length > 1 AndAlso piece.StartsWith("~"c) Then
                    sLanguage = piece.Substring(1)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sThrow Is Nothing AndAlso piece.Length > 1 AndAlso piece.StartsWith("]"c) Then
                    sThrow = piece.Substring(1)
                    sCommand = Mid(sCommand, piece.Length + 2)
                ElseIf sThrow Is Nothing AndAlso piece.Length > 2 AndAlso piece.StartsWith("["c) AndAlso piece.EndsWith("]"c) Then
                    sThrow = piece.Substring(1, piece.Length - 2)
                    sCommand = Mid(sCommand, piece.Length + 2)
                Else
                    Exit While
                End If

                i += 1
            End While

            ' Empty text gives Nothing rather than a packet.
            If sCommand.Length = 0 Then
                Return Nothing
            End If

            ' Parsed speech always goes to the game server, and Data keeps the original untrimmed
            ' text.
            Return New SFSpeechCommandPacket(Source, Program.GameServer, Data, sCommand, sTarget, sTone, sStyle, sLanguage, sThrow)
        End Function

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Text">The text in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String)
            ' Packets built directly carry no raw data. Unset modifiers stay Nothing and are left
            ' out of the output.
            Me.New(Source, Destination, Nothing, Text, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Text">The text in the packet.</param>
        ''' <param name="Target">The target of the speech in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String, ByVal Target As String)
            Me.New(Source, Destination, Nothing, Text, Target, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Text">The text in the packet.</param>
        ''' <param name="Target">The target of the speech in the packet.</param>
        ''' <param name="Tone">The tone of the speech in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String, ByVal Target As String, ByVal Tone As String)
            Me.New(Source, Destination, Nothing, Text, Target, Tone, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Text">The text in the packet.</param>
        ''' <param name="Target">The target of the speech in the packet.</param>
        ''' <param name="Tone">The tone of the speech in the packet.</param>
        ''' <param name="Style">The speech style of the speech in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String, ByVal Target As String, ByVal Tone As String, ByVal Style As String)
            Me.New(Source, Destination, Nothing, Text, Target, Tone, Style, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Text">The text in the packet.</param>
        ''' <param name="Target">The target of the speech in the packet.</param>
        ''' <param name="Tone">The tone of the speech in the packet.</param>
        ''' <param name="Style">The speech style of the speech in the packet.</param>
        ''' <param name="Language">The language of the speech in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String, ByVal Target As String, ByVal Tone As String, ByVal Style As String, ByVal Language As String)
            Me.New(Source, Destination, Nothing, Text, Target, Tone, Style, Language, Nothing)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFSpeechCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Text">The text in the packet.</param>
        ''' <param name="Target">The target of the speech in the packet.</param>
        ''' <param name="Tone">The tone of the speech in the packet.</param>
        ''' <param name="Style">The speech style of the speech in the packet.</param>
        ''' <param name="Language">The language of the speech in the packet.</param>
        ''' <param name="Throw">The modifiers of the speech in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Text As String, ByVal Target As String, ByVal Tone As String, ByVal Style As String, ByVal Language As String, ByVal [Throw] As String)
            Me.New(Source, Destination, Nothing, Text, Target, Tone, Style, Language, [Throw])
        End Sub

        Private Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Data As String, ByVal Text As String, ByVal Target As String, ByVal Tone As String, ByVal Style As String, ByVal Language As String, ByVal [Throw] As String)
            MyBase.New(Source, Destination, Data, Text, Target, Tone, Style, Language, [Throw])
        End Sub

        ''' <summary>
        ''' Creates and returns a string that represents the output for the packet.
        ''' </summary>
        Public Overrides Function CreateOutput() As String
            ' Output always uses the "say" form, with "@" for the target and "]" for the throw,
            ' whichever form was parsed. Modifiers come in a fixed order: target, tone, style,
            ' language, throw. For example, Target "bob" with Text "hi" gives "<c>say @bob hi".
            Dim Output As New StringBuilder("<c>say ")

            If Target IsNot Nothing Then
                Output.AppendFormat("@{0} ", Target)
            End If

            If Tone IsNot Nothing Then
                Output.AppendFormat(":{0} ", Tone)
            End If

            If Style IsNot Nothing Then
                Output.AppendFormat("={0} ", Style)
            End If

            If Language IsNot Nothing Then
                Output.AppendFormat("~{0} ", Language)
            End If

            If [Throw] IsNot Nothing Then
                Output.AppendFormat("]{0} ", [Throw])
            End If

            Output.Append(Text)

            Return Output.ToString
        End Function

        Protected Sub New(ByVal P As SFSpeechCommandPacket, ByVal DeepCopyOrNextState As Boolean)
            MyBase.New(P, DeepCopyOrNextState)
        End Sub

        Public Overrides Function Clone() As Object
            Return New SFSpeechCommandPacket(Me, True)
        End Function

        Friend Overrides Function GetNextState() As BLPacket
            Return New SFSpeechCommandPacket(Me, False)
        End Function

    End Class

End Namespace
