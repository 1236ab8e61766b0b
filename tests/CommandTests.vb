Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Xunit
Imports BlackLightning.PluginLib.LoginClients

''' <summary>The program's own commands, its options and what it keeps between starts.</summary>
Public Class CommandTests
    <Fact>
    Public Sub AboutAndHelpAnswer()
        ' Bob's session file starts the front end without a login. The program runs as
        ' BlackLightning.exe in a process of its own because @load puts the plugin into an
        ' AppDomain that takes its files from the executable's folder.
        Dim Run As Session = Session.Spawn(WriteSalFile("Bob"))
        Dim FrontEnd As New FrontEndClient(Run, "Bob")
        ' Each Ask reads on from where the last one stopped, so the expected texts must arrive in
        ' this order.
        FrontEnd.Ask("@about", "Black Lightning 1.0.0.0")
        FrontEnd.Ask("@load SamplePlugin", "Welcome to the Sample Plugin.")
        ' The result stops at the end of the expected sentence, so the two Contains checks below
        ' pass only if those lines arrive before it.
        Dim About As String = FrontEnd.Ask("@about SamplePlugin", "This plugin contains the Echo module.")
        Assert.Contains("Plugin: SamplePlugin" & vbLf & "Version: 1.0.0.0", About)
        Assert.Contains("Black Lightning Version: 1.0.0.0", About)
        FrontEnd.Ask("@help", "@reconnect")
        ' Close disconnects and waits for the process to exit, which happens once its last front
        ' end is gone.
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub SaveLoginInformationDecidesWhatTheNextStartShows()
        ' The three starts in this test run in this process and share the options the program
        ' keeps between starts.
        Dim Run As New Session()
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        OnForm(Window, Sub() Find(Of CheckBox)(Window, "chbRemember").Checked = True)
        LogInWithBLSGE(Window, False)
        Dim FrontEnd As New FrontEndClient(Run, "Bob")
        ' Closing the front end ends the first run, so the next start reads what that login saved.
        FrontEnd.Close()

        Run = New Session()
        Window = WaitForForm(Of BLSGE)()
        Assert.Equal("tester", TextOf(Window, "txtUsername"))
        Assert.Equal("secret", TextOf(Window, "txtPassword"))
        ' The box is unticked and the window is closed without logging in, which is enough for the
        ' program to forget the saved username and password.
        OnForm(Window, Sub()
                           Find(Of CheckBox)(Window, "chbRemember").Checked = False
                           Window.Close()
                       End Sub)
        ' With no form left to close, WaitForStop waits until the instance has left the program's
        ' list of instances.
        Run.WaitForStop()

        Run = New Session()
        Window = WaitForForm(Of BLSGE)()
        Assert.Equal("", TextOf(Window, "txtUsername"))
        Assert.Equal("", TextOf(Window, "txtPassword"))
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub ReconnectAfterABLSGELogin()
        Dim Run As New Session()
        LogInWithBLSGE(WaitForForm(Of BLSGE)(), False)
        Dim FrontEnd As New FrontEndClient(Run, "Bob")
        ' The constructor already read the first "Your key is", so this Ask passes only when a
        ' second handshake answer arrives after the new login.
        FrontEnd.Ask("@reconnect", "Your key is")
        FrontEnd.Ask("look", "The game heard: look")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub ReconnectAfterALaunchFile()
        ' The same session content is copied under another name and extension, and File.Copy
        ' overwrites a copy left by an earlier run.
        Dim LaunchFile As String = Path.Combine(Scratch, "launch.~xt")
        File.Copy(WriteSalFile("Bob"), LaunchFile, True)
        Dim Run As New Session(LaunchFile)
        Dim FrontEnd As New FrontEndClient(Run, "Bob")
        FrontEnd.Ask("@reconnect", "Your key is")
        FrontEnd.Ask("look", "The game heard: look")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub ReconnectAfterASessionFileTellsWhatIsMissing()
        ' A session file holds only the game's address and key, so @reconnect has no account
        ' details to log in with.
        Dim Run As New Session(WriteSalFile("Dave"))
        Dim FrontEnd As New FrontEndClient(Run, "Dave")
        FrontEnd.Ask("@reconnect", "the following login information is unavailable: Username, Password, Game Code, Character Code, Front End Code.")
        FrontEnd.WaitFor("Unable to re-login to the login server.")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub AValueChangedInTheOptionsDialogIsThereAtTheNextStart()
        Dim Run As New Session()
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        ' BeginInvoke returns at once, so the test thread can go on to find the dialog while the
        ' click is still being handled on the window's thread.
        Window.BeginInvoke(Sub() Find(Of Button)(Window, "btnOptions").PerformClick())
        Dim Dialog As TelroVik.Windows.Forms.OptionDialog = WaitForForm(Of TelroVik.Windows.Forms.OptionDialog)()
        OnForm(Dialog, Sub()
                           ' The value is set as the dialog's grid sets it, at the option level it shows.
                           TypeDescriptor.GetProperties(Dialog.RootOptionSet).Find("Next Tool", False).SetValue(Dialog.RootOptionSet, "/usr/bin/next")
                           ' OK keeps what was set at one level while another one is shown.
                           Find(Of ComboBox)(Dialog, "ddlOptionLevel").SelectedIndex = 0
                           Find(Of Button)(Dialog, "btnOK").PerformClick()
                       End Sub)
        ' The window is closed only after the dialog has gone, so OK's changes are in place before
        ' the program stops and keeps its options.
        WaitUntil(Function() Not Dialog.Visible, "the dialog to close")
        Run.Close(Window)

        Run = New Session()
        Window = WaitForForm(Of BLSGE)()
        ' The second start in this process reads the value back from the options kept by the
        ' first.
        Assert.Equal("/usr/bin/next", Run.BL.Options.GetOption("Next Tool").Value)
        Run.Close(Window)
    End Sub

    <Fact>
    Public Sub PluginOptionsDialogShowsTheCharacterLevelAndGivesBackTheFrontEnd()
        Dim Run As New Session(WriteSalFile("Dave"))
        Dim FrontEnd As New FrontEndClient(Run, "Dave")
        Dim Failure As Exception = Nothing
        ' ShowPluginOptions does not return while the dialog is open, so it runs on a thread of
        ' its own. Any exception is kept in Failure for the check below.
        Dim Shower As New Threading.Thread(Sub()
                                               Try
                                                   Run.BL.ShowPluginOptions()
                                               Catch ex As Exception
                                                   Failure = ex
                                               End Try
                                           End Sub)
        ' Windows Forms dialogs need a single-threaded apartment.
        Shower.SetApartmentState(Threading.ApartmentState.STA)
        Shower.Start()
        Dim Dialog As TelroVik.Windows.Forms.OptionDialog = WaitForForm(Of TelroVik.Windows.Forms.OptionDialog)()
        ' The dialog offers an option level named after the session file's character.
        Assert.Contains("Character: Dave", Dialog.ValueIndexNames.Values)
        OnForm(Dialog, Sub() Find(Of Button)(Dialog, "btnCancel").PerformClick())
        ' Joining within 30 seconds shows that ShowPluginOptions returned after Cancel.
        Assert.True(Shower.Join(30000))
        Assert.Null(Failure)
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub LaunchFromWindowsWritesAndRestoresTheRegistry()
        ' The computer's options point at the launcher, as the start command leaves them.
        File.WriteAllText(ComputerOptions(), "<options name=""Black Lightning""><option name=""Launcher Path"" value=""/bin/true"" /></options>")
        Dim Run As New Session()
        ' Before is the command value that the copied registry holds before any test changes it,
        ' and it is put back at the end of the test.
        Dim Before As Object = CommandValue()
        Dim Window As BLSGE = WaitForForm(Of BLSGE)()
        SetOption(Run, "Launch from Windows", True)
        ' Switching the option on points the session file command at the running executable, with
        ' %1 for the file.
        Assert.Equal("""" & Application.ExecutablePath & """ %1", CommandValue())
        ' The command replaced by the switch is kept in an option, and switching off restores it.
        Assert.Equal(Before, Run.BL.Options.GetOption("Backup SAL Launch").Value)
        Run.Close(Window)

        Run = New Session()
        Window = WaitForForm(Of BLSGE)()
        Assert.Equal(True, Run.BL.Options.GetOption("Launch from Windows").Value)
        SetOption(Run, "Launch from Windows", False)
        Assert.Equal(Before, CommandValue())
        Run.Close(Window)

        ' Without the key the program starts, and switching the option on makes the key.
        Registry.LocalMachine.DeleteSubKeyTree("Software\Classes\Simutronics.Autolaunch")
        Run = New Session()
        Window = WaitForForm(Of BLSGE)()
        ' Without the key, the option reads as off at start.
        Assert.Equal(False, Run.BL.Options.GetOption("Launch from Windows").Value)
        SetOption(Run, "Launch from Windows", True)
        Assert.Equal("""" & Application.ExecutablePath & """ %1", CommandValue())
        SetOption(Run, "Launch from Windows", False)
        Run.Close(Window)
        ' The deleted key is made again with its first value, so the registry ends as it began.
        Registry.LocalMachine.CreateSubKey(CommandKey).SetValue(Nothing, Before)
    End Sub

    ''' <summary>
    ''' A Nothing value name below stands for the key's default value.
    ''' </summary>
    Private Const CommandKey As String = "Software\Classes\Simutronics.Autolaunch\Shell\Open\command"

    ''' The command that Windows runs for a session file, read from a key opened anew each time.
    Private Shared Function CommandValue() As Object
        ' OpenSubKey returns Nothing for a missing key, so this is called only while the command
        ' key exists.
        Return Registry.LocalMachine.OpenSubKey(CommandKey).GetValue(Nothing)
    End Function

    ''' Changes an option and applies every new value, as the options dialog's OK does.
    Private Shared Sub SetOption(ByVal Run As Session, ByVal Name As String, ByVal Value As Object)
        ' Setting Value alone only records the new value. ApplyNewValues carries out its effects,
        ' such as the registry write.
        Run.BL.Options.GetOption(Name).Value = Value
        Run.BL.Options.ApplyNewValues()
    End Sub
End Class
