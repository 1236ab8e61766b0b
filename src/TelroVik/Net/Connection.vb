Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace TelroVik.Net
    ''' <summary>
    ''' Wraps one TCP socket. Sends are queued and written asynchronously in chunks of up to 1024
    ''' characters, and each receive reads at most 1024 bytes.
    ''' </summary>
    Public Class Connection

        ''' <summary>
        ''' The constant size of the connection send buffer.
        ''' </summary>
        Public Const SendBufferSize As Integer = 1024

        ''' <summary>
        ''' The constant size of the connection receive buffer.
        ''' </summary>
        Public Const ReceiveBufferSize As Integer = 1024

#Region "Classwide Members"
        ' _Connection : Socket
        ' Contains the actual connection.
        Private _Connection As Socket

        ' _SendBuffer, _ReceiveBuffer : Byte()
        ' Contains the buffers.
        Private _SendBuffer, _ReceiveBuffer As Byte()

        ' Send queue members.
        Private _SendQueue As String
        ''' <summary>
        ''' The mutex guards appends to the queue, removal of chunks from it and _Sending, which
        ''' is set while a chunk is on its way: one chunk at a time uses the send buffer.
        ''' </summary>
        Private _SendQueueMutex As Mutex
        Private _Sending As Boolean
        ''' <summary>
        ''' Wakes every blocked Send once the queue has drained. _SendThreadsWaiting counts Sends
        ''' between queueing their data and returning.
        ''' </summary>
        Private _SendingData As ManualResetEvent
        Private _SendThreadsWaiting As Integer
        ''' <summary>
        ''' The failure of an asynchronous send, thrown to the Sends that waited for it.
        ''' </summary>
        Private _SendError As SocketException

#End Region

        ''' <summary>
        ''' Instantiates a new Connection that is initially not
        ''' connected.
        ''' </summary>
        Public Sub New()
            ' Call the socket constructor.
            Me._Connection = New Socket( _
                AddressFamily.InterNetwork, _
                SocketType.Stream, _
                ProtocolType.Tcp _
                )

            ' Instantiate the buffers.
            Me._SendBuffer = New Byte(0 To SendBufferSize - 1) {}
            ' The chunking in SendQueuedData relies on the send buffer's size.
            Me._SendBuffer.Initialize()
            Me._ReceiveBuffer = New Byte(0 To ReceiveBufferSize - 1) {}
            Me._ReceiveBuffer.Initialize()

            ' Instantiate the send queue.
            Me._SendQueue = ""
            Me._SendQueueMutex = New Mutex()
            Me._SendingData = New ManualResetEvent(False)
            Me._SendThreadsWaiting = 0

        End Sub

        ''' <summary>
        ''' Instantiates a new Connection that wraps around the given
        ''' connected socket.
        ''' </summary>
        ''' <param name="Socket">The connected socket.</param>
        Public Sub New(ByVal Socket As Socket)
            ' Store the given socket.
            Me._Connection = Socket

            ' Instantiate the buffers.
            Me._SendBuffer = New Byte(0 To SendBufferSize - 1) {}
            ' The given socket is kept as it is, including its blocking mode; Accept builds
            ' connections this way.
            Me._SendBuffer.Initialize()
            Me._ReceiveBuffer = New Byte(0 To ReceiveBufferSize - 1) {}
            Me._ReceiveBuffer.Initialize()

            ' Instantiate the send queue.
            Me._SendQueue = ""
            Me._SendQueueMutex = New Mutex()
            Me._SendingData = New ManualResetEvent(False)
            Me._SendThreadsWaiting = 0

        End Sub

        ''' <summary>
        ''' Specifies whether the connection is connected.
        ''' </summary>
        Public ReadOnly Property Connected() As Boolean
            Get
                ' Check the socket for some semblance of connected.
                If Me._Connection Is Nothing Then
                    ' Disconnect sets the socket to Nothing, so this reports False afterwards.
                    Return False
                Else
                    ' Socket.Connected reflects the last operation on the socket, not a live check
                    ' of the link.
                    Return Me._Connection.Connected
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets if the connection is blocking.
        ''' </summary>
        ''' <remarks>If the connection is blocking, each send/receive
        ''' operation halts until the data is requested.  Otherwise,
        ''' send/receive functions return immediate results.</remarks>
        Public Property Blocking() As Boolean
            Get
                Return Me._Connection.Blocking
            End Get
            Set(ByVal Value As Boolean)
                ' Set the socket.
                Me._Connection.Blocking = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets the underlying socket.
        ''' </summary>
        Public ReadOnly Property Socket() As Socket
            Get
                Return Me._Connection
            End Get
        End Property

        ''' <summary>
        ''' Attempts to initialize the connection.
        ''' </summary>
        ''' <param name="Domain">The domain to connect to.</param>
        ''' <param name="Port">The port to connect through.</param>
        Public Sub Connect(ByVal Domain As String, ByVal Port As Integer)
            ' Get the ip using Dns.GetHostEntry; the socket is IPv4, so the first IPv4 address.
            Me.Connect(Array.Find(Dns.GetHostEntry(Domain).AddressList, Function(Address) Address.AddressFamily = AddressFamily.InterNetwork), Port)

        End Sub

        ''' <summary>
        ''' Attempts to initialize the connection.
        ''' </summary>
        ''' <param name="IP">The ip address to connect to.</param>
        ''' <param name="Port">The port to connect through.</param>
        Public Sub Connect(ByVal IP As IPAddress, ByVal Port As Integer)
            ' Make sure we aren't connected already.
            If Me.Connected Then
                ' Throw.
                Throw New InvalidOperationException( _
                    "Cannot connect when the Connection is already connected." _
                        )

            End If

            ' Connect to the given IP and Port.
            If Me.Blocking Then
                ' Just connect normally.
                Me._Connection.Connect(IP, Port)

            Else
                ' Begin connecting.
                Me._Connection.BeginConnect(IP, Port, Nothing, Nothing)

            End If

        End Sub

        ''' <summary>
        ''' Closes the connections.
        ''' </summary>
        Public Sub Disconnect()
            ' Check if connection created.
            If Me._Connection Is Nothing Then
                ' Just return; nothing to do.
                Return

            End If

            ' Otherwise, shutdown and close.
            Try
                ' Shutdown the socket.
                Me._Connection.Shutdown(SocketShutdown.Both)

            Catch E As SocketException
                ' No problems.  Maybe the connection just failed.

            End Try

            ' Close the connection.
            Me._Connection.Close()
            ' Once this is cleared, Connected reports False and a second Disconnect returns at
            ' once.
            Me._Connection = Nothing

        End Sub

        ''' <summary>
        ''' Sends a string to the other end of the Connection.
        ''' </summary>
        ''' <param name="Data">The string to send.</param>
        Public Sub Send(ByVal Data As String)
            ' Make sure we are connected.
            If Not Me.Connected Then
                ' Throw a new exception.  The connection has
                ' no additional data when thrown here.
                Throw New SocketException(SocketError.NotConnected)

            End If

            ' The counter is raised before the data is queued, so the drained queue sets the event.
            ' Otherwise a blocking Send could wait forever.
            Interlocked.Increment(Me._SendThreadsWaiting)

            ' Add the data to the send queue.
            Me._SendQueueMutex.WaitOne()
            ' Appending under the mutex keeps each string whole. Concurrent Sends go out in the
            ' order they were appended. A chunk already on its way sends the rest when it is done.
            Me._SendQueue &= Data
            Me._SendingData.Reset()
            Dim Start As Boolean = Not Me._Sending
            Me._Sending = True
            Me._SendQueueMutex.ReleaseMutex()

            ' Start sending, and wait for it if we are blocking.
            If Start Then Me.SendQueuedData()
            If Me.Blocking Then
                ' A blocking Send returns only after the whole queue has drained, including data
                ' queued by other callers.
                Me._SendingData.WaitOne()
            End If
            Interlocked.Decrement(Me._SendThreadsWaiting)
            If Me._SendError IsNot Nothing Then Throw Me._SendError

        End Sub

        ''' <summary>
        ''' Sends the next chunk of queued data, or signals waiting
        ''' senders once the queue is empty.
        ''' </summary>
        Private Sub SendQueuedData()
            ' This runs first on the caller's thread, then from SendComplete after each chunk,
            ' until the queue is empty.
            Me._SendQueueMutex.WaitOne()
            If Me._SendQueue = "" Then
                ' Nothing left to send; release the waiting senders.
                Me._Sending = False
                If Me._SendThreadsWaiting > 0 Then
                    Me._SendingData.Set()
                End If
                Me._SendQueueMutex.ReleaseMutex()

            Else
                ' Take the next chunk off the queue.
                Dim Chunk As String
                ' 2500 queued characters go out as chunks of 1024, 1024 and 452 in three BeginSend
                ' calls.
                If Me._SendQueue.Length > Me._SendBuffer.Length Then
                    Chunk = Me._SendQueue.Substring(0, SendBufferSize)
                    Me._SendQueue = Me._SendQueue.Substring(SendBufferSize)
                Else
                    Chunk = Me._SendQueue
                    Me._SendQueue = ""
                End If
                Me._SendQueueMutex.ReleaseMutex()

                ' Copy the chunk into the send buffer.
                For I As Integer = 0 To Chunk.Length - 1
                    ' Only the low byte of each UTF-16 character is sent: U+00E9 goes out as 0xE9
                    ' and U+0141 as 0x41.
                    Me._SendBuffer(I) = CByte(AscW(Chunk(I)) And &HFF)
                Next

                ' Begin sending; the socket goes along, as Disconnect may clear the field meanwhile.
                Me._Connection.BeginSend(Me._SendBuffer, 0, Chunk.Length, SocketFlags.None, New AsyncCallback(AddressOf SendComplete), Me._Connection)

            End If

        End Sub

        ''' <summary>
        ''' Continues sending once a chunk has been sent.
        ''' </summary>
        Private Sub SendComplete(ByVal Result As IAsyncResult)
            ' Chains the next chunk, or releases the waiting senders once the queue is empty. A
            ' failed send drops the rest of the queue, and its error is thrown to the senders;
            ' a socket closed meanwhile by Disconnect only drops the queue.
            Try
                DirectCast(Result.AsyncState, Socket).EndSend(Result)
            Catch E As Exception When TypeOf E Is SocketException OrElse TypeOf E Is ObjectDisposedException
                Me._SendQueueMutex.WaitOne()
                Me._SendQueue = ""
                If TypeOf E Is SocketException Then Me._SendError = DirectCast(E, SocketException)
                Me._SendQueueMutex.ReleaseMutex()
            End Try
            Me.SendQueuedData()

        End Sub

        ''' <summary>
        ''' Receives a string of data from the other end of the
        ''' connection.
        ''' </summary>
        ''' <returns>The string received, or nothing if nondestructive
        ''' and nothing is waiting to be received.</returns>
        Public Function Receive() As String
            ' Check to see if we are nondestructive and have nothing
            ' available.
            If Not Me.Blocking AndAlso Me._Connection.Available = 0 Then
                ' We have nothing to read.  Go ahead and return.
                Return Nothing

            End If

            ' Read bytes.
            Dim Size As Integer = 0
            Try
                ' TCP is a stream, so one call may return part of a peer's send or several sends
                ' joined together. A return of 0 bytes gives an empty string, which differs from
                ' the Nothing returned when no data is waiting. Bytes above 0x7F decode as "?".
                Size = Me._Connection.Receive( _
                    Me._ReceiveBuffer, _
                    Connection.ReceiveBufferSize, _
                    SocketFlags.None _
                        )

            Catch E As SocketException
                ' A timeout, such as from a ReceiveTimeout on a blocking socket, returns Nothing
                ' and leaves the connection open. Every other socket error propagates.
                If E.SocketErrorCode = SocketError.TimedOut Then
                    ' Just return Nothing.
                    ' Connection hasn't stopped.
                    Return Nothing

                Else
                    ' Shutdown.
                    Throw

                End If

            End Try

            ' Now we have to convert the bytes to a string.
            Dim Result As String = _
                Encoding.ASCII.GetString(Me._ReceiveBuffer, 0, Size)

            ' Clear the buffer.
            Me._ReceiveBuffer.Initialize()

            ' Return the string.
            Return Result

        End Function

        ''' <summary>
        ''' Tells the connection to listen for connections.
        ''' </summary>
        ''' <param name="Port">The port to listen on.</param>
        ''' <param name="QueueSize">The max amount of connections to
        ''' queue.</param>
        Public Sub Listen( _
            ByVal Port As Integer, _
            ByVal QueueSize As Integer _
                )
            ' Bind to the endpoint.
            Me._Connection.Bind(New IPEndPoint(IPAddress.Any, Port))

            ' Listen.
            Me._Connection.Listen(QueueSize)

        End Sub

        ''' <summary>
        ''' Attempts to extend a incoming connection to the listening
        ''' connection.
        ''' </summary>
        ''' <returns>A new accepted connection if a connection is waiting,
        ''' Nothing if there are no pending connections.</returns>
        Public Function Accept() As Connection
            ' Attempt to accept.
            Try
                ' Accept, create, and return a Connection instance.
                Return New Connection(Me._Connection.Accept)

            Catch E As SocketException
                ' Check the error code.
                If E.SocketErrorCode = SocketError.WouldBlock Then
                    ' There are no available connections.  Return Nothing.
                    Return Nothing

                Else
                    ' Something unexpected.  Rethrow.
                    Throw

                End If

            End Try

        End Function

    End Class

End Namespace
