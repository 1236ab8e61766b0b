Imports BlackLightning.PluginLib
Imports TelroVik.Net
Imports System.ComponentModel
Imports System.Security.Authentication

<Assembly: BlackLightning.PluginLib.LoginClients.BLLoginClient(GetType(BlackLightning.PluginLib.LoginClients.BLSGE))>
<Assembly: BlackLightning.PluginLib.LoginClients.BLLoginClient(GetType(BlackLightning.PluginLib.LoginClients.AutoLogin))>

Namespace BlackLightning.PluginLib.LoginClients
''' <summary>
''' Defines a Login client module.
''' </summary>
''' <remarks>
''' Login clients are used to initialize the connection
''' to either the game server or the proxy server.
''' </remarks>
<System.AttributeUsage(System.AttributeTargets.Assembly, AllowMultiple:=True)> _
Public Class BLLoginClientAttribute
  Inherits Attribute

  ''' <summary>
  ''' Create reads this Type from each assembly-level attribute and passes it to
  ''' Activator.CreateInstance, so it must name a class deriving from LoginClient that has a public
  ''' parameterless constructor.
  ''' </summary>
  Public Sub New(ByVal Type As Type)
    _Type = Type
  End Sub

  Private _Type As Type
  Public Property Type() As Type
    Get
      Return _Type
    End Get
    Set(ByVal value As Type)
      _Type = value
    End Set
  End Property

End Class

''' <summary>
''' Specifies a name for a login client.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Public Class LoginClientNameAttribute
  Inherits Attribute

  ''' <summary>
  ''' Create compares Name with the requested client name; a login client type without this
  ''' attribute is matched by its simple type name instead.
  ''' </summary>
  Public Sub New(ByVal Name As String)
    _Name = Name
  End Sub

  Private _Name As String
  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal value As String)
      _Name = value
    End Set
  End Property

End Class


''' <summary>
''' Base form for login clients. Each protocol step is a blocking method over one shared Connection,
''' with three wrappers: a Begin/End pair built on delegate BeginInvoke, and a Background method
''' whose result comes back through a matching ...Completed event. Subclasses supply Login(Args),
''' HandleMessage and GetProperty. The connection carries one request and its reply at a time, so a
''' caller should let each step finish before starting the next. A typical order is Connect, then
''' Login, then the game and character queries.
''' </summary>
Public MustInherit Class LoginClient
  Inherits Form
  Implements ILoginClient
  Implements IMessageHandler

  ''' <summary>
  ''' The login server's host; the environment variable BLACKLIGHTNING_LOGIN_SERVER names another.
  ''' </summary>
  Public Shared ReadOnly LoginServerHost As String = If(Environment.GetEnvironmentVariable("BLACKLIGHTNING_LOGIN_SERVER"), "eaccess.play.net")
  ''' <summary>
  ''' Port used with LoginServerHost by every Connect call.
  ''' </summary>
  Public Const LoginServerPort As Integer = 7900

  Public Const TermsURL As String = "http://www.play.net/playdotnet/simu_policy.asp"

#Region "Delegates"

  ''' <summary>
  ''' Private delegate types; each one matches a blocking method, so its BeginInvoke runs that
  ''' method on a thread-pool thread and its EndInvoke returns the result.
  ''' </summary>
  Private Delegate Function AuthenticateDelegate(ByVal Username As String, ByVal EncryptedPassword As String) As Dictionary(Of String, String)
  Private Delegate Sub ConnectDelegate()
  Private Delegate Sub DisconnectDelegate()
  Private Delegate Function GetAllGameTypesDelegate() As List(Of GameInfo)
  Private Delegate Function GetCharacterListDelegate() As CharacterList
  Private Delegate Function GetEncryptionKeyDelegate() As String
  Private Delegate Function GetGameListDelegate() As List(Of GameInfo)
  Private Delegate Function GetGameTypeDelegate(ByVal GameCode As String) As GameType
  Private Delegate Function GetSalFileDelegate(ByVal CharacterCode As String, ByVal CharacterName As String, ByVal Client As FrontEnd) As SalFile
  Private Delegate Function GetSubscriptionDelegate(ByVal GameCode As String) As Subscription
  Private Delegate Function LoginDelegate(ByVal Username As String, ByVal Password As String) As Dictionary(Of String, String)
  Private Delegate Function SelectGameDelegate(ByVal GameCode As String) As GameInfo

#End Region ' Delegates

