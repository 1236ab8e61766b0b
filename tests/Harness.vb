Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports BlackLightning
Imports BlackLightning.PluginLib.LoginClients

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program in this process as its start command does: with the login server and game
''' server stand-ins, and the Windows stand-ins copied into a scratch folder.
''' </summary>
Friend Module Harness
    Public ReadOnly Scratch As String = Path.Combine(Path.GetTempPath(), "bl-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    Public ReadOnly GameServer As Stubs.GameServer
    Public ReadOnly LoginServer As Stubs.LoginServer
    ''' The program's list of running instances; one entry stays in it so that no test's Stop exits.
    Public ReadOnly Instances As List(Of BlackLightning.BlackLightning)

    Sub New()
        Directory.CreateDirectory(Path.Combine(Scratch, "windows"))
        File.Copy(Path.Combine(Output, "win.ini"), Path.Combine(Scratch, "windows", "win.ini"))
        CopyFolder(Path.Combine(Output, "registry"), Path.Combine(Scratch, "registry"))
        Directory.CreateDirectory(Path.Combine(Scratch, "config"))
        File.Copy(Path.Combine(Output, "SGE.ini"), Path.Combine(Scratch, "config", "SGE.ini"))
        Directory.CreateDirectory(Path.Combine(Scratch, "desktop"))
        Environment.SetEnvironmentVariable("SystemRoot", Path.Combine(Scratch, "windows"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Scratch, "registry"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Scratch, "config"))
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(Scratch, "desktop"))
        Environment.SetEnvironmentVariable("BLACKLIGHTNING_LOGIN_SERVER", "localhost")
        ' The test host is the executable here, so the program's folder, and the application base
        ' that the plugins' AppDomains take, are pointed at the program's files.
        GetType(BlackLightning.BlackLightning).GetField("_ApplicationPath", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Output)
        File.Delete(ComputerOptions)
        GameServer = New Stubs.GameServer(0)
        LoginServer = New Stubs.LoginServer(Path.Combine(Output, "logins.txt"), GameServer.Port)
        Instances = DirectCast(GetType(BlackLightning.BlackLightning).GetField("_Instances", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of BlackLightning.BlackLightning))
        Instances.Add(Nothing)
    End Sub

    ''' The computer's options file of the program running in this process.
    Public Function ComputerOptions() As String
        Return Output & Path.GetFileNameWithoutExtension(BlackLightning.BlackLightning.ApplicationExecutable) & ".options"
    End Function

    Private Sub CopyFolder(ByVal Source As String, ByVal Target As String)
        Directory.CreateDirectory(Target)
        For Each Name As String In Directory.GetFiles(Source)
            File.Copy(Name, Path.Combine(Target, Path.GetFileName(Name)), True)
        Next
        For Each Name As String In Directory.GetDirectories(Source)
            CopyFolder(Name, Path.Combine(Target, Path.GetFileName(Name)))
        Next
    End Sub

    ''' Waits until a condition holds, for at most 30 seconds.
    Public Sub WaitUntil(ByVal Condition As Func(Of Boolean), ByVal What As String)
        Dim Deadline As Date = Date.Now.AddSeconds(30)
        While Not Condition()
            If Date.Now > Deadline Then Throw New TimeoutException("Timed out waiting for " & What & ".")
            Thread.Sleep(50)
        End While
    End Sub

    Private ReadOnly Seen As New HashSet(Of Form)

    ''' Waits for a visible form of the given type that no test has had yet, and returns it.
    Public Function WaitForForm(Of T As Form)() As T
        Dim Found As T = Nothing
        WaitUntil(Function()
                      Try
                          Found = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(F) F.Visible AndAlso Not Seen.Contains(F))
                      Catch ex As InvalidOperationException
                      End Try
                      Return Found IsNot Nothing
                  End Function, GetType(T).Name)
        Seen.Add(Found)
        Return Found
    End Function

    ''' Runs an action on the form's own thread.
    Public Sub OnForm(ByVal Form As Form, ByVal Action As Action)
        Form.Invoke(Action)
    End Sub

    Public Function Find(Of T As Control)(ByVal Form As Form, ByVal Name As String) As T
        Return DirectCast(Form.Controls.Find(Name, True)(0), T)
    End Function

    ''' The text of a control, read on the form's thread.
    Public Function TextOf(ByVal Form As Form, ByVal Name As String) As String
        Return DirectCast(Form.Invoke(Function() Find(Of Control)(Form, Name).Text), String)
    End Function

    ''' Answers the program's "Load Error" question with the button of the given text.
    Public Sub ClickInQuestion(ByVal Answer As String)
        Dim Question As Form = Nothing
        WaitUntil(Function()
                      Question = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(F) F.Visible AndAlso F.Text = "Load Error")
                      Return Question IsNot Nothing
                  End Function, "the question")
        OnForm(Question, Sub() Question.Controls.OfType(Of Button).First(Function(B) B.Text.Replace("&", "") = Answer).PerformClick())
    End Sub

    Public Sub Click(ByVal Form As Form, ByVal Name As String)
        OnForm(Form, Sub() Find(Of Button)(Form, Name).PerformClick())
    End Sub

    ''' Selects the row of a list whose first column has the given text.
    Public Sub SelectRow(ByVal Form As Form, ByVal List As String, ByVal Text As String)
        OnForm(Form, Sub()
                         For Each Item As ListViewItem In Find(Of ListView)(Form, List).Items
                             Item.Selected = Item.Text = Text
                         Next
                     End Sub)
    End Sub

    ''' Writes a session file for the character, pointing at the game server stand-in, and returns its path.
    Public Function WriteSalFile(ByVal Character As String) As String
        Dim SalPath As String = Path.Combine(Scratch, Character & ".sal")
        File.WriteAllText(SalPath, "GAME=STORM" & vbLf & "GAMECODE=DR" & vbLf & "GAMEHOST=localhost" & vbLf & "GAMEPORT=" & GameServer.Port & vbLf & "KEY=0123abcd" & vbLf)
        Return SalPath
    End Function

    ''' Fills in BLSGE's first page and goes on to the game page.
    Public Sub EnterLogin(ByVal Window As BLSGE, ByVal Username As String, ByVal Password As String)
        OnForm(Window, Sub()
                           Find(Of TextBox)(Window, "txtUsername").Text = Username
                           Find(Of TextBox)(Window, "txtPassword").Text = Password
                       End Sub)
        Click(Window, "btnNext")
    End Sub

    ''' Logs in through all of BLSGE's pages with the stand-in account.
    Public Sub LogInWithBLSGE(ByVal Window As BLSGE, ByVal Wizard As Boolean)
        EnterLogin(Window, "tester", "secret")
        SelectRow(Window, "lsvGames", "DR")
        Click(Window, "btnNext")
        SelectRow(Window, "lsvChars", "Bob")
        OnForm(Window, Sub() Find(Of RadioButton)(Window, If(Wizard, "rdbWizard", "rdbStormFront")).Checked = True)
        Click(Window, "btnNext")
    End Sub
End Module

''' <summary>
''' One run of the program: in this process, BlackLightning.New with its options and then Run on a
''' thread of its own; or, where it loads plugins into AppDomains of their own, which take their
''' files from the executable's folder, BlackLightning.exe in a process of its own.
''' </summary>
Friend Class Session
    Public ReadOnly BL As BlackLightning.BlackLightning
    Public ReadOnly Started As Date = Date.Now
    Private _Process As Process

    ''' Plugins are looked up in the current folder, which holds the program's files.
    Shared Sub New()
        Directory.SetCurrentDirectory(Harness.Output)
    End Sub

    Public Sub New(ByVal LauncherPath As String, ByVal Args As String())
        Dim Created As BlackLightning.BlackLightning = Nothing
        Dim Ready As New ManualResetEvent(False)
        Dim Runner As New Thread(Sub()
                                     Created = New BlackLightning.BlackLightning
                                     Dim Launcher As TelroVik.Configuration.Option = Created.Options.GetOption("Launcher Path")
                                     Launcher.Value = LauncherPath
                                     Launcher.ApplyNewValue()
                                     Instances.Add(Created)
                                     Ready.Set()
                                     Created.Run(Args)
                                 End Sub)
        Runner.SetApartmentState(ApartmentState.STA)
        Runner.IsBackground = True
        Runner.Start()
        Ready.WaitOne()
        BL = Created
    End Sub

    ''' The launcher is a harmless program; the test plays the front end it would start.
    Public Sub New(ByVal ParamArray Args As String())
        Me.New("/bin/true", Args)
    End Sub

    Private Sub New(ByVal Process As Process)
        _Process = Process
    End Sub

    ''' Starts BlackLightning.exe, whose computer options point the Launcher Path at a harmless program.
    Public Shared Function Spawn(ByVal ParamArray Args As String()) As Session
        ' The program runs one instance at a time: one that a failed test left running goes first.
        If _Last IsNot Nothing AndAlso Not _Last.HasExited Then _Last.Kill()
        File.WriteAllText(Output & "BlackLightning.options", "<options name=""Black Lightning""><option name=""Launcher Path"" value=""/bin/true"" /></options>")
        _Last = Start(Args)
        Return New Session(_Last)
    End Function

    ''' Starts BlackLightning.exe, leaving one that runs as it is.
    Public Shared Function Start(ByVal ParamArray Args As String()) As Process
        Dim Info As New ProcessStartInfo("mono", """" & Output & "BlackLightning.exe"" " & String.Join(" ", Args))
        Info.UseShellExecute = False
        Info.WorkingDirectory = Output
        Return Process.Start(Info)
    End Function

    Private Shared _Last As Process

    ''' Closes a window of the program, which ends its login, and waits until the program has stopped.
    Public Sub Close(ByVal Window As Form)
        OnForm(Window, Sub() Window.Close())
        WaitForStop()
    End Sub

    ''' Waits until the program has stopped.
    Public Sub WaitForStop()
        If _Process IsNot Nothing Then
            WaitUntil(Function() _Process.HasExited, "the program to stop")
        Else
            WaitUntil(Function() Not Instances.Contains(BL), "the program to stop")
        End If
    End Sub
End Class

''' <summary>
''' Plays the front end that the launcher starts: it connects where the program's copy of the
''' session file points, handshakes, sends commands and reads what arrives.
''' </summary>
Friend Class FrontEndClient
    Private _Session As Session
    Private _Client As TcpClient
    Private _Received As New Text.StringBuilder
    Private _Read As Integer = 0

    Public Sub New(ByVal Session As Session, ByVal Character As String)
        _Session = Session
        Dim SalPath As String = Path.Combine(Path.GetTempPath(), Character & ".sal")
        Dim Sal As SalFile = Nothing
        WaitUntil(Function()
                      If Not File.Exists(SalPath) OrElse File.GetLastWriteTime(SalPath) < Session.Started Then Return False
                      Sal = SalFile.Load(SalPath)
                      Return Sal.Key IsNot Nothing
                  End Function, "the launcher's session file")
        _Client = New TcpClient("127.0.0.1", Sal.GamePort)
        Dim Reader As New Thread(Sub()
                                     Dim Buffer(1023) As Byte
                                     Try
                                         Dim Size As Integer = _Client.GetStream().Read(Buffer, 0, Buffer.Length)
                                         While Size > 0
                                             SyncLock _Received
                                                 _Received.Append(Text.Encoding.ASCII.GetString(Buffer, 0, Size))
                                             End SyncLock
                                             Size = _Client.GetStream().Read(Buffer, 0, Buffer.Length)
                                         End While
                                     Catch ex As IOException
                                     Catch ex As ObjectDisposedException
                                     End Try
                                 End Sub)
        Reader.IsBackground = True
        Reader.Start()
        Write(Sal.Key & vbLf & "FE:TEST" & vbLf)
        WaitFor("Your key is")
    End Sub

    Private Sub Write(ByVal Data As String)
        Dim Bytes As Byte() = Text.Encoding.ASCII.GetBytes(Data)
        _Client.GetStream().Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' Sends a command as the front end does.
    Public Sub Command(ByVal Line As String)
        Write("<c>" & Line & vbLf)
    End Sub

    ''' Waits until the text arrives, and returns what arrived up to its end.
    Public Function WaitFor(ByVal Expected As String) As String
        Dim Result As String = Nothing
        WaitUntil(Function()
                      SyncLock _Received
                          Dim Index As Integer = _Received.ToString().IndexOf(Expected, _Read)
                          If Index < 0 Then Return False
                          Result = _Received.ToString(_Read, Index + Expected.Length - _Read)
                          _Read = Index + Expected.Length
                          Return True
                      End SyncLock
                  End Function, """" & Expected & """" & " after: " & _Received.ToString(_Read, _Received.Length - _Read))
        Return Result
    End Function

    ''' Sends a command and returns what arrives up to the expected text.
    Public Function Ask(ByVal Line As String, ByVal Expected As String) As String
        Command(Line)
        Return WaitFor(Expected)
    End Function

    ''' Closes the front end, which stops the program where it was the last.
    Public Sub Close()
        Disconnect()
        _Session.WaitForStop()
    End Sub

    Public Sub Disconnect()
        _Client.Close()
    End Sub
End Class
