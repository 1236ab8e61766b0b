Imports System.IO
Imports Xunit

''' <summary>The plugins, loaded with @load from the StormFront front end of a session file.</summary>
Public Class PluginTests
    ''' <summary>
    ''' Each test starts by spawning a session for the character "Bob" and connecting a front end
    ''' under that name, and each test ends by closing that client.
    ''' </summary>
    Private Shared Function Start() As FrontEndClient
        Return New FrontEndClient(Session.Spawn(WriteSalFile("Bob")), "Bob")
    End Function

    <Fact>
    Public Sub SamplePluginEchoes()
        Dim FrontEnd As FrontEndClient = Start()
        ' Waiting for the welcome line confirms the plugin is loaded before any @echo is sent.
        FrontEnd.Ask("@load SamplePlugin", "Welcome to the Sample Plugin.")
        ' A suppressed command goes no further: the game server never hears it.
        Dim Answer As String = FrontEnd.Ask("@echo hello world", "hello world") & FrontEnd.Ask("look", "The game heard: look")
        ' The two answers are joined so that the check covers all text received up to the game's
        ' reply to "look".
        Assert.DoesNotContain("The game heard: @echo", Answer)
        ' "@echo" with no argument is answered with the usage line for its one argument rather
        ' than an empty echo.
        FrontEnd.Ask("@echo", "string: The string to echo to the front end.")
        FrontEnd.Ask("@echo-on", "Echo all turned on.")
        ' With echo-all on, the reply is the whole command text "echo hi", not just its argument.
        FrontEnd.Ask("@echo hi", "echo hi")
        FrontEnd.Ask("@echo-off", "Echo all turned off.")
        Answer = FrontEnd.Ask("@echo bye", "bye") & FrontEnd.Ask("look", "The game heard: look")
        ' After echo-all is turned off, only the argument "bye" comes back, so "echo bye" must be
        ' absent.
        Assert.DoesNotContain("echo bye", Answer)
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub TimersExpireAndStop()
        Dim FrontEnd As FrontEndClient = Start()
        FrontEnd.Ask("@load SamplePlugin", "Welcome to the Sample Plugin.")
        ' Command is used rather than Ask because no single reply marks that the timer was
        ' created; the loop then expects timer 1 to expire exactly three times.
        FrontEnd.Command("@timer create 1 3 200")
        For I As Integer = 1 To 3
            FrontEnd.WaitFor("Timer Expired: 1")
        Next
        FrontEnd.Ask("@timer create 2 0 300", "Timer Expired: 2")
        ' Timer 2 is killed after its first expiry; the two sleeps, 300 and then 800 ms, give it
        ' time to fire again if the kill failed.
        FrontEnd.Command("@timer kill 2")
        Threading.Thread.Sleep(300)
        ' This "look" takes in text received during the first sleep, so the final check covers
        ' only what arrives during the second.
        FrontEnd.Ask("look", "The game heard: look")
        Threading.Thread.Sleep(800)
        Assert.DoesNotContain("Timer Expired", FrontEnd.Ask("look", "The game heard: look"))
        ' A non-numeric ID is refused with a message that names it.
        FrontEnd.Ask("@timer create x 1 1", "Invalid ID value: x")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub DevPluginLogsBothDirections()
        Dim FrontEnd As FrontEndClient = Start()
        Dim LogFile As String = Path.Combine(Harness.Scratch, "desktop", "x.txt")
        ' The log is deleted first so that a file left by an earlier run cannot satisfy the final
        ' comparison.
        File.Delete(LogFile)
        FrontEnd.Command("@load DevPlugin")
        FrontEnd.Ask("@dev log both x", "Now logging to 'x'.")
        FrontEnd.Ask("look", "The game heard: look")
        ' Both directions are listed for the log opened with "both".
        FrontEnd.Ask("@dev log list", "  x (incoming, outgoing)")
        FrontEnd.Ask("@dev log close x", "Log 'x' has been successfully closed.")
        ' Each direction gets its own prefix, and line ends are written as "(\n)". Outgoing "look"
        ' appears in its StormFront form "<c>look", and the incoming line keeps its carriage
        ' return before the marker.
        Assert.Equal("outgoing: <c>look(\n)" & vbLf & "incoming: The game heard: look" & vbCr & "(\n)" & vbLf, File.ReadAllText(LogFile))
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub PluginOptionsFollowTheirRules()
        Dim FrontEnd As FrontEndClient = Start()
        FrontEnd.Command("@load TestPlugin")
        ' These waits follow the order of OptionsPlugin's load handler: the reserved category is
        ' refused, changing and then unregistering the missing option each fail, and then Own is
        ' announced at "first" and at "second".
        FrontEnd.WaitFor("Error: The category 'Black Lightning' is reserved for internal use.")
        FrontEnd.WaitFor("Error: There is no registered option with the given name.")
        FrontEnd.WaitFor("Error: There is no registered option with the given name.")
        FrontEnd.WaitFor("Changed: Own = first")
        FrontEnd.WaitFor("Changed: Own = second")
        ' The program's own option can be neither taken over nor removed.
        FrontEnd.WaitFor("Error: The category 'Black Lightning' is reserved for internal use.")
        ' Unregistering the program's own option is refused with a different message from
        ' registering into the reserved category.
        FrontEnd.WaitFor("Error: Options in the category 'Black Lightning' are reserved for internal use.")
        FrontEnd.Close()
    End Sub

    <Fact>
    Public Sub UnloadSaysFarewellAndAMissingPluginIsTold()
        Dim FrontEnd As FrontEndClient = Start()
        FrontEnd.Ask("@load SamplePlugin", "Welcome to the Sample Plugin.")
        FrontEnd.Ask("@unload SamplePlugin", "Thanks for using the Sample Plugin.")
        FrontEnd.Command("@echo gone")
        ' After unloading, "@echo" has no handler, so "gone" must not come back before the game's
        ' reply.
        Assert.DoesNotContain("gone", FrontEnd.Ask("look", "The game heard: look"))
        ' The missing plugin is reported by its name with ".dll" appended.
        FrontEnd.Ask("@load NoSuchPlugin", "File does not exist: NoSuchPlugin.dll")
        ' "@load" with no argument gives its usage line.
        FrontEnd.Ask("@load", "plugin: the plugin to load")
        FrontEnd.Close()
    End Sub
End Class