#Region "Private Variables"

  ''' <summary>
  ''' One connection per instance, created in the constructor. Every command in this class goes
  ''' through it, so it holds the session state that commands depend on, such as whether a login has
  ''' already been done.
  ''' </summary>
  Private _Connection As Connection = Nothing
  ''' <summary>
  ''' Holds each running BackgroundWorker so it stays referenced until its completion handler
  ''' removes it.
  ''' </summary>
  Private _Workers As List(Of BackgroundWorker) = Nothing

#End Region ' Private Variables

#Region "Constructors"

  ' Default constructor
  Protected Sub New()
    MyBase.New()
    _Connection = New Connection
    ' Set once here, before any Connect, so every operation in this class runs against a
    ' connection in blocking mode.
    _Connection.Blocking = True
    _Workers = New List(Of BackgroundWorker)
  End Sub

  ''' <summary>
  ''' Creates the login client named ClientName, by its LoginClientName or else its type name,
  ''' from the BLLoginClient attributes of the program ("PluginLib") or of a loaded plugin.
  ''' </summary>
  Friend Shared Function Create(ByVal PluginName As String, ByVal ClientName As String, ByVal PluginManager As Global.BlackLightning.PluginManager) As LoginClient
    ' Chooses the assembly to search: this library's own assembly for the name "PluginLib", or
    ' else the file of a plugin that the PluginManager already knows. Any other name, or a missing
    ' PluginManager, ends in LoadException.
    Dim ClientAssembly As System.Reflection.Assembly
    If PluginName = "PluginLib" Then
      ClientAssembly = GetType(LoginClient).Assembly
    ElseIf PluginManager IsNot Nothing AndAlso PluginManager.GetPlugin(PluginName) IsNot Nothing Then
      ' The path is ApplicationPath and the plugin's Filename joined by plain concatenation, with
      ' no separator added between them.
      ClientAssembly = System.Reflection.Assembly.LoadFrom(Global.BlackLightning.BlackLightning.ApplicationPath & PluginManager.GetPlugin(PluginName).Filename)
    Else
      Throw New LoadException("The plugin '" & PluginName & "' is not loaded.")
    End If
    ' Only assembly-level BLLoginClient attributes are searched, in the order reflection returns
    ' them. The first type whose name matches wins, so with duplicate names the later types are
    ' never reached.
    For Each Attribute As BLLoginClientAttribute In ClientAssembly.GetCustomAttributes(GetType(BLLoginClientAttribute), False)
      Dim Names As Object() = Attribute.Type.GetCustomAttributes(GetType(LoginClientNameAttribute), False)
      ' Uses the name from the LoginClientName attribute when the type has one, and the type's
      ' simple name when it does not. For example, a class AutoLogin with no LoginClientName
      ' attribute matches the ClientName "AutoLogin".
      If If(Names.Length = 0, Attribute.Type.Name, DirectCast(Names(0), LoginClientNameAttribute).Name) = ClientName Then
        ' CreateInstance needs a public parameterless constructor. DirectCast throws
        ' InvalidCastException if the registered type does not derive from LoginClient.
        Return DirectCast(Activator.CreateInstance(Attribute.Type), LoginClient)
      End If
    Next
    ' Reached when no attribute matches, including the case of an assembly that declares no
    ' BLLoginClient attributes at all.
    Throw New LoadException("The plugin '" & PluginName & "' has no login client named '" & ClientName & "'.")
  End Function

#End Region ' Constructors

#Region "Properties"

  ''' <summary>
  ''' Gets a value indicating whether the login client is connected.
  ''' </summary>
  Protected ReadOnly Property Connected() As Boolean
    Get
      ' Reports the state of the shared connection as it is now, with nothing cached in this
      ' class.
      Return _Connection.Connected
    End Get
  End Property

#End Region ' Properties

