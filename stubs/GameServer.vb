Imports System.IO

Namespace Stubs
    ''' <summary>
    ''' Stand-in for the game server. It takes a front end's two handshake lines (its key, then its
    ''' identification), greets it with one LF-ended and one CRLF-ended line, then answers each
    ''' command line with a line made from that command.
    ''' </summary>
    Public Class GameServer
        Inherits Server

        Public Sub New(ByVal Port As Integer)
            MyBase.New(Port)
        End Sub

        Protected Overrides Sub Serve(ByVal Reader As StreamReader, ByVal Write As Action(Of String))
            Dim Key As String = Reader.ReadLine()
            Dim Identification As String = Reader.ReadLine()
            If Identification Is Nothing Then Exit Sub
            Write("Welcome to the game server stand-in." & vbLf & "Your key is " & Key & "." & vbCrLf)
            Dim Line As String = Reader.ReadLine()
            While Line IsNot Nothing
                If Line.StartsWith("<c>") Then Line = Line.Substring(3)
                Write("The game heard: " & Line & vbCrLf)
                Line = Reader.ReadLine()
            End While
        End Sub
    End Class
End Namespace
