' Reads, holds and writes the key=value launch settings for one character's game session. Load
' takes the character name from the file name and passes the text to the parsing constructor,
' which fills the private fields. FrontEnd and Game translate the stored client and game codes to
' and from enum values. CreateGameEndPoint turns the host and port into a network endpoint. Save
' writes the fields back under the same keys so Load can read them again, while the character name
' lives only in the file name.
Imports BlackLightning.PluginLib.LoginClients
Imports BlackLightning.PluginLib.Modules
Imports System.IO
Imports System.Net

Namespace BlackLightning.PluginLib.LoginClients
    <Serializable()> _
    Public Class SalFile
        ''' <summary>
        ''' Reads the whole file as text and uses the name without its extension as the character,
        ''' so "saves\Bob.sal" yields Character "Bob". A missing file throws from OpenRead before
        ''' anything is parsed.
        ''' </summary>
        Public Shared Function Load(ByVal Filename As String) As SalFile
            Dim File As New FileInfo(Filename)
            Dim Reader As New StreamReader(File.OpenRead)
            Dim contents As String = Reader.ReadToEnd
            Reader.Close()

            Return New SalFile(Path.GetFileNameWithoutExtension(File.Name), contents)
        End Function
        ''' <summary>
        ''' Integer fields start as Nothing, which is 0 in Visual Basic, so a file lacking UPPORT or
        ''' GAMEPORT leaves that port at 0. String fields stay Nothing until their key is read.
        ''' </summary>
        Private _UpdatePort As Integer = Nothing
        Private _ClientCode As String = Nothing
        Private _ClientName As String = Nothing
        Private _ClientFilename As String = Nothing
        Private _GameCode As String = Nothing
        ''' <summary>
        ''' The actual server name to which to connect.
        ''' </summary>
        ''' <remarks></remarks>
        Private _GameHost As String = Nothing
        ''' <summary>
        ''' The actual port number to which to connect.
        ''' </summary>
        ''' <remarks></remarks>
        Private _GamePort As Integer = Nothing
        ''' <summary>
        ''' The unique key generated for the character that is logging on.
        ''' </summary>
        Private _Key As String = Nothing
        ''' <summary>
        ''' The name of the character to whom this salfile pertains.
        ''' </summary>
        Private _Character As String = Nothing

        ''' <summary>
        ''' Parses the text line by line. Both Windows and Unix line endings end up split on the
        ''' same character, and blank lines are skipped. Unknown names are ignored, and a repeated
        ''' name keeps its last value.
        ''' </summary>
        Public Sub New(ByVal Character As String, ByVal Contents As String)
            Me._Character = Character
            Contents = Contents.Replace(vbCrLf, vbLf)
            Dim Lines() As String = Contents.Split(ChrW(10))
            For Each Line As String In Lines
                If Line = String.Empty Then Continue For
                ' Only the text between the first and second '=' becomes the value, so "KEY=ab=c"
                ' stores "ab". A non-empty line with no '=' makes Pieces(1) throw
                ' IndexOutOfRangeException.
                Dim Pieces() As String = Line.Split("="c)
                Dim Name As String = Pieces(0)
                Dim Value As String = Pieces(1)
                Select Case Name
                    Case "UPPORT"
                        ' Int32.Parse throws FormatException when the port text is not a number,
                        ' which aborts construction; the same holds for GAMEPORT.
                        _UpdatePort = Int32.Parse(Value)
                    Case "GAME"
                        _ClientCode = Value
                    Case "FULLGAMENAME"
                        _ClientName = Value
                    Case "GAMEFILE"
                        _ClientFilename = Value
                    Case "GAMECODE"
                        _GameCode = Value
                    Case "GAMEHOST"
                        _GameHost = Value
                    Case "GAMEPORT"
                        _GamePort = Int32.Parse(Value)
                    Case "KEY"
                        _Key = Value
                End Select
            Next
        End Sub
        ''' <summary>
        ''' Copies all nine fields, including the character name, so later property sets on either
        ''' object do not affect the other.
        ''' </summary>
        Public Sub New(ByVal Source As SalFile)
            _UpdatePort = Source._UpdatePort
            _ClientCode = Source._ClientCode
            _ClientName = Source._ClientName
            _ClientFilename = Source._ClientFilename
            _GameCode = Source._GameCode
            _GameHost = Source._GameHost
            _GamePort = Source._GamePort
            _Key = Source._Key
            _Character = Source._Character
        End Sub