#Region "Methods - Connect/Disconnect"

  ''' <summary>
  ''' Connects to the server.
  ''' </summary>
  Protected Sub Connect()
    ' Runs on the calling thread and blocks until the connection call returns; its exceptions pass
    ' straight to the caller.
    _Connection.Connect(LoginServerHost, LoginServerPort)
  End Sub

  ''' <summary>
  ''' Connects to the server.
  ''' </summary>
  Protected Function BeginConnect(ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    ' Runs Connect on a thread-pool thread; Callback, if given, is called on that thread. The
    ' returned IAsyncResult must be passed to EndConnect.
    Return New ConnectDelegate(AddressOf Connect).BeginInvoke(Callback, AsyncState)
  End Function

  ''' <summary>
  ''' Completes an asynchronous connection.
  ''' </summary>
  ''' <param name="Result">
  ''' The result of the asynchronous call which initiated the operation.
  ''' </param>
  Protected Sub EndConnect(ByVal Result As IAsyncResult)
    ' Result must come from BeginConnect: for any other object, or a result from another delegate
    ' type, TryCast gives Nothing and the call fails with NullReferenceException. EndInvoke waits
    ' for Connect to finish and rethrows any exception it raised.
    TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, ConnectDelegate).EndInvoke(Result)
  End Sub

  ''' <summary>
  ''' Connects to the server on a background thread.
  ''' </summary>
  ''' <seealso cref="ConnectCompleted"/>
  Protected Sub BackgroundConnect()
    ' A fresh worker is created for each call, so two overlapping Background calls run at the same
    ' time against the same connection.
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundConnect
    AddHandler Worker.RunWorkerCompleted, AddressOf OnConnectCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    ' DoWork runs on a pool thread. RunWorkerCompleted is posted to the synchronization context
    ' that was current here, so a call made from this form's UI thread gets ConnectCompleted on
    ' that UI thread.
    Worker.RunWorkerAsync()
  End Sub

  ''' <summary>
  ''' Handlers get the worker's RunWorkerCompletedEventArgs unchanged. An exception from Connect
  ''' shows up in e.Error, and reading e.Result in that case rethrows it.
  ''' </summary>
  Protected Event ConnectCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundConnect(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    Connect()
  End Sub

  Private Sub OnConnectCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    ' The event is raised before the worker is removed, so the worker stays referenced while every
    ' handler runs. TryCast gives Nothing for a sender that is not a worker, and List.Remove then
    ' removes nothing.
    RaiseEvent ConnectCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

  ''' <summary>
  ''' Follows the same Begin/End/Background pattern as Connect, built around the connection's
  ''' Disconnect.
  ''' </summary>
  Protected Sub Disconnect()
    _Connection.Disconnect()
  End Sub

  Protected Function BeginDisconnect(ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New DisconnectDelegate(AddressOf Disconnect).BeginInvoke(Callback, AsyncState)
  End Function

  ''' <summary>
  ''' Accepts only a result from BeginDisconnect, for the same cast reason as EndConnect.
  ''' </summary>
  Protected Sub EndDisconnect(ByVal Result As IAsyncResult)
    TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, DisconnectDelegate).EndInvoke(Result)
  End Sub

  Protected Sub BackgroundDisconnect()
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundDisconnect
    AddHandler Worker.RunWorkerCompleted, AddressOf OnDisconnectCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync()
  End Sub

  Protected Event DisconnectCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundDisconnect(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    Disconnect()
  End Sub

  Private Sub OnDisconnectCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent DisconnectCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Connect/Disconnect

#Region "Methods - Send Command"

  ''' <summary>
  ''' Sends a single request and reads a single reply. The parameters are joined with tabs and ended
  ''' with LF, so SendCommand("F", "X") sends "F&lt;TAB&gt;X&lt;LF&gt;". Each field should therefore
  ''' contain no tab or LF, or the server would see more fields than were passed.
  ''' </summary>
  Protected Function SendCommand(ByVal ParamArray Params() As String) As String()
    Dim Command As String = String.Join(vbTab, Params) & vbLf
    _Connection.Send(Command)
    Dim Value As String = _Connection.Receive
    ' Drops the last character of the reply, taken to be its LF. An empty reply makes the length
    ' -1, and Substring then throws ArgumentOutOfRangeException.
    Value = Value.Substring(0, Value.Length - 1) ' Kill off the ending LF

    ' Splits the reply at every tab; a reply "A<TAB>B" becomes {"A", "B"}. The parsers below index
    ' into this array by position, so the position of each field is fixed by the command.
    Return Value.Split(ControlChars.Tab)
  End Function

#End Region ' Methods - Send Command

#Region "Methods - Get Encryption Key"

  ''' <summary>
  ''' Sends "K" and returns field 0 of the reply, which is the whole reply when it contains no tab.
  ''' Login passes this value to EncryptPassword as the key.
  ''' </summary>
  Protected Function GetEncryptionKey() As String
    Dim Result() As String = SendCommand("K")
    Return Result(0)
  End Function

  Protected Function BeginGetEncryptionKey(ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetEncryptionKeyDelegate(AddressOf GetEncryptionKey).BeginInvoke(Callback, AsyncState)
  End Function

  Protected Function EndGetEncryptionKey(ByVal Result As IAsyncResult) As String
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetEncryptionKeyDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetEncryptionKey()
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetEncryptionKey
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetEncryptionKeyCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync()
  End Sub

  Protected Event GetEncryptionKeyCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetEncryptionKey(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    ' The key becomes e.Result. If GetEncryptionKey throws, BackgroundWorker catches the exception
    ' and passes it on as e.Error of the completed event.
    e.Result = GetEncryptionKey()
  End Sub

  Private Sub OnGetEncryptionKeyCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetEncryptionKeyCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get Encryption Key

#Region "Methods - Authenticate/Login"

  ''' <summary>
  ''' Key must be at least as long as Password, or Key.Chars throws IndexOutOfRangeException. An
  ''' empty Password yields an empty string, because Dim with upper bound -1 makes an empty array.
  ''' </summary>
  Protected Function EncryptPassword(ByVal Password As String, ByVal Key As String) As String
    Dim ReturnValue(Password.Length() - 1) As Char
    For I As Integer = 0 To Password.Length() - 1
      ' Each character is XORed with the key character at the same position. Example: password 'A'
      ' (65) with key 'B' (66) gives 3. With key 'a' (97) it gives 32, and the next step raises
      ' that to 96.
      ReturnValue(I) = ChrW(AscW(Password.Chars(I)) Xor AscW(Key.Chars(I)))

      ' When the key character's code is 96 ("`") or higher, 64 is added to the XOR result. Lower
      ' key characters leave the XOR result unchanged, as in the 'B' case above.
      If Not (Key.Chars(I) < "`"c) Then
        ReturnValue(I) = ChrW(AscW(ReturnValue(I)) + 64)
      End If
    Next

    Return (New String(ReturnValue))
  End Function

  ''' <summary>
  ''' Sends "A" with the username and the already-encrypted password, then decides the outcome from
  ''' field 2 of the reply. A reply with fewer than three fields throws IndexOutOfRangeException
  ''' before any status is checked.
  ''' </summary>
  Protected Function Authenticate(ByVal Username As String, ByVal EncryptedPassword As String) As Dictionary(Of String, String)
    Dim Result() As String = SendCommand("A", Username, EncryptedPassword)

    Select Case Result(2)
      Case "NORECORD"
        Throw New AuthenticationException("Unknown username: " & Username)
      Case "PASSWORD"
        Throw New AuthenticationException("Invalid password for username: " & Username)
      Case "KEY"
        ' On "KEY", fields 3 and 4 are returned under the keys "key" and "owner"; the capacity of
        ' 2 fits exactly those two entries.
        Dim ReturnValue As Dictionary(Of String, String) = New Dictionary(Of String, String)(2)
        ReturnValue.Add("key", Result(3))
        ReturnValue.Add("owner", Result(4))
        Return ReturnValue
      Case Else
        ' Any status other than the three listed, empty or unexpected, ends in
        ' AuthenticationException.
        Throw New AuthenticationException("Unknown error during authentication")
    End Select
  End Function

  ''' <summary>
  ''' Runs Authenticate on a pool thread; the result must be passed to EndAuthenticate.
  ''' </summary>
  Protected Function BeginAuthenticate(ByVal Username As String, ByVal EncryptedPassword As String, ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New AuthenticateDelegate(AddressOf Authenticate).BeginInvoke(Username, EncryptedPassword, Callback, AsyncState)
  End Function

  Protected Function EndAuthenticate(ByVal Result As IAsyncResult) As Dictionary(Of String, String)
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, AuthenticateDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundAuthenticate(ByVal Username As String, ByVal EncryptedPassword As String)
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundAuthenticate
    AddHandler Worker.RunWorkerCompleted, AddressOf OnAuthenticateCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    ' Both arguments travel in a single object array; DoBackgroundAuthenticate unpacks them by
    ' position, so the order here must match the indexes used there.
    Worker.RunWorkerAsync(New Object() {Username, EncryptedPassword})
  End Sub

  Protected Event AuthenticateCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundAuthenticate(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    Dim Arg() As Object = TryCast(e.Argument, Object())
    e.Result = Authenticate(TryCast(Arg(0), String), TryCast(Arg(1), String))
  End Sub

  Private Sub OnAuthenticateCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent AuthenticateCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

  ''' <summary>
  ''' Makes three steps in one call. The key is fetched first, because it is an argument that is
  ''' evaluated before Authenticate runs; then the password is encrypted; then the "A" command is
  ''' sent. All three use the same connection, so Connect must have completed first.
  ''' </summary>
  Protected Function Login(ByVal Username As String, ByVal Password As String) As Dictionary(Of String, String)
    Return Authenticate(Username, EncryptPassword(Password, GetEncryptionKey))
  End Function

  Protected Function BeginLogin(ByVal Username As String, ByVal Password As String, ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New LoginDelegate(AddressOf Login).BeginInvoke(Username, Password, Callback, AsyncState)
  End Function

  Protected Function EndLogin(ByVal Result As IAsyncResult) As Dictionary(Of String, String)
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, LoginDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundLogin(ByVal Username As String, ByVal Password As String)
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundLogin
    AddHandler Worker.RunWorkerCompleted, AddressOf OnLoginCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    ' The plain-text password is passed to the worker; encryption happens inside Login on the
    ' worker thread.
    Worker.RunWorkerAsync(New Object() {Username, Password})
  End Sub

  Protected Event LoginCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundLogin(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    Dim Arg() As Object = TryCast(e.Argument, Object())
    e.Result = Login(TryCast(Arg(0), String), TryCast(Arg(1), String))
  End Sub

  Private Sub OnLoginCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent LoginCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

  ''' <summary>
  ''' Each subclass must implement this as its login entry point for ILoginClient, returning the
  ''' SalFile for the chosen character.
  ''' </summary>
  Public MustOverride Function Login(ByVal Args() As String) As SalFile Implements ILoginClient.Login

#End Region ' Methods - Authenticate/Login

#Region "Methods - Get Game List"

  ''' <summary>
  ''' Sends "M" and reads the reply as field 0 followed by code/name pairs. A reply of 5 fields
  ''' gives capacity (5-1)\2 = 2, and the loop reads fields 1-2 and 3-4. A reply with an even number
  ''' of fields makes the last Result(I + 1) go past the end of the array and throw.
  ''' </summary>
  Protected Function GetGameList() As List(Of GameInfo)
    Dim Result() As String = SendCommand("M")

    Dim Games As List(Of GameInfo) = New List(Of GameInfo)((Result.Length - 1) \ 2)
    For I As Integer = 1 To Result.Length - 1 Step 2
      ' Only Code and Name are filled in here; Type, Subscription and WebSites stay unset until
      ' GetAllGameTypes or Merge provides them.
      Games.Add(New GameInfo(Result(I), Result(I + 1)))
    Next
    Return Games
  End Function

  Protected Function BeginGetGameList(ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetGameListDelegate(AddressOf GetGameList).BeginInvoke(Callback, AsyncState)
  End Function

  Protected Function EndGetGameList(ByVal Result As IAsyncResult) As List(Of GameInfo)
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetGameListDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetGameList()
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetGameList
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetGameListCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync()
  End Sub

  Protected Event GetGameListCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetGameList(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    e.Result = GetGameList()
  End Sub

  Private Sub OnGetGameListCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetGameListCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get Game List

#Region "Methods - Get Game Type"

  ' Returns the game type for the given game code.
  Protected Function GetGameType(ByVal GameCode As String) As GameType
    ' Sends "N" with the game code and looks only at field 1 of the reply.
    Dim ReturnValue() As String = SendCommand("N", GameCode)

    ' This is a substring search, so "PRODUCTION" anywhere in field 1 is enough to match. It is
    ' checked first, so a field containing both words returns Production.
    If (ReturnValue(1).IndexOf("PRODUCTION") >= 0) Then
      Return GameType.Production
    ElseIf (ReturnValue(1).IndexOf("DEVELOPMENT") >= 0) Then
      Return GameType.Development
    Else
      ' A reply with no tab also throws, because field 1 does not exist, but with
      ' IndexOutOfRangeException rather than ArgumentException.
      Throw New ArgumentException("Unknown game code: " & ReturnValue(1))
    End If
  End Function

  Protected Function BeginGetGameType(ByVal GameCode As String, ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetGameTypeDelegate(AddressOf GetGameType).BeginInvoke(GameCode, Callback, AsyncState)
  End Function

  Protected Function EndGetGameType(ByVal Result As IAsyncResult) As GameType
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetGameTypeDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetGameType(ByVal GameCode As String)
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetGameType
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetGameTypeCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync(GameCode)
  End Sub

  Protected Event GetGameTypeCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetGameType(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    e.Result = GetGameType(TryCast(e.Argument, String))
  End Sub

  Private Sub OnGetGameTypeCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetGameTypeCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get Game Type

#Region "Methods - Get All Game Types"

  ' Returns the production status for each game.
  Protected Function GetAllGameTypes() As List(Of GameInfo)
    ' Makes one "M" request and then one "N" request per game, all in sequence on the connection.
    ' An ArgumentException from any game stops the loop, and the partly filled list is lost.
    Dim GameInfo As List(Of GameInfo) = GetGameList()
    For Each GI As GameInfo In GameInfo
      ' Sets Type on the GameInfo objects already in the list, so the returned list holds the same
      ' objects that GetGameList created.
      GI.Type = GetGameType(GI.Code)
    Next
    Return GameInfo
  End Function

  Protected Function BeginGetAllGameTypes(ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetAllGameTypesDelegate(AddressOf GetAllGameTypes).BeginInvoke(Callback, AsyncState)
  End Function

  Protected Function EndGetAllGameTypes(ByVal Result As IAsyncResult) As List(Of GameInfo)
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetAllGameTypesDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetAllGameTypes()
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetAllGameTypes
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetAllGameTypesCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync()
  End Sub

  Protected Event GetAllGameTypesCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetAllGameTypes(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    e.Result = GetAllGameTypes()
  End Sub

  Private Sub OnGetAllGameTypesCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetAllGameTypesCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get All Game Types

#Region "Methods - Get Subscription"

  ''' <summary>
  ''' Sends "F" with the game code and maps field 1 of the reply to a Subscription value.
  ''' </summary>
  Protected Function GetSubscription(ByVal GameCode As String) As Subscription
    Dim ReturnValue() As String = SendCommand("F", GameCode)

    ' Only these six exact strings are recognized. Any other value falls through to the throw
    ' below, and "UNKNOWN" is the only one that maps to None.
    Select Case ReturnValue(1)
      Case "NORMAL" : Return Subscription.Normal
      Case "PREMIUM" : Return Subscription.Premium
      Case "NEW_TO_GAME" : Return Subscription.[New]
      Case "EXPIRED" : Return Subscription.Expired
      Case "TRIAL" : Return Subscription.Trial
      Case "UNKNOWN" : Return Subscription.None
    End Select

    Throw New ArgumentException("Unknown game code.")
  End Function

  Protected Function BeginGetSubscription(ByVal GameCode As String, ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetSubscriptionDelegate(AddressOf GetSubscription).BeginInvoke(GameCode, Callback, AsyncState)
  End Function

  Protected Function EndGetSubscription(ByVal Result As IAsyncResult) As Subscription
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetSubscriptionDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetSubscription(ByVal GameCode As String)
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetSubscription
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetSubscriptionCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync(GameCode)
  End Sub

  Protected Event GetSubscriptionCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetSubscription(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    e.Result = GetSubscription(TryCast(e.Argument, String))
  End Sub

  Private Sub OnGetSubscriptionCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetSubscriptionCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get Subscription

#Region "Methods - Select Game"

  ''' <summary>
  ''' Sends "G" with the game code, skips fields 0-4 of the reply, and reads every field after them
  ''' as name=value. The reply must have at least five fields, because a smaller count makes the
  ''' dictionary capacity negative and the constructor throws.
  ''' </summary>
  Protected Function SelectGame(ByVal GameCode As String) As GameInfo
    Dim Result() As String = SendCommand("G", GameCode)

    Dim Data As Dictionary(Of String, String) = New Dictionary(Of String, String)(Result.Length - 5)
    For I As Integer = 5 To Result.Length - 1
      ' Splits only at the first "=", so "a=b=c" stores name "a" with value "b=c". A field with no
      ' "=" gives a single-element array, and Temp(1) throws. A repeated name makes Data.Add throw
      ' ArgumentException.
      Dim Temp() As String = Result(I).Split(New Char() {"="c}, 2)
      Data.Add(Temp(0), Temp(1))
    Next

    ' Name stays Nothing in the result; Merge can copy it from the GetGameList entry that has the
    ' same code.
    Return New GameInfo(GameCode, Data)
  End Function

  Protected Function BeginSelectGame(ByVal GameCode As String, ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New SelectGameDelegate(AddressOf SelectGame).BeginInvoke(GameCode, Callback, AsyncState)
  End Function

  Protected Function EndSelectGame(ByVal Result As IAsyncResult) As GameInfo
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, SelectGameDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundSelectGame(ByVal GameCode As String)
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundSelectGame
    AddHandler Worker.RunWorkerCompleted, AddressOf OnSelectGameCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync(GameCode)
  End Sub

  Protected Event SelectGameCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundSelectGame(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    e.Result = SelectGame(TryCast(e.Argument, String))
  End Sub

  Private Sub OnSelectGameCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent SelectGameCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Select Game

#Region "Methods - Get Character List"

  Protected Function GetCharacterList() As CharacterList
    ' Don't cache the character list, it changes VERY frequently.
    Dim ReturnValue() As String = SendCommand("C")

    ' Fields 5 onward are key/value pairs. A reply of 9 fields gives capacity (9-5)\2 = 2 and the
    ' pairs 5-6 and 7-8. A repeated key makes Characters.Add throw ArgumentException.
    Dim Characters As Dictionary(Of String, String) = New Dictionary(Of String, String)((ReturnValue.Length - 5) \ 2)
    For I As Integer = 5 To ReturnValue.Length - 1 Step 2
      Characters.Add(ReturnValue(I), ReturnValue(I + 1))
    Next
    ' Fields 1 and 2 must be integers, or Integer.Parse throws FormatException. Fields 3 and 4
    ' become True only when they are exactly "1".
    Return (New CharacterList( _
      Integer.Parse(ReturnValue(1)), _
      Integer.Parse(ReturnValue(2)), _
      (ReturnValue(3) = "1"), _
      (ReturnValue(4) = "1"), _
      Characters))
  End Function

  Protected Function BeginGetCharacterList(ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetCharacterListDelegate(AddressOf GetCharacterList).BeginInvoke(Callback, AsyncState)
  End Function

  Protected Function EndGetCharacterList(ByVal Result As IAsyncResult) As CharacterList
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetCharacterListDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetCharacterList()
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetCharacterList
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetCharacterListCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    Worker.RunWorkerAsync()
  End Sub

  Protected Event GetCharacterListCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetCharacterList(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    e.Result = GetCharacterList()
  End Sub

  Private Sub OnGetCharacterListCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetCharacterListCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get Character List

#Region "Methods - Get Frontend"

  Protected Function GetSalFile(ByVal CharacterCode As String, ByVal CharacterName As String, ByVal Client As FrontEnd) As SalFile
    Dim ClientStr As String
    ' One FrontEnd value selects the "STORM" client string; every other value sends "PLAY".
    If Client = FrontEnd.StormFront Then
      ClientStr = "STORM"
    Else
      ClientStr = "PLAY"
    End If

    Dim ReturnValue() As String = SendCommand("L", CharacterCode, ClientStr)

    ' Rejoins fields 2 through the end with LF, turning the tab-separated reply into
    ' line-separated text. For example, 5 fields become "f2<LF>f3<LF>f4". Fields 0 and 1 are
    ' dropped, and a reply with fewer than two fields makes the count negative and throws.
    Return (New SalFile(CharacterName, String.Join(vbLf, ReturnValue, 2, ReturnValue.Length - 2)))
  End Function

  Protected Function BeginGetSalFile(ByVal CharacterCode As String, ByVal CharacterName As String, ByVal Client As FrontEnd, ByVal Callback As AsyncCallback, ByVal AsyncState As Object) As IAsyncResult
    Return New GetSalFileDelegate(AddressOf GetSalFile).BeginInvoke(CharacterCode, CharacterName, Client, Callback, AsyncState)
  End Function

  Protected Function EndGetSalFile(ByVal Result As IAsyncResult) As SalFile
    Return TryCast(TryCast(Result, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, GetSalFileDelegate).EndInvoke(Result)
  End Function

  Protected Sub BackgroundGetSalFile(ByVal CharacterCode As String, ByVal CharacterName As String, ByVal Client As FrontEnd)
    Dim Worker As New BackgroundWorker
    _Workers.Add(Worker)

    AddHandler Worker.DoWork, AddressOf DoBackgroundGetSalFile
    AddHandler Worker.RunWorkerCompleted, AddressOf OnGetSalFileCompleted
    Worker.WorkerReportsProgress = False
    Worker.WorkerSupportsCancellation = True

    ' The Client enum is boxed into the argument array; DoBackgroundGetSalFile unboxes it with
    ' DirectCast from the same position.
    Worker.RunWorkerAsync(New Object() {CharacterCode, CharacterName, Client})
  End Sub

  Protected Event GetSalFileCompleted As RunWorkerCompletedEventHandler

  Private Sub DoBackgroundGetSalFile(ByVal Sender As Object, ByVal e As DoWorkEventArgs)
    Dim Temp() As Object = TryCast(e.Argument, Object())
    e.Result = GetSalFile(TryCast(Temp(0), String), TryCast(Temp(1), String), DirectCast(Temp(2), FrontEnd))
  End Sub

  Private Sub OnGetSalFileCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    RaiseEvent GetSalFileCompleted(Me, e)
    _Workers.Remove(TryCast(Sender, BackgroundWorker))
  End Sub

#End Region ' Methods - Get Frontend

#Region "Methods - Handle Message"

  ''' <summary>
  ''' Each subclass must handle messages sent to it through IMessageHandler.
  ''' </summary>
  Public MustOverride Sub HandleMessage(ByVal Message As Message) Implements IMessageHandler.HandleMessage
  ''' <summary>
  ''' Each subclass must return the value of the requested LoginClientProperty.
  ''' </summary>
  Public MustOverride Function GetProperty(ByVal [Property] As LoginClientProperty) As Object Implements ILoginClient.GetProperty

#End Region ' Methods - Handle Message

#Region "Interface Message Senders"

  ''' <summary>
  ''' Every message that this class produces leaves through this event. With no handler attached,
  ''' RaiseEvent does nothing and the message is dropped.
  ''' </summary>
  Public Event SendMessage As SendMessageEventHandler Implements IMessageHandler.SendMessage

  Protected Sub OnSendMessage(ByVal e As SendMessageEventArgs)
    RaiseEvent SendMessage(Me, e)
  End Sub

  ''' <summary>
  ''' Wraps the message in event arguments and raises SendMessage synchronously on the calling
  ''' thread.
  ''' </summary>
  Protected Sub Send(ByVal M As Message)
    OnSendMessage(New SendMessageEventArgs(M))
  End Sub

  ''' <summary>
  ''' Each RegisterOption overload adds one more field to the RegisterOptionMessage it sends. All of
  ''' them go through Send, so registration only takes effect when some handler is listening to
  ''' SendMessage.
  ''' </summary>
  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly]))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ByVal Editor As Type)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor))
  End Sub

  Protected Sub RegisterOption(ByVal Name As String, ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ByVal Editor As Type, ByVal Converter As Type)
    Send(New RegisterOptionMessage(Name, ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor, Converter))
  End Sub

  ''' <summary>
  ''' Like the option calls above, these only send messages; no option state is kept in this class.
  ''' </summary>
  Protected Sub UnregisterOption(ByVal Name As String)
    Send(New UnregisterOptionMessage(Name))
  End Sub

  Protected Sub ChangeOptionValue(ByVal Name As String, ByVal Value As Object)
    Send(New ChangeOptionValueMessage(Name, Value))
  End Sub

  Protected Sub ShowOptions()
    Send(New ShowOptionsMessage())
  End Sub

#End Region ' Interface Message Senders

End Class

#Region "Classes"

''' <summary>
''' Collects what the protocol returns about one game: Code and Name from the "M" reply, Code and
''' WebSites from the "G" reply, and Type from "N". Merge combines the partial records for the same
''' game.
''' </summary>
Public Class GameInfo

  ''' <summary>
  ''' Used for the entries of the game list. Setting the Nullable fields to Nothing leaves them with
  ''' HasValue False.
  ''' </summary>
  Public Sub New(ByVal Code As String, ByVal Name As String)
    _Code = Code
    _Name = Name
    _Type = Nothing
    _Subscription = Nothing
    _WebSites = Nothing
  End Sub

  ''' <summary>
  ''' Used by SelectGame, so Name starts as Nothing here.
  ''' </summary>
  Public Sub New(ByVal Code As String, ByVal WebSites As Dictionary(Of String, String))
    _Code = Code
    _Name = Nothing
    _Type = Nothing
    _Subscription = Nothing
    _WebSites = WebSites
  End Sub

  Private _Code As String
  Public Property Code() As String
    Get
      Return _Code
    End Get
    Set(ByVal value As String)
      _Code = value
    End Set
  End Property

  Private _Name As String
  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal value As String)
      _Name = value
    End Set
  End Property

  ''' <summary>
  ''' Nullable, so "not yet queried" (HasValue False) can be told apart from any real GameType
  ''' value.
  ''' </summary>
  Private _Type As Nullable(Of GameType)
  Public Property Type() As Nullable(Of GameType)
    Get
      Return _Type
    End Get
    Set(ByVal value As Nullable(Of GameType))
      _Type = value
    End Set
  End Property

  ''' <summary>
  ''' Nothing until a caller sets it; the code in this class never assigns it from GetSubscription.
  ''' </summary>
  Private _Subscription As Nullable(Of Subscription)
  Public Property Subscription() As Nullable(Of Subscription)
    Get
      Return _Subscription
    End Get
    Set(ByVal value As Nullable(Of Subscription))
      _Subscription = value
    End Set
  End Property

  Private _WebSites As Dictionary(Of String, String)
  Public Property WebSites() As Dictionary(Of String, String)
    Get
      Return _WebSites
    End Get
    Set(ByVal value As Dictionary(Of String, String))
      _WebSites = value
    End Set
  End Property

  ''' <summary>
  ''' Copies each field from GI only when it is still unset here, so values already present are
  ''' never overwritten. WebSites takes GI's dictionary reference itself, so the two objects then
  ''' share one dictionary. A GI of Nothing throws NullReferenceException on the first line.
  ''' </summary>
  Public Sub Merge(ByVal GI As GameInfo)
    If (_Code Is Nothing AndAlso GI._Code IsNot Nothing) Then _Code = GI._Code
    If (_Name Is Nothing AndAlso GI._Name IsNot Nothing) Then _Name = GI._Name
    If (Not _Subscription.HasValue AndAlso GI._Subscription.HasValue) Then _Subscription = GI._Subscription
    If (Not _Type.HasValue AndAlso GI._Type.HasValue) Then _Type = GI._Type
    If (_WebSites Is Nothing AndAlso GI._WebSites IsNot Nothing) Then _WebSites = GI._WebSites
  End Sub

End Class

#End Region ' Classes

End Namespace
