Imports System.Net.Sockets
Imports System.Text

Namespace TelroVik.Net
    Public Class PacketConnection

#Region " Private Members "

        Private _Connection As Connection   'The connection used to send and receive data.
        Private _PacketTerminator As String 'The string used to signal the end of a packet.
        Private _ReceiveBuffer As StringBuilder 'The current buffer of pending received data.
        Private _PendingData As String = "" 'Received data after the last packet terminator, searched again with the next data.
        Private _AppendTerminator As Boolean 'True if a packet terminator should be added to outgoing data if it is not already there.
        Private _SendNewLine As String 'The string used to signal the end of a line for outgoing data.
        Private _ReceiveNewLine As String 'The string used to signal the end of a line for incoming data.

#End Region

#Region " Public Constructors "

        Public Sub New(ByVal Connection As Connection, ByVal PacketTerminator As String)
            Me.New(Connection, PacketTerminator, True, Environment.NewLine, Environment.NewLine)
        End Sub

        Public Sub New(ByVal Connection As Connection, ByVal PacketTerminator As String, ByVal AppendTerminator As Boolean)
            Me.New(Connection, PacketTerminator, AppendTerminator, Environment.NewLine, Environment.NewLine)
        End Sub

        Public Sub New(ByVal Connection As Connection, ByVal PacketTerminator As String, ByVal NewLine As String)
            Me.New(Connection, PacketTerminator, True, NewLine, NewLine)
        End Sub

        Public Sub New(ByVal Connection As Connection, ByVal PacketTerminator As String, ByVal AppendTerminator As Boolean, ByVal SendNewLine As String, ByVal ReceiveNewLine As String)

            'Initialize internal variables.
            Me._Connection = Connection
            Me._PacketTerminator = PacketTerminator
            Me._ReceiveBuffer = Nothing
            Me._AppendTerminator = AppendTerminator
            Me._SendNewLine = SendNewLine
            Me._ReceiveNewLine = ReceiveNewLine

        End Sub

#End Region

#Region " Protected Constructors "

        Protected Sub New(ByVal PacketTerminator As String)
            Me.New(PacketTerminator, True)
        End Sub

        Protected Sub New(ByVal PacketTerminator As String, ByVal AppendTerminator As Boolean)
            Me.New(PacketTerminator, AppendTerminator, Environment.NewLine, Environment.NewLine)
        End Sub

        Protected Sub New(ByVal PacketTerminator As String, ByVal NewLine As String)
            Me.New(PacketTerminator, True, NewLine, NewLine)
        End Sub

        Protected Sub New(ByVal PacketTerminator As String, ByVal AppendTerminator As Boolean, ByVal SendNewLine As String, ByVal ReceiveNewLine As String)
            Me.New(Nothing, PacketTerminator, AppendTerminator, SendNewLine, ReceiveNewLine)
        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property Connected() As Boolean
            Get
                Return _Connection.Connected
            End Get
        End Property

        Public Property PacketTerminator() As String
            Get
                Return _PacketTerminator
            End Get
            Set(ByVal value As String)
                _PacketTerminator = value
            End Set
        End Property

        Public Property SendNewLine() As String
            Get
                Return _SendNewLine
            End Get
            Set(ByVal value As String)
                _SendNewLine = value
            End Set
        End Property

        Public Property ReceiveNewLine() As String
            Get
                Return _ReceiveNewLine
            End Get
            Set(ByVal value As String)
                _ReceiveNewLine = value
            End Set
        End Property

#End Region

#Region " Public Events "

        Public Event PacketReceived As PacketReceivedEventHandler
        Public Event Disconnected As DisconnectedEventHandler

#End Region

#Region " Public Subs and Functions "

        Public Overridable Sub SendPacket(ByVal Packet As Packet)

            Try

                'Create output data.
                Dim Data As String = Packet.CreateOutput

                'Replace newlines if desired.
                If Me._SendNewLine <> Environment.NewLine Then Data = Data.Replace(Environment.NewLine, Me._SendNewLine)

                'Append packet terminator if desired.
                If Not Data.EndsWith(Me.PacketTerminator) AndAlso Me._AppendTerminator Then Data += Me.PacketTerminator

                'Send data.
                Me._Connection.Send(Data)

            Catch e As SocketException

                'Raise disconnected event.
                Me.OnDisconnected(New DisconnectedEventArgs(e))

            End Try

        End Sub

        Public Overridable Sub CheckForPackets()

            Try

                'Check for any received data.
                Me.ProcessReceivedData(Me._Connection.Receive())

            Catch ex As SocketException

                'Raise disconnected event.
                Me.OnDisconnected(New DisconnectedEventArgs(ex))

            End Try

        End Sub

        Public Overridable Sub Disconnect()

            'Check if the connection has already been closed.
            If Not Me._Connection.Connected Then Exit Sub

            'Close connection.
            Me._Connection.Disconnect()

            'Raise disconnected event.
            Me.OnDisconnected(New DisconnectedEventArgs(Nothing))

        End Sub

