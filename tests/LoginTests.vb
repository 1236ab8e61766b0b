Imports System.IO
Imports Xunit
Imports BlackLightning
Imports BlackLightning.PluginLib.LoginClients

''' <summary>
''' Each test starts the program, drives its login windows or hands it a session file, and then
''' plays the front end against the servers that Harness starts once.
''' </summary>
Public Class LoginTests
    <Fact>
    Public Sub StartShowsTheLoginWindow()
        Dim Run As New Session()
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        ' The login window shows this prompt at start.
        Assert.Equal("Enter your username and password.", TextOf(Window, "stbStatus"))
        Run.Close(Window)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BLSGELoginRelaysCommandsWithEitherFrontEnd(ByVal Wizard As Boolean)
        Dim Run As New Session()
        ' The Wizard flag picks the front end radio button, and the program records that choice in
        ' the session file it writes.
        LogInWithBLSGE(WaitForForm(Of BLSGE)(), Wizard)
        Dim FrontEnd As New FrontEndClient(Run, "Bob")
        Assert.Equal(If(Wizard, PluginLib.FrontEnd.Wizard, PluginLib.FrontEnd.StormFront), Run.BL.SalFile.FrontEnd)
        ' This Ask passes only once the game server's echo arrives through the program, so the
        ' command was relayed.
        FrontEnd.Ask("look", "The game heard: look")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub WrongPasswordAndMissingGameShowTheirErrors()
        Dim Run As New Session()
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        EnterLogin(Window, "tester", "wrong")
        Assert.Equal("Error: Invalid password for username: tester", TextOf(Window, "stbStatus"))
        ' After the error the login panel stays shown, so the same window takes new credentials.
        Assert.True(DirectCast(Window.Invoke(Function() Find(Of Panel)(Window, "pnlLogin").Visible), Boolean))
        EnterLogin(Window, "tester", "secret")
        ' Unless a row's text is "none", SelectRow deselects every row, and Next then asks for a
        ' game.
        SelectRow(Window, "lsvGames", "none")
        Click(Window, "btnNext")
        Assert.Equal("You must select a game to continue.", TextOf(Window, "stbStatus"))
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub GoingBackTakesANewGameAndNewCredentials()
        Dim Run As New Session()
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        EnterLogin(Window, "tester", "secret")
        OnForm(Window, Sub() Find(Of CheckBox)(Window, "chbAllowedGames").Checked = False)
        SelectRow(Window, "lsvGames", "DR")
        Click(Window, "btnNext")
        Click(Window, "btnBack")
        SelectRow(Window, "lsvGames", "GS")
        Click(Window, "btnNext")
        ' Only Carol is listed, so going back and picking GS fetched that game's characters
        ' instead of keeping those of DR.
        Assert.Equal(New String() {"Carol"}, DirectCast(Window.Invoke(Function() Find(Of ListView)(Window, "lsvChars").Items.Cast(Of ListViewItem).Select(Function(Item) Item.Text).ToArray()), String()))
        Click(Window, "btnBack")
        OnForm(Window, Sub() Find(Of CheckBox)(Window, "chbAllowedGames").Checked = True)
        Click(Window, "btnBack")
        ' This error shows that the new username was sent instead of the one entered earlier.
        EnterLogin(Window, "nobody", "secret")
        Assert.Equal("Error: Unknown username: nobody", TextOf(Window, "stbStatus"))
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub AutoLoginLogsInFromTheCommandLine()
        ' AutoLogin takes its fields as name=value arguments after the plugin's name.
        Dim Run As New Session("PluginLib.AutoLogin", "username=tester", "password=secret", "gamecode=DR", "charcode=DR002", "fecode=WIZ")
        ' The front end waits for Alice.sal, the session file the program writes for the character
        ' these codes log in.
        Dim FrontEnd As New FrontEndClient(Run, "Alice")
        FrontEnd.Ask("look", "The game heard: look")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub AutoLoginShowsAMissingField()
        Dim Run As New Session("PluginLib.AutoLogin", "username=tester", "gamecode=DR", "charcode=DR002", "fecode=WIZ")
        Dim Window As AutoLogin = WaitForForm(Of AutoLogin)()
        ' The status is set after the window shows, so the test waits for it instead of reading it
        ' at once.
        WaitUntil(Function() TextOf(Window, "stbStatus") = "No password specified.", "the status line")
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub AutoLoginShowsAWrongPassword()
        Dim Run As New Session("PluginLib.AutoLogin", "username=tester", "password=wrong", "gamecode=DR", "charcode=DR002", "fecode=WIZ")
        Dim Window As AutoLogin = WaitForForm(Of AutoLogin)()
        WaitUntil(Function() TextOf(Window, "stbStatus") = "Error: Invalid password for username: tester", "the status line")
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub AnUnknownLoginClientOffersBLSGE()
        Dim Run As New Session("PluginLib.Nothing")
        ' The unknown client name brings up a "Load Error" question, and Yes opens BLSGE in its
        ' place.
        ClickInQuestion("Yes")
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub AMissingLauncherIsAskedForAndKept()
        ' The Launcher Path given does not exist, so the program asks for a launcher before it
        ' starts the front end.
        Dim Run As New Session("/nonexistent/Launcher.exe", New String() {WriteSalFile("Dave")})
        ClickInQuestion("Yes")
        Dim Dialog As LauncherDialog = WaitForForm(Of LauncherDialog)()
        OnForm(Dialog, Sub()
                           ' The new path is set on the dialog's thread and then accepted.
                           Dialog.LauncherPath = "/bin/true"
                           Dialog.AcceptButton.PerformClick()
                       End Sub)
        Dim FrontEnd As New FrontEndClient(Run, "Dave")
        Assert.Equal("/bin/true", Run.BL.Options.GetOption("Launcher Path").Value)
        FrontEnd.Close()
        ' The chosen launcher is written to the computer's options file by the time the program
        ' has stopped.
        Assert.Contains("value=""/bin/true""", File.ReadAllText(ComputerOptions()))
    End Sub

    <Fact>
    Public Sub SalFileStartsTheFrontEndWithoutLogin()
        Dim Run As New Session(WriteSalFile("Dave"))
        Dim FrontEnd As New FrontEndClient(Run, "Dave")
        FrontEnd.Ask("look", "The game heard: look")
        ' Speech that ends with its target has no text, so it goes on as a plain command.
        FrontEnd.Ask("say @bob", "The game heard: say @bob")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub ASecondStartOpensASecondSessionInTheRunningProgram()
        Dim Run As Session = Session.Spawn(WriteSalFile("Bob"))
        Dim First As New FrontEndClient(Run, "Bob")
        ' The second start hands its session file to the running program, and ends once the
        ' program has started that session's front end.
        Dim Second As Process = Session.Start(WriteSalFile("Ann"))
        ' Run only sets the time after which Ann's session file must have been written.
        Dim Other As New FrontEndClient(Run, "Ann")
        WaitUntil(Function() Second.HasExited, "the second start to end")
        Other.Ask("look", "The game heard: look")
        ' Disconnect does not wait for a stop, because Bob's front end keeps the program running.
        Other.Disconnect()
        First.Ask("look", "The game heard: look")
        ' Bob's front end is the last one, so closing it ends the process.
        First.Close()
    End Sub
End Class
