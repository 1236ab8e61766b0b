Imports System.Text

Namespace BlackLightning.PluginLib.Modules.Packets

    ''' <summary>
    ''' Represents an exception packet. Instances of exception packets always represent exceptions thrown by modules and/or plugins.
    ''' </summary>
    <Serializable()> _
    Public Class ExceptionPacket
        Inherits BLPacket

        ''' <summary>
        ''' Defaults apply only until a constructor assigns both fields.
        ''' </summary>
        Private _Exception As Exception = Nothing
        Private _MessagesOnly As Boolean = False

        ''' <summary>
        ''' Gets the exception represented by the packet.
        ''' </summary>
        Public ReadOnly Property Exception() As Exception
            Get
                Return _Exception
            End Get
        End Property

        ''' <summary>
        ''' Creates and returns a string that represents the output for the packet.
        ''' </summary>
        Public Overrides Function CreateOutput() As String
            ' There are two formats: a single message line per nesting level, or a block per
            ' exception giving type, message, method and location.
            Dim E As Exception = _Exception
            Dim Output As New StringBuilder
            Dim sCurIndent As String = ""

            ' Each inner exception is indented four spaces more than its outer one: 0, then 4,
            ' then 8, and so on.
            If _MessagesOnly Then
                Output.Append("An error has occurred.")

                While E IsNot Nothing
                    Output.Append(Environment.NewLine)
                    Output.Append(sCurIndent)
                    Output.Append(E.Message)
                    sCurIndent += "    "
                    E = E.InnerException
                End While
            Else
                Output.Append("An exception has occurred." & Environment.NewLine)

                ' Only the outermost exception's type is checked for this version hint.
                If TypeOf E Is System.MemberAccessException Then
                    Output.Append("This exception probably occurred because a module or plugin tried to use functionality that only exists in later versions of Black Lightning." & Environment.NewLine)
                    Output.Append("Check to make sure that the version of the plugin you're using is compatible with your current version of Black Lightning." & Environment.NewLine)
                    Output.Append("You can use the '@about' and '@about [plugin]' commands for version information about Black Lightning and the plugin in question, respectively." & Environment.NewLine)
                    Output.Append("It is recommended that you unload the module and/or plugin that caused this exception, because it may no longer be in a stable state." & Environment.NewLine)
                End If

                While E IsNot Nothing
                    ' NewLine is folded to LF first, so splitting on LF gives one trace entry per
                    ' element. An exception that was never thrown has no trace; its method then
                    ' reads as Unknown, like its location.
                    Dim StackTrace As String = If(E.StackTrace, "  at Unknown").Replace(Environment.NewLine, vbLf)
                    Dim StackLines As String() = StackTrace.Split(New Char() {vbLf})
                    Dim iLocation As Integer = 0

                    ' Leading lines that do not start with two spaces are skipped. Only the first
                    ' line that does is used as the throw site.
                    While Not StackLines(iLocation).StartsWith("  ")
                        iLocation += 1
                    End While

                    Dim sMethod As String
                    Dim sFile As String
                    Dim iMethodStart As Integer = StackLines(iLocation).IndexOf("at ")
                    Dim iFileStart As Integer = StackLines(iLocation).IndexOf(" in ")

                    ' Frames with no " in " part, which .NET writes when no file information is
                    ' available, report "Unknown".
                    If iFileStart >= 0 Then
                        sMethod = StackLines(iLocation).Substring(iMethodStart + "at ".Length, iFileStart - iMethodStart - "at ".Length)
                        sFile = StackLines(iLocation).Substring(iFileStart + " in ".Length)
                    Else
                        sMethod = StackLines(iLocation).Substring(iMethodStart + "at ".Length)
                        sFile = "Unknown"
                    End If

                    Output.Append(sCurIndent & "Type: " & E.GetType.Name & Environment.NewLine)
                    Output.Append(sCurIndent & "Message: " & E.Message & Environment.NewLine)
                    Output.Append(sCurIndent & "Method: " & sMethod & Environment.NewLine)
                    Output.Append(sCurIndent & "Location: " & sFile & Environment.NewLine)

                    If E.InnerException IsNot Nothing Then
                        Output.Append(sCurIndent & "Inner Exception:" & Environment.NewLine)
                    End If

                    E = E.InnerException
                    sCurIndent += "    "
                End While
            End If

            Return Output.ToString
        End Function

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.ExceptionPacket.
        ''' </summary>
        ''' <param name="x">The exception that the packet represents.</param>
        Public Sub New(ByVal x As Exception)
            Me.New(x, False)
        End Sub

        ''' <summary>
        ''' Creates a new BlackLightning.PluginLib.Modules.Packets.ExceptionPacket.
        ''' </summary>
        ''' <param name="x">The exception that the packet represents.</param>
        ''' <param name="MessagesOnly">Whether to only output inner exception messages.</param>
        Public Sub New(ByVal x As Exception, ByVal MessagesOnly As Boolean)
            ' Exception packets always go from BlackLightning to FrontEnd and carry no raw data.
            ' Their text comes only from CreateOutput.
            MyBase.New(Program.BlackLightning, Program.FrontEnd, Nothing)

            _Exception = x
            _MessagesOnly = MessagesOnly
        End Sub

        Protected Sub New(ByVal P As ExceptionPacket, ByVal DeepCopyOrNextState As Boolean)
            MyBase.New(P, DeepCopyOrNextState)

            ' Copies share the same exception object.
            _Exception = P._Exception
            _MessagesOnly = P._MessagesOnly
        End Sub

        Public Overrides Function Clone() As Object
            Return New ExceptionPacket(Me, True)
        End Function

        Friend Overrides Function GetNextState() As BLPacket
            Return New ExceptionPacket(Me, False)
        End Function

    End Class

End Namespace