#End Region

#Region " Protected Subs and Functions "

        Protected Property Connection() As Connection
            Get
                Return Me._Connection
            End Get
            Set(ByVal value As Connection)
                Me._Connection = value
            End Set
        End Property

        Protected Sub OnPacketReceived(ByVal e As PacketReceivedEventArgs)

            'Raise packet received event.
            RaiseEvent PacketReceived(Me, e)

        End Sub

        Protected Sub OnDisconnected(ByVal e As DisconnectedEventArgs)

            'Check if the connection is still open.
            If Me._Connection.Connected Then Me._Connection.Disconnect()

            'Raise disconnected event.
            RaiseEvent Disconnected(Me, e)

        End Sub

        Protected Overridable Function CreatePacket(ByVal Data As String) As Packet
            Return New RawPacket(Data)
        End Function

#End Region

#Region " Private Subs and Functions "

        Private Sub ProcessReceivedData(ByVal Data As String)

            'Check for disconnection.
            If Data = "" Then Throw New SocketException(SocketError.ConnectionReset)

            'Set default data values. Data left over from before comes first, so a terminator split
            'across two receives is found.
            Dim PacketData As String = Me._PendingData & Data
            Me._PendingData = ""
            Dim SubsequentData As String = ""
            Dim TerminatorIndex As Integer

            'Search for packet terminator in the data.
            TerminatorIndex = PacketData.IndexOf(Me._PacketTerminator)

            'Loop until we get all the packets.
            Do While TerminatorIndex >= 0

                If TerminatorIndex = 0 Then

                    'Packet terminator is at the beginning of the data.
                    SubsequentData = PacketData.Substring(Me._PacketTerminator.Length)
                    PacketData = PacketData.Substring(0, Me._PacketTerminator.Length)

                ElseIf TerminatorIndex = PacketData.Length - Me._PacketTerminator.Length Then

                    'Packet terminator is at the end of the data.
                    SubsequentData = ""

                Else

                    'Packet terminator is somewhere in the middle of the data.
                    SubsequentData = PacketData.Substring(TerminatorIndex + Me._PacketTerminator.Length)
                    PacketData = PacketData.Substring(0, TerminatorIndex + Me._PacketTerminator.Length)

                End If

                'Append data to incoming packet.
                If PacketData <> "" Then Me.AppendReceivedData(PacketData)

                'Raise packet received event.
                Me.OnPacketReceived(New PacketReceivedEventArgs(Me.CreatePacketAndFlushBuffer))

                'Check for subsequent packets.
                If SubsequentData = "" Then

                    'No subsequent data to check.
                    PacketData = ""
                    TerminatorIndex = -1

                Else

                    'Subsequent data found; search it for the packet terminator.
                    PacketData = SubsequentData
                    TerminatorIndex = PacketData.IndexOf(Me._PacketTerminator)

                End If

            Loop

            'Keep leftover data (part of the next packet) for processing with the next data.
            Me._PendingData = PacketData

        End Sub

        Private Sub AppendReceivedData(ByVal Data As String)

            'Replace newlines if desired.
            If Me._ReceiveNewLine <> Environment.NewLine Then Data = Data.Replace(Me._ReceiveNewLine, Environment.NewLine)

            'If there is no buffer then create a new one.
            'Otherwise append the data to the existing buffer.
            If Me._ReceiveBuffer Is Nothing Then

                Me._ReceiveBuffer = New StringBuilder(Data)

            Else

                Me._ReceiveBuffer.Append(Data)

            End If

        End Sub

        Private Function CreatePacketAndFlushBuffer() As Packet

            'Create packet.
            Dim NewPacket As Packet = Me.CreatePacket(Me._ReceiveBuffer.ToString)

            'Flush buffer.
            Me._ReceiveBuffer = Nothing

            'Return packet.
            Return NewPacket

        End Function

#End Region

    End Class

    Public Class PacketReceivedEventArgs
        Inherits EventArgs


        Private _Packet As Packet   'The packet that has been received.

        Public Sub New(ByVal Packet As Packet)
            Me._Packet = Packet

        End Sub

        Public ReadOnly Property Packet() As Packet
            Get
                Return Me._Packet
            End Get
        End Property

    End Class

    Public Class DisconnectedEventArgs
        Inherits EventArgs

        Private _Exception As SocketException   'Socket exception related to the disconnection (if applicable).

        Public Sub New(ByVal Exception As SocketException)

            'Initialise internal control variables.
            Me._Exception = Exception

        End Sub

        Public ReadOnly Property Exception() As SocketException
            Get
                Return Me._Exception
            End Get
        End Property

    End Class

End Namespace
