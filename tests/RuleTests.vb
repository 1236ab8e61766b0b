Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit
Imports BlackLightning
Imports BlackLightning.PluginLib
Imports BlackLightning.PluginLib.LoginClients
Imports BlackLightning.PluginLib.Modules
Imports BlackLightning.PluginLib.Modules.Packets
Imports BlackLightning.PluginLib.Modules.Packets.StormFront
Imports TelroVik.Configuration

''' <summary>The rules that the relay, the logins and the options rest on.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Handler does nothing; it only supplies distinct objects that the registry hands back,
    ''' compared by identity.
    ''' </summary>
    Private Class Handler
        Implements IPacketHandler
        Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage
        Public Event SendPacket As SendPacketEventHandler Implements IPacketHandler.SendPacket
        Public Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
        End Sub
        Public Sub HandlePacket(ByRef Packet As BLPacket) Implements IPacketHandler.HandlePacket
        End Sub
    End Class

    <Fact>
    Public Sub RegistryGivesMatchingHandlersInPriorityOrder()
        Dim Registry As New PacketRegistry
        Dim Late As New Handler, Early As New Handler, OtherWay As New Handler, OtherText As New Handler
        ' Late is registered before Early, so the order of results shows that priority wins over
        ' registration order.
        Registry.Register(Late, New BLPacketFilter(Program.FrontEnd, Program.GameServer), Priority.Late, False)
        Registry.Register(Early, New BLPacketFilter(Program.FrontEnd, Program.GameServer), Priority.Early, False)
        ' The last two handlers are registered at First, but neither matches this packet: one
        ' filters the opposite direction and the other filters the text "north".
        Registry.Register(OtherWay, New BLPacketFilter(Program.GameServer, Program.FrontEnd), Priority.First, False)
        Registry.Register(OtherText, New RawBLPacketFilter(Program.FrontEnd, Program.GameServer, "north"), Priority.First, False)
        Dim Packet As New RawBLPacket(Program.FrontEnd, Program.GameServer, "look")
        Dim Query As RegistrationQuery = Registry.Query(Packet)
        Assert.Same(Early, Query.GetNext(Packet).Object)
        Assert.Same(Late, Query.GetNext(Packet).Object)
        ' Once every matching handler has been returned, GetNext gives Nothing.
        Assert.Null(Query.GetNext(Packet))
        ' After Unregister, a fresh query no longer yields Early.
        Registry.Unregister(Early)
        Query = Registry.Query(Packet)
        Assert.Same(Late, Query.GetNext(Packet).Object)
    End Sub

    <Fact>
    Public Sub StormFrontCommandsAreParsed()
        ' The leading "@" sends the command to the program rather than the game, and the quoted "a
        ' b" stays one argument with its quotes removed.
        Dim Command As SFCommandPacket = SFCommandPacket.Parse(Program.FrontEnd, "<c>@about ""a b"" c" & vbLf)
        Assert.Equal(Program.BlackLightning, Command.Destination)
        Assert.Equal("about", Command.Command)
        Assert.Equal(New String() {"a b", "c"}, Command.Arguments)
        Assert.Equal(Program.GameServer, SFCommandPacket.Parse(Program.FrontEnd, "<c>look" & vbLf).Destination)
        ' Text without the "<c>" prefix is not a command, so Parse gives Nothing.
        Assert.Null(SFCommandPacket.Parse(Program.FrontEnd, "look" & vbLf))

        ' "@bob" is taken as the target, ":quietly" as the tone, and the rest as the text;
        ' CreateOutput rebuilds the line without its trailing newline.
        Dim Speech As SFSpeechCommandPacket = SFSpeechCommandPacket.Parse(Program.FrontEnd, "<c>say @bob :quietly hi there" & vbLf)
        Assert.Equal("bob", Speech.Target)
        Assert.Equal("quietly", Speech.Tone)
        Assert.Equal("hi there", Speech.Text)
        Assert.Equal("<c>say @bob :quietly hi there", Speech.CreateOutput())
        Assert.Null(SFSpeechCommandPacket.Parse(Program.FrontEnd, "<c>look" & vbLf))
    End Sub

    <Fact>
    Public Sub FiltersAndErrorReportsBearWhatAPacketLacks()
        Dim Plain As SFSpeechCommandPacket = SFSpeechCommandPacket.Parse(Program.FrontEnd, "<c>say hi" & vbLf)
        Dim Anything As New Regex(".*")
        ' ".*" would match an empty string, so each False shows that a part the packet lacks fails
        ' its filter instead of being read as empty.
        Assert.False(New SpeechCommandPacketFilter(Program.FrontEnd, Program.GameServer) With {.TargetRegex = Anything}.DynamicMatch(Plain))
        Assert.False(New SpeechCommandPacketFilter(Program.FrontEnd, Program.GameServer) With {.ToneRegex = Anything}.DynamicMatch(Plain))
        Assert.False(New SpeechCommandPacketFilter(Program.FrontEnd, Program.GameServer) With {.StyleRegex = Anything}.DynamicMatch(Plain))
        Assert.False(New SpeechCommandPacketFilter(Program.FrontEnd, Program.GameServer) With {.LanguageRegex = Anything}.DynamicMatch(Plain))
        Assert.False(New SpeechCommandPacketFilter(Program.FrontEnd, Program.GameServer) With {.ThrowRegex = Anything}.DynamicMatch(Plain))

        ' An exception that was never thrown has no stack trace.
        Dim Report As String = New ExceptionPacket(New InvalidOperationException("outer", New FormatException("inner"))).CreateOutput()
        ' Both the outer and the inner message appear, so the report follows InnerException.
        Assert.Contains("Message: outer", Report)
        Assert.Contains("Message: inner", Report)
    End Sub

    <Fact>
    Public Sub ConnectionsSendConcurrentTextWholeAndFindASplitTerminator()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint.
        Dim Listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Client As New TelroVik.Net.Connection
        Client.Connect(IPAddress.Loopback, DirectCast(Listener.LocalEndpoint, IPEndPoint).Port)
        Dim Server As Sockets.Socket = Listener.AcceptSocket()
        ' The ten-second receive timeout makes a missing byte fail the test instead of hanging it.
        Server.ReceiveTimeout = 10000
        ' Four threads each send 20000 copies of one letter, from "a" to "d", at the same time on
        ' the same connection.
        Dim Senders As List(Of Thread) = Enumerable.Range(0, 4).Select(Function(I) New Thread(Sub() Client.Send(New String(ChrW(AscW("a"c) + I), 20000)))).ToList()
        Senders.ForEach(Sub(Sender) Sender.Start())
        Dim Received As New Text.StringBuilder, Buffer(4095) As Byte
        ' The loop reads until 4 × 20000 = 80000 ASCII bytes have arrived.
        While Received.Length < 80000
            Received.Append(Text.Encoding.ASCII.GetString(Buffer, 0, Server.Receive(Buffer)))
        End While
        Assert.True(Senders.All(Function(Sender) Sender.Join(10000)), "Every blocking send returns.")
        ' "(.)\1{19999}" matches a run of 20000 identical characters, so four matches in 80000
        ' characters mean no send was interleaved with another.
        Assert.Equal(4, Regex.Matches(Received.ToString(), "(.)\1{19999}").Count)

        Dim Packets As New List(Of String)
        Dim Reader As New TelroVik.Net.PacketConnection(Client, vbCrLf)
        AddHandler Reader.PacketReceived, Sub(Sender, e) Packets.Add(e.Packet.CreateOutput())
        ' The CRLF terminator is split across two reads: "one" plus CR, then LF plus "two" plus
        ' CRLF.
        Server.Send(Text.Encoding.ASCII.GetBytes("one" & vbCr))
        Reader.CheckForPackets()
        Server.Send(Text.Encoding.ASCII.GetBytes(vbLf & "two" & vbCrLf))
        Reader.CheckForPackets()
        ' Both packets are found, each keeping its CRLF in its output.
        Assert.Equal(New String() {"one" & vbCrLf, "two" & vbCrLf}, Packets)
        Server.Close()
        Client.Disconnect()
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub SessionFilesReadTheirCodesAndSurviveASave()
        ' These asserts expect GAME=PLAY to give the Wizard front end and GAMECODE=DR to give
        ' DragonRealms.
        Dim Sal As New SalFile("Bob", "GAME=PLAY" & vbCrLf & "GAMECODE=DR" & vbCrLf & "GAMEHOST=localhost" & vbCrLf & "GAMEPORT=4901" & vbCrLf & "KEY=abc" & vbCrLf)
        Assert.Equal(PluginLib.FrontEnd.Wizard, Sal.FrontEnd)
        Assert.Equal(Game.DragonRealms, Sal.Game)
        ' Save writes into the scratch folder and returns a path, and Load reads it back.
        Dim Copy As SalFile = SalFile.Load(Sal.Save(Scratch))
        Assert.Equal("Bob", Copy.Character)
        Assert.Equal(4901, Copy.GamePort)
        Assert.Equal("abc", Copy.Key)
        ' An unrecognized GAME value throws only when FrontEnd is read.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New SalFile("Bob", "GAME=NONE").FrontEnd)
    End Sub

    <Fact>
    Public Sub OptionValuesFallFromComputerToUserAndKeepTheirKey()
        Dim Loaded As New TelroVik.Xml.XmlTag("option", New Dictionary(Of String, String) From {{"name", "Next Tool"}, {"value", "computer"}})
        ' The loaded tag's value is given to the option under index 2.
        Dim NextTool As New [Option](Loaded, 2)
        NextTool.Initialize(New OptionInitializer(GetType(String), "", 2, 1))
        ' Index 1, which has no value of its own, reads the value loaded for index 2.
        Assert.Equal("computer", NextTool(1))

        Dim Password As New [Option]("Password")
        ' The "key" argument makes the saved value differ from the plain text, as the next asserts
        ' show.
        Password.Initialize(New OptionInitializer(GetType(String), "", Nothing, Nothing, False, False, "key", 2, 1))
        Password(1) = "secret"
        Password.ApplyNewValue(1)
        Dim Saved As TelroVik.Xml.XmlTag = Password.Save(1)
        Assert.NotEqual("secret", Saved.Attributes("value"))
        ' Loading the saved tag with the same key gives back the plain "secret".
        Dim Again As New [Option](Saved, 1)
        Again.Initialize(New OptionInitializer(GetType(String), "", Nothing, Nothing, False, False, "key", 2, 1))
        Assert.Equal("secret", Again.Value)
        ' Nothing was set at index 2, so there is nothing to save there.
        Assert.Null(Password.Save(2))

        ' Character data reads as the element's text.
        File.WriteAllText(Path.Combine(Scratch, "text.xml"), "<options><![CDATA[a < b]]></options>")
        ' The CDATA section is read as the element's text without being parsed as markup.
        Assert.Equal("a < b", New TelroVik.Xml.XmlFile(Path.Combine(Scratch, "text.xml")).RootTag.Text)
    End Sub

    <Fact>
    Public Sub OptionEventsCarryTheNewValueAndARemovedOptionLeavesItsSet()
        Dim Options As New OptionSet("Set")
        Dim First As New [Option]("First"), Second As New [Option]("Second")
        Options.AddOption(First)
        Options.AddOption(Second)
        First.Initialize(New OptionInitializer(GetType(String), "", 1))
        Dim Seen As New List(Of Object)
        ' Both handlers record NewValue, so Seen shows how many events fired and what each
        ' carried.
        AddHandler Options.OptionTemporaryValueChanged, Sub(Sender, e) Seen.Add(e.NewValue)
        AddHandler Options.OptionValueChanged, Sub(Sender, e) Seen.Add(e.NewValue)
        First.Value = "typed"
        ' Setting Value raises exactly one of the two events, carrying "typed".
        Assert.Equal(New Object() {"typed"}, Seen)
        Options.RemoveOption("First")
        ' Removing the first option makes the remaining one the set's default.
        Assert.Same(Second, Options.DefaultOption)
        First.ApplyNewValue()
        ' Applying a value on an option already removed from its set raises nothing through that
        ' set.
        Assert.Equal(1, Seen.Count)

        ' A value whose first setting was refused is unset both ways, so it has not changed.
        Dim Refused As New [Option]("Refused")
        ' Cancelling TemporaryValueChanging refuses every new temporary value.
        AddHandler Refused.TemporaryValueChanging, Sub(Sender, e) e.Cancel = True
        Refused(1) = "x"
        ' No value was set at index 1 before or after the refusal, so it reports no change.
        Assert.False(Refused.HasValueChanged(1))
    End Sub

    <Fact>
    Public Sub PluginVersionsMustLieBetweenTheEarliestAndTheProgram()
        Assert.True(BlackLightning.BlackLightning.IsVersionCompatible(New Version(1, 0, 0, 0)))
        Assert.True(BlackLightning.BlackLightning.IsVersionCompatible(New Version(0, 0, 0, 0)))
        Assert.False(BlackLightning.BlackLightning.IsVersionCompatible(New Version(0, 9, 0, 0)))
        Assert.False(BlackLightning.BlackLightning.IsVersionCompatible(New Version(1, 0, 0, 1)))
    End Sub
End Class