#Region "Properties"
        Public Property UpdatePort() As Integer
            Get
                Return _UpdatePort
            End Get
            Set(ByVal value As Integer)
                _UpdatePort = value
            End Set
        End Property
        Public Property ClientCode() As String
            Get
                Return _ClientCode
            End Get
            Set(ByVal value As String)
                _ClientCode = value
            End Set
        End Property
        ''' <summary>
        ''' "STORM" reads as StormFront, both "PLAY" and "WIZ" read as Wizard, and any other code,
        ''' including Nothing, throws. The setter always writes "WIZ" for Wizard, so a file read
        ''' with GAME=PLAY is saved as GAME=WIZ once FrontEnd has been set.
        ''' </summary>
        Public Property FrontEnd() As FrontEnd
            Get
                Select Case _ClientCode
                    Case "STORM"
                        Return PluginLib.FrontEnd.StormFront
                    Case "PLAY", "WIZ"
                        Return PluginLib.FrontEnd.Wizard
                    Case Else
                        Throw New ArgumentOutOfRangeException("Unrecognized front end code: " & _
                        _ClientCode)
                End Select
            End Get
            Set(ByVal value As FrontEnd)
                Select Case value
                    Case PluginLib.FrontEnd.StormFront
                        _ClientCode = "STORM"
                    Case PluginLib.FrontEnd.Wizard
                        _ClientCode = "WIZ"
                    Case Else
                        Throw New ArgumentOutOfRangeException("Unrecognized front end: " & _
                        value.ToString)
                End Select
            End Set
        End Property
        Public Property ClientName() As String
            Get
                Return _ClientName
            End Get
            Set(ByVal value As String)
                _ClientName = value
            End Set
        End Property
        Public Property ClientFilename() As String
            Get
                Return _ClientFilename
            End Get
            Set(ByVal value As String)
                _ClientFilename = value
            End Set
        End Property
        Public Property GameCode() As String
            Get
                Return _GameCode
            End Get
            Set(ByVal value As String)
                _GameCode = value
            End Set
        End Property
        ''' <summary>
        ''' "GS" and "GS3" both read as GemStone, but the setter writes "GS", so assigning GemStone
        ''' to a file that held GS3 changes the saved code. An unknown or missing code throws on
        ''' read.
        ''' </summary>
        Public Property Game() As Game
            Get
                Select Case _GameCode
                    Case "DR"
                        Return PluginLib.Game.DragonRealms
                    Case "DRF"
                        Return PluginLib.Game.DragonRealmsFallen
                    Case "DRX"
                        Return PluginLib.Game.DragonRealmsPlatinum
                    Case "DRDT"
                        Return PluginLib.Game.DragonRealmsDevelopment
                    Case "GS", "GS3"
                        Return PluginLib.Game.GemStone
                    Case "GSX"
                        Return PluginLib.Game.GemStonePlatinum
                    Case "GS4D"
                        Return PluginLib.Game.GemStoneDevelopment
                    Case "HX"
                        Return PluginLib.Game.AllianceOfHeroes
                    Case "HXD"
                        Return PluginLib.Game.AllianceOfHeroesDevelopment
                    Case "MO"
                        Return PluginLib.Game.ModusOperandi
                    Case "MOD"
                        Return PluginLib.Game.ModusOperandiDevelopment
                    Case Else
                        Throw New ArgumentOutOfRangeException("Unrecognized game code: " & _
                        _GameCode)
                End Select
            End Get
            Set(ByVal value As Game)
                Select Case value
                    Case PluginLib.Game.AllianceOfHeroes
                        _GameCode = "HX"
                    Case PluginLib.Game.AllianceOfHeroesDevelopment
                        _GameCode = "HXD"
                    Case PluginLib.Game.DragonRealms
                        _GameCode = "DR"
                    Case PluginLib.Game.DragonRealmsDevelopment
                        _GameCode = "DRDT"
                    Case PluginLib.Game.DragonRealmsFallen
                        _GameCode = "DRF"
                    Case PluginLib.Game.DragonRealmsPlatinum
                        _GameCode = "DRX"
                    Case PluginLib.Game.GemStone
                        _GameCode = "GS"
                    Case PluginLib.Game.GemStoneDevelopment
                        _GameCode = "GS4D"
                    Case PluginLib.Game.GemStonePlatinum
                        _GameCode = "GSX"
                    Case PluginLib.Game.ModusOperandi
                        _GameCode = "MO"
                    Case PluginLib.Game.ModusOperandiDevelopment
                        _GameCode = "MOD"
                    Case Else
                        Throw New ArgumentOutOfRangeException("Unrecognized game: " & _
                        value.ToString)
                End Select
            End Set
        End Property
        Public Property GameHost() As String
            Get
                Return _GameHost
            End Get
            Set(ByVal value As String)
                _GameHost = value
            End Set
        End Property
        Public Property GamePort() As Integer
            Get
                Return _GamePort
            End Get
            Set(ByVal value As Integer)
                _GamePort = value
            End Set
        End Property
        Public Property Key() As String
            Get
                Return _Key
            End Get
            Set(ByVal value As String)
                _Key = value
            End Set
        End Property
        Public Property Character() As String
            Get
                Return _Character
            End Get
            Set(ByVal value As String)
                _Character = value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Resolves GameHost through DNS on every call and pairs the first returned address with
        ''' GamePort. The call blocks during the lookup and throws if the host cannot be resolved.
        ''' </summary>
        Public Function CreateGameEndPoint() As IPEndPoint
            Return New IPEndPoint(Dns.GetHostEntry(GameHost).AddressList(0), GamePort)
        End Function
        ''' <summary>
        ''' Writes to Directory plus Character plus ".sal", creating or overwriting the file, and
        ''' returns that full path. The separator is added only when it is missing, so "saves" and
        ''' "saves\" both give "saves\Bob.sal" on Windows.
        ''' </summary>
        Public Function Save(ByVal Directory As String) As String
            If Not Directory.EndsWith(Path.DirectorySeparatorChar.ToString) Then Directory &= _
            Path.DirectorySeparatorChar.ToString
            Dim Filename As String = Directory & Character & ".sal"
            Dim File As New FileInfo(Filename)
            Dim Writer As New StreamWriter(File.Create)
            ' Keys use the names the parsing constructor reads, so their order does not matter. A
            ' field that is Nothing is written as "NAME=" and reads back as an empty string rather
            ' than Nothing.
            Writer.WriteLine("UPPORT=" & UpdatePort.ToString)
            Writer.WriteLine("GAME=" & ClientCode)
            Writer.WriteLine("GAMECODE=" & _GameCode)
            Writer.WriteLine("FULLGAMENAME=" & _ClientName)
            Writer.WriteLine("GAMEFILE=" & _ClientFilename)
            Writer.WriteLine("GAMEHOST=" & _GameHost)
            Writer.WriteLine("GAMEPORT=" & _GamePort.ToString)
            Writer.WriteLine("KEY=" & _Key)
            Writer.Close()
            Return Filename
        End Function
    End Class
End Namespace
