Imports System.Windows.Forms

Namespace BlackLightning.PluginLib.LoginClients

    ''' <summary>
    ''' A login client that automatically logs in using the information provided up front.
    ''' </summary>
    Public Class AutoLogin

        Private Const HelpText As String = "A login client that automatically logs in using the information provided up front."

        ''' <summary>
        ''' Returns the value of the specified login client property.
        ''' </summary>
        ''' <param name="Property">The property for which to return the value.</param>
        Public Overrides Function GetProperty([Property] As LoginClientProperty) As Object
            ' Values come from Login's arguments. Before Login runs, or for keys it was not given,
            ' they are Nothing.
            Select Case [Property]
                Case LoginClientProperty.HelpText
                    Return HelpText
                Case LoginClientProperty.Username
                    Return _Username
                Case LoginClientProperty.Password
                    Return _Password
                Case LoginClientProperty.GameCode
                    Return _GameCode
                Case LoginClientProperty.CharCode
                    Return _CharCode
                Case LoginClientProperty.FECode
                    Return _FECode
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Used to handle a message sent by the Black Lightning input loop or another module or plugin. Any module or plugin can supply its own input loop provided that the assembly is loaded as a module.
        ''' </summary>
        ''' <param name="Message">The message.</param>
        Public Overrides Sub HandleMessage(ByVal Message As Message)
        End Sub

        ''' <summary>
        ''' Used to query the user for information about his or her account, and to attempt a login to the server. Uses the supplied properties if possible, forcing the user to enter only unspecified properties.
        ''' </summary>
        ''' <param name="Args">A string array containing command line properties for the plugin.</param>
        Public Overrides Function Login(ByVal Args As String()) As SalFile
            ' Each argument is "key=value"; keys are case-insensitive and values are kept as
            ' given. An argument with no "=" or with more than one is skipped, and a later
            ' duplicate key overwrites an earlier one. For example, "Password=abc" sets the
            ' password to "abc".
            For Each Arg As String In Args
                Dim pieces As String() = Arg.Split(New Char() {"="c})

                If pieces.Length <> 2 Then
                    Continue For
                End If

                Select Case pieces(0).ToLower
                    Case "username"
                        _Username = pieces(1)
                    Case "password"
                        _Password = pieces(1)
                    Case "gamecode"
                        _GameCode = pieces(1)
                    Case "charcode"
                        _CharCode = pieces(1)
                    Case "fecode"
                        _FECode = pieces(1)
                    Case Else
                        Continue For
                End Select
            Next

            ' The login itself runs in the Shown handler. Any result but OK, such as closing the
            ' dialog after an error status, returns Nothing.
            If ShowDialog() <> DialogResult.OK Then
                Return Nothing
            End If

            Return _SalFile
        End Function

        Private _Username As String = Nothing
        Private _Password As String = Nothing
        Private _GameCode As String = Nothing
        Private _CharCode As String = Nothing
        Private _FECode As String = Nothing
        Private _SalFile As SalFile = Nothing

        ''' <summary>
        ''' Creates a new login client.
        ''' </summary>
        Public Sub New()
            InitializeControls()
        End Sub

        Private Sub SetStatus(ByVal Status As String)
            stbStatus.Text = Status
        End Sub

        ''' <summary>
        ''' Starts the login process.
        ''' </summary>
        Public Sub this_Shown(Sender As Object, e As EventArgs)
            ' A missing setting stops the login and leaves the dialog open showing the reason.
            ' DialogResult stays None.
            If _Username Is Nothing Then
                SetStatus("No username specified.")
                Return
            End If

            If _Password Is Nothing Then
                SetStatus("No password specified.")
                Return
            End If

            If _GameCode Is Nothing Then
                SetStatus("No game code specified.")
                Return
            End If

            If _CharCode Is Nothing Then
                SetStatus("No character code specified.")
                Return
            End If

            If _FECode Is Nothing Then
                SetStatus("No front end specified.")
                Return
            End If

            ' Both the long names and the short codes are accepted. After this, only "STORM" or
            ' "WIZ" may remain.
            If _FECode = "StormFront" Then
                _FECode = "STORM"
            ElseIf _FECode = "Wizard" Then
                _FECode = "WIZ"
            End If

            If _FECode <> "STORM" AndAlso _FECode <> "WIZ" Then
                SetStatus("Unrecognized front end code: " & _FECode)
                Return
            End If

            ' Refresh paints the form before the blocking network steps that follow, which run on
            ' the UI thread inside the Shown event.
            Refresh()
            SetStatus("Connecting to eaccess.play.net:" & LoginServerPort.ToString & "...")
            Connect()

            SetStatus("Requesting encryption key...")
            Dim sKey As String = GetEncryptionKey()

            SetStatus("Encrypting password...")
            Dim sEnc As String = EncryptPassword(_Password, sKey)

            SetStatus("Authenticating username: " & _Username & "...")

            ' Only an AuthenticationException from authentication is caught and shown. Other
            ' exceptions from these steps propagate out of the handler.
            Try
                Authenticate(_Username, sEnc)
            Catch ex As System.Security.Authentication.AuthenticationException
                SetStatus("Error: " & ex.Message)
                Disconnect()
                Return
            End Try

            SetStatus("Retrieving game list...")
            Dim Games As List(Of GameInfo) = GetGameList()
            Dim sGameName As String = Nothing
            Dim sGameCode As String = Nothing

            ' The game is matched by code first, then by name, so either can be given. A code wins
            ' over a name that happens to be equal to it.
            For Each G As GameInfo In Games
                If G.Code = _GameCode Then
                    sGameName = G.Name
                    sGameCode = G.Code
                    Exit For
                End If
            Next

            If sGameName Is Nothing Then
                For Each G As GameInfo In Games
                    If G.Name = _GameCode Then
                        sGameName = G.Name
                        sGameCode = G.Code
                        Exit For
                    End If
                Next

                If sGameName Is Nothing Then
                    SetStatus("Unrecognized game code: " & _GameCode)
                    Disconnect()
                    Return
                End If
            End If

            SetStatus("Logging into game: " & sGameName & "...")
            SelectGame(sGameCode)

            SetStatus("Retrieving character list...")
            Dim Chars As CharacterList = GetCharacterList()
            Dim sCharName As String = Nothing
            Dim sCharCode As String = Nothing

            ' Characters are matched the same way: the key is the code and the value is the name,
            ' with the code tried first.
            For Each C As KeyValuePair(Of String, String) In Chars.Characters
                If C.Key = _CharCode Then
                    sCharName = C.Value
                    sCharCode = C.Key
                    Exit For
                End If
            Next

            If sCharName Is Nothing Then
                For Each C As KeyValuePair(Of String, String) In Chars.Characters
                    If C.Value = _CharCode Then
                        sCharName = C.Value
                        sCharCode = C.Key
                        Exit For
                    End If
                Next

                If sCharName Is Nothing Then
                    SetStatus("Unrecognized character code: " & _CharCode)
                    Disconnect()
                    Return
                End If
            End If

            SetStatus("Logging in with character: " & sCharName & "...")
            ' _SalFile is set only after every step has succeeded, and Login returns it only when
            ' DialogResult is OK.
            _SalFile = GetSalFile(sCharCode, sCharName, If(_FECode = "STORM", FrontEnd.StormFront, FrontEnd.Wizard))
            SetStatus("Disconnecting...")
            Disconnect()

            SetStatus("Launching " & If(_FECode = "STORM", "StormFront", "Wizard") & "...")
            ' Setting DialogResult before Close makes ShowDialog in Login return OK.
            DialogResult = DialogResult.OK
            Close()
        End Sub

    End Class

End Namespace
