Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace Stubs
    ''' <summary>
    ''' Stand-in for the launcher and the front end it starts. It reads the session file, connects
    ''' to its GAMEHOST and GAMEPORT, sends the key and an identification line, prints what
    ''' arrives, and sends each line typed on its input as a command ("&lt;c&gt;" and the line).
    ''' The end of its input closes the connection. Its input is read as a plain stream, so that two
    ''' of them started in one terminal take its lines in turn.
    ''' </summary>
    Public Module Launcher
        Public Sub Run(ByVal SessionFile As String)
            Dim Settings As New Dictionary(Of String, String)
            For Each Line As String In File.ReadAllLines(SessionFile)
                Dim Pieces As String() = Line.Split(New Char() {"="c}, 2)
                If Pieces.Length = 2 Then Settings(Pieces(0)) = Pieces(1)
            Next
            Dim Client As New TcpClient(Settings("GAMEHOST"), Integer.Parse(Settings("GAMEPORT")))
            Dim Stream As NetworkStream = Client.GetStream()
            Dim Latin1 As Encoding = Encoding.GetEncoding(28591)
            Dim Send As Action(Of String) = Sub(Text As String)
                                                Dim Bytes As Byte() = Latin1.GetBytes(Text)
                                                Stream.Write(Bytes, 0, Bytes.Length)
                                            End Sub
            Dim Printer As New Threading.Thread(Sub()
                                                    Dim Buffer(1023) As Byte
                                                    Try
                                                        Dim Size As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                                                        While Size > 0
                                                            Console.Write(Latin1.GetString(Buffer, 0, Size))
                                                            Size = Stream.Read(Buffer, 0, Buffer.Length)
                                                        End While
                                                    Catch ex As IOException
                                                        ' The connection was closed.
                                                    End Try
                                                End Sub)
            Printer.IsBackground = True
            Printer.Start()
            Send(Settings("KEY") & vbLf & "FE:STANDIN VERSION:1.0 CLIENT:" & Settings("GAME") & vbLf)
            Dim Input As New StreamReader(Console.OpenStandardInput(), Latin1)
            Dim Typed As String = Input.ReadLine()
            While Typed IsNot Nothing
                Send("<c>" & Typed & vbLf)
                Typed = Input.ReadLine()
            End While
            Client.Close()
        End Sub
    End Module
End Namespace
