Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.Modules
Imports BlackLightning.PluginLib.Modules.Packets

Namespace SamplePlugin
Public Class Timers
    Inherits [Module]


#Region "      Constants       "

    Private Const HelpText As String = "This module implements the @timer command."
    Private Const TimerUsage As String = "@timer create [id] [expirations] [interval] [offset*]" & vbNewLine & _
        "  id:          an integer ID value that will uniquely identify the new timer." & vbNewLine & _
        "  expirations: the number of times that the timer will expire before stopping." & vbNewLine & _
        "  interval:    the number of milliseconds between each of the timer's expirations." & vbNewLine & _
        "  offset:      the number of milliseconds into the future before this timer starts." & vbNewLine & _
        "@timer kill [id]" & vbNewLine & _
        "  id: the unique integer ID value of the timer to kill."

#End Region


#Region "      Methods     "

    Public Overrides Function GetProperty([Property] As BlackLightning.PluginLib.Modules.ModuleProperty) As Object
        Select Case [Property]
            Case ModuleProperty.HelpText
                Return HelpText
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Only Loaded and TimerExpired are handled; other messages, Unloaded among them, are ignored.
    ''' </summary>
    Public Overrides Sub HandleMessage(Message As BlackLightning.PluginLib.Message)

        If TypeOf (Message) Is LoadedMessage Then
            HandleMessage_Loaded(TryCast(Message, LoadedMessage))
        ElseIf TypeOf (Message) Is TimerExpiredMessage Then
            HandleMessage_TimerExpired(TryCast(Message, TimerExpiredMessage))
        End If

    End Sub

    Private Sub HandleMessage_Loaded(Message As LoadedMessage)

        ' Unlike the other modules, this filter names only the command, with no source or
        ' destination.
        Me.RegisterPacket(New CommandPacketFilter("timer"))

    End Sub

    Private Sub HandleMessage_TimerExpired(Message As TimerExpiredMessage)

        ' Example: an expiry of timer 7 sends "Timer Expired: 7".
        Me.SendToFrontEnd("Timer Expired: " + Message.ID.ToString())

    End Sub

    ''' <summary>
    ''' Parsing stops at the first invalid number, which is reported before the method exits, so a
    ''' timer is only registered or killed when every value it needs has parsed.
    ''' </summary>
    Public Overrides Sub HandlePacket(ByRef Packet As BlackLightning.PluginLib.Modules.BLPacket)

        Dim AsCommand As CommandPacket = TryCast(Packet, CommandPacket)
        ' The command is suppressed before any parsing, so no @timer command goes further, valid
        ' or not.
        AsCommand.Suppress()
        If (AsCommand.Arguments.Length = 0) Then

            Me.SendToFrontEnd(TimerUsage)

        Else
            ' The action is always at index 0, so the numeric values start at index 1.
            Dim Action As String = AsCommand.Arguments(0)
            ' The action is matched case-insensitively, but the numbers are parsed with the
            ' current culture.
            If (Action.ToLower() = "create") Then
                ' create needs an id, an expiration count and an interval; the offset is optional.
                If (AsCommand.Arguments.Length < 4) Then
                    Me.SendToFrontEnd(TimerUsage)
                Else
                    ' Repeat, interval and offset are parsed the same way, each after the one
                    ' before it has succeeded.
                    Dim ID As Integer
                    ' A value that is no number, or one outside the Integer range such as
                    ' "3000000000", is reported as invalid.
                    Try
                        ID = Integer.Parse(AsCommand.Arguments(1))
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                        Me.SendToFrontEnd("Invalid ID value: " + AsCommand.Arguments(1))
                        Exit Sub
                    End Try

                    ' No range check is made, so zero or a negative count reaches RegisterTimer
                    ' unchanged.
                    Dim Repeat As Integer
                    Try
                        Repeat = Integer.Parse(AsCommand.Arguments(2))
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                        Me.SendToFrontEnd("Invalid repeat value: " + AsCommand.Arguments(2))
                        Exit Sub
                    End Try

                    ' Interval is in milliseconds and is not range checked.
                    Dim Interval As Integer
                    Try
                        Interval = Integer.Parse(AsCommand.Arguments(3))
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                        Me.SendToFrontEnd("Invalid interval value: " + AsCommand.Arguments(3))
                        Exit Sub
                    End Try

                    ' Without an offset, the first expiry time is the current local time.
                    Dim FirstTime As DateTime = DateTime.Now
                    ' Only index 4 is read, so any arguments after the offset are ignored.
                    If (AsCommand.Arguments.Length > 4) Then
                        Try
                            Dim Offset As Integer = Integer.Parse(AsCommand.Arguments(4))
                            ' Example: "create 1 3 1000 500" sets the first expiry 500 ms from
                            ' now. A negative offset gives a time in the past.
                            FirstTime = DateTime.Now + TimeSpan.FromMilliseconds(Offset)
                        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                            Me.SendToFrontEnd("Invalid offset value: " + AsCommand.Arguments(4))
                            Exit Sub
                        End Try
                    End If

                    ' The arguments are passed in a different order from the command. For "@timer
                    ' create 7 3 1000", the call is RegisterTimer(7, now, 3, 1000).
                    Me.RegisterTimer(ID, FirstTime, Repeat, Interval)

                End If
            ElseIf (Action.ToLower() = "kill") Then
                ' kill needs only the id; any further arguments are ignored.
                If (AsCommand.Arguments.Length < 2) Then
                    Me.SendToFrontEnd(TimerUsage)
                Else
                    Dim ID As Integer
                    Try
                        ID = Integer.Parse(AsCommand.Arguments(1))
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                        Me.SendToFrontEnd("Invalid ID value: " + AsCommand.Arguments(1))
                        Exit Sub
                    End Try
                    ' The ID is parsed the same way as in create, so the number the user typed for
                    ' create is the one to give here.
                    Me.UnregisterTimer(ID)
                End If
            Else
                ' An action other than create or kill, in any letter case, gets the usage text.
                Me.SendToFrontEnd(TimerUsage)
            End If

        End If


    End Sub

#End Region


End Class
End Namespace
