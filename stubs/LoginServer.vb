Imports System.IO

Namespace Stubs
    ''' <summary>
    ''' Stand-in for the login server, on port 7900 of this machine. It speaks the login clients'
    ''' protocol, one tab-separated line each way, with the accounts, games and characters of its
    ''' data file; its session files send the front end to the game server stand-in.
    ''' </summary>
    Public Class LoginServer
        Inherits Server

        Public Const LoginPort As Integer = 7900
        Private _Accounts As New Dictionary(Of String, String)
        Private _Slots As New Dictionary(Of String, String)
        Private _Games As New List(Of String())
        Private _Characters As New List(Of String())
        Private _GamePort As Integer

        ''' Reads the data file: "account USER PASSWORD SLOTS", "game CODE NAME TYPE SUBSCRIPTION" and
        ''' "character USER GAMECODE CODE NAME" lines, fields separated by tabs.
        Public Sub New(ByVal DataFile As String, ByVal GamePort As Integer)
            MyBase.New(LoginPort)
            _GamePort = GamePort
            For Each Line As String In File.ReadAllLines(DataFile)
                Dim Fields As String() = Line.Split(ControlChars.Tab)
                Select Case Fields(0)
                    Case "account"
                        _Accounts(Fields(1)) = Fields(2)
                        _Slots(Fields(1)) = Fields(3)
                    Case "game"
                        _Games.Add(Fields)
                    Case "character"
                        _Characters.Add(Fields)
                End Select
            Next
        End Sub

        ''' The password as the login clients encode it with the key that the server gave.
        Private Shared Function EncryptPassword(ByVal Password As String, ByVal Key As String) As String
            Dim Result As New Text.StringBuilder
            For I As Integer = 0 To Math.Min(Password.Length, Key.Length) - 1
                Result.Append(ChrW((AscW(Password(I)) Xor AscW(Key(I))) + If(Key(I) < "`"c, 0, 64)))
            Next
            Return Result.ToString
        End Function

        Private Function FindGame(ByVal Code As String) As String()
            Return _Games.Find(Function(Game) Game(1) = Code)
        End Function

        Protected Overrides Sub Serve(ByVal Reader As StreamReader, ByVal Write As Action(Of String))
            Dim Key As String = Nothing, User As String = Nothing, Game As String() = Nothing
            Dim Line As String = Reader.ReadLine()
            While Line IsNot Nothing
                Dim Fields As String() = Line.Split(ControlChars.Tab)
                Dim Answer As New List(Of String)
                Answer.Add(Fields(0))
                Select Case Fields(0)
                    Case "K"
                        Key = NewKey("abcdefghijklmnopqrstuvwxyz")
                        Answer(0) = Key
                    Case "A"
                        If Not _Accounts.ContainsKey(Fields(1)) Then
                            Answer.AddRange(New String() {"", "NORECORD"})
                        ElseIf Key Is Nothing OrElse EncryptPassword(_Accounts(Fields(1)), Key) <> Fields(2) Then
                            Answer.AddRange(New String() {"", "PASSWORD"})
                        Else
                            User = Fields(1)
                            Answer.AddRange(New String() {User.ToUpper, "KEY", NewKey("0123456789abcdef"), User})
                        End If
                    Case "M"
                        For Each Each_Game As String() In _Games
                            Answer.Add(Each_Game(1))
                            Answer.Add(Each_Game(2))
                        Next
                    Case "N"
                        Answer.Add(FindGame(Fields(1))(3))
                    Case "F"
                        Answer.Add(FindGame(Fields(1))(4))
                    Case "G"
                        Game = FindGame(Fields(1))
                        Answer.AddRange(New String() {Game(2), Game(4), "0", "0", "GAMECODE=" & Game(1)})
                    Case "C"
                        Dim Characters As List(Of String()) = _Characters.FindAll(Function(C) C(1) = User AndAlso C(2) = Game(1))
                        Answer.AddRange(New String() {Characters.Count.ToString, _Slots(User), "0", "0"})
                        For Each Character As String() In Characters
                            Answer.Add(Character(3))
                            Answer.Add(Character(4))
                        Next
                    Case "L"
                        If _Characters.Exists(Function(C) C(1) = User AndAlso C(3) = Fields(1)) Then
                            Answer.AddRange(New String() {"OK", "UPPORT=0", "GAME=" & Fields(2), "GAMECODE=" & Game(1), "FULLGAMENAME=" & Game(2), _
                                                          "GAMEFILE=" & Fields(2) & ".EXE", "GAMEHOST=localhost", "GAMEPORT=" & _GamePort, "KEY=" & NewKey("0123456789abcdef")})
                        Else
                            Answer.Add("PROBLEM")
                        End If
                End Select
                Write(String.Join(vbTab, Answer) & vbLf)
                Line = Reader.ReadLine()
            End While
        End Sub
    End Class
End Namespace
