Imports System.Text

Namespace BlackLightning.PluginLib.Modules.Packets.StormFront

    ''' <summary>
    ''' Represents a StormFront command packet.
    ''' </summary>
    <Serializable()> _
    Public Class SFCommandPacket
        Inherits CommandPacket

        ''' <summary>
        ''' Returns a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFCommandPacket as parsed from the specified data, or Nothing if the data does not represent a StormFront command.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Data">The data to parse into a BlackLightning.PluginLib.Modules.Packets.StormFront.SFCommandPacket.</param>
        Public Shared Function Parse(ByVal Source As Program, ByVal Data As String) As SFCommandPacket
            ' Trim drops surrounding whitespace, including a trailing line break, so "<c>look" &
            ' NewLine parses as command "look". Data itself is kept untrimmed in the packet.
            Dim CommandLine As String = Data.Trim

            ' At least one character must follow "<c>", so "<c>" alone gives Nothing.
            If CommandLine.Length < 4 Then
                Return Nothing
            End If

            If Not CommandLine.StartsWith("<c>") Then
                Return Nothing
            End If

            CommandLine = CommandLine.Substring(3)

            ' Split on single spaces. Consecutive spaces produce empty arguments.
            Dim pieces As String() = CommandLine.Split(New Char() {" "c})
            Dim sCommand As String = pieces(0)
            Dim Destination As Program = Program.GameServer

            ' A leading "@" sends the command to Black Lightning instead of the game server. For
            ' example, "<c>@about x" gives command "about", destination BlackLightning, and args
            ' {"x"}.
            If sCommand.StartsWith("@") Then
                sCommand = sCommand.Substring(1)
                Destination = Program.BlackLightning
            End If

            Dim liArgs As New List(Of String)

            For i As Integer = 1 To (pieces.Length - 1)
                ' For a quoted argument, pieces are rejoined with single spaces until one ends in
                ' a quote or the pieces run out. For example, <c>say "a b" c gives args {"a b",
                ' "c"}.
                If pieces(i).StartsWith(""""c) Then
                    Dim curarg As String = ""

                    While i < pieces.Length AndAlso Not curarg.EndsWith(""""c)
                        If curarg <> "" Then
                            curarg &= " "c
                        End If

                        curarg &= pieces(i)
                        i += 1
                    End While

                    ' Step back one, because the For loop's Next advances i again.
                    i -= 1
                    ' The opening quote is always dropped. The closing quote is dropped only if it
                    ' is present, so an unclosed quote takes the rest of the line.
                    curarg = curarg.Substring(1)

                    If curarg.EndsWith(""""c) Then
                        curarg = curarg.Substring(0, curarg.Length - 1)
                    End If

                    liArgs.Add(curarg)
                Else
                    liArgs.Add(pieces(i))
                End If
            Next

            Return New SFCommandPacket(Source, Destination, Data, sCommand, liArgs.ToArray)
        End Function

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.StormFront.SFCommandPacket.
        ''' </summary>
        ''' <param name="Source">The program from which the packet was sent.</param>
        ''' <param name="Destination">The destination of the packet (the program for which it is meant).</param>
        ''' <param name="Command">The command in the packet.</param>
        ''' <param name="Arguments">The arguments of the command in the packet.</param>
        Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Command As String, ByVal Arguments As String())
            ' Packets built directly carry no raw data. Their text comes from CreateOutput.
            Me.New(Source, Destination, Nothing, Command, Arguments)
        End Sub

        Private Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Data As String, ByVal Command As String, ByVal Arguments As String())
            MyBase.New(Source, Destination, Data, Command, Arguments)
        End Sub

        ''' <summary>
        ''' Creates and returns a string that represents the output for the packet.
        ''' </summary>
        Public Overrides Function CreateOutput() As String
            Dim Output As New StringBuilder("<c>")

            ' Mirrors Parse, where a leading "@" means the destination is Black Lightning.
            If Destination = Program.BlackLightning Then
                Output.Append("@")
            End If

            Output.Append(Command)

            For Each Arg As String In Arguments
                Output.Append(" ")

                ' An argument containing a space is wrapped in quotes, so Parse reads it back as
                ' one argument.
                If Arg.Contains(" ") Then
                    Output.AppendFormat("""{0}""", Arg)
                Else
                    Output.Append(Arg)
                End If
            Next

            Return Output.ToString
        End Function

        Protected Sub New(ByVal P As CommandPacket, ByVal DeepCopyOrNextState As Boolean)
            MyBase.New(P, DeepCopyOrNextState)
        End Sub

        Public Overrides Function Clone() As Object
            Return New SFCommandPacket(Me, True)
        End Function

        Friend Overrides Function GetNextState() As BLPacket
            Return New SFCommandPacket(Me, False)
        End Function

    End Class

End Namespace
