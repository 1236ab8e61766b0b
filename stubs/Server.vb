Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace Stubs
    ''' <summary>
    ''' A server of the stand-ins: it listens on this machine only and serves each connection, one
    ''' line each way, on a thread of its own.
    ''' </summary>
    Public MustInherit Class Server
        ''' Every byte is one character, as the program's connections send and read them.
        Protected Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private _Listener As TcpListener

        Protected Sub New(ByVal Port As Integer)
            _Listener = New TcpListener(IPAddress.Loopback, Port)
            _Listener.Start()
            Dim Acceptor As New Thread(AddressOf Accept)
            Acceptor.IsBackground = True
            Acceptor.Start()
        End Sub

        Public ReadOnly Property Port() As Integer
            Get
                Return DirectCast(_Listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Sub [Stop]()
            _Listener.Stop()
        End Sub

        Private Sub Accept()
            Try
                While True
                    Dim Client As TcpClient = _Listener.AcceptTcpClient()
                    Dim Worker As New Thread(Sub() Serve(Client))
                    Worker.IsBackground = True
                    Worker.Start()
                End While
            Catch ex As SocketException
                ' Stopped.
            End Try
        End Sub

        Private Sub Serve(ByVal Client As TcpClient)
            Using Client
                Dim Stream As NetworkStream = Client.GetStream()
                Dim Reader As New StreamReader(Stream, Latin1)
                Try
                    Serve(Reader, Sub(Text As String)
                                      Dim Bytes As Byte() = Latin1.GetBytes(Text)
                                      Stream.Write(Bytes, 0, Bytes.Length)
                                  End Sub)
                Catch ex As IOException
                    ' The other end went away.
                End Try
            End Using
        End Sub

        ''' Reads the lines of one connection and writes the answers.
        Protected MustOverride Sub Serve(ByVal Reader As StreamReader, ByVal Write As Action(Of String))

        Protected Shared Function NewKey(ByVal Letters As String) As String
            Dim Key As New StringBuilder
            SyncLock Random
                For I As Integer = 1 To 32
                    Key.Append(Letters(Random.Next(Letters.Length)))
                Next
            End SyncLock
            Return Key.ToString
        End Function

        Private Shared ReadOnly Random As New Random
    End Class
End Namespace
