Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Lifetime
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Policy
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports TelroVik
Imports TelroVik.Configuration
Imports TelroVik.Net
Imports BlackLightning.PluginLib.LoginClients

Namespace BlackLightning
Friend Class BlackLightning
  Public Const BlackLightningOptionSetName As String = "Black Lightning"
  Public Const PluginsOptionSetName As String = "Plugins"
  Public Const LoginClientsOptionSetName As String = "Login Clients"
  Private Const BlackLightningFolder As String = "Black Lightning"
  Private Const AutoLoginClientPlugin As String = "PluginLib"
  Private Const AutoLoginClientType As String = "AutoLogin"
  Private Const BLSGEPlugin As String = "PluginLib"
  Private Const BLSGEType As String = "BLSGE"
  Private Const OptionsFileExtension As String = ".options"

  Public Const GlobalOptionValueIndex As Integer = 2
  Public Const UserOptionValueIndex As Integer = 1
  Public Const CharacterOptionValueIndex As Integer = 0
  Public Const IconIndex As Integer = 0
  Public Const FilesIconIndex As Integer = 1
  Public Const FileIconIndex As Integer = 2
  Public Const GearIconIndex As Integer = 3
  Public Const KeysIconIndex As Integer = 4
  Public Const KeyIconIndex As Integer = 5

  Private Const LauncherPathOptionName As String = "Launcher Path"
  Private Shared ReadOnly LauncherPathOptionTypeEditor As Type = Nothing
  Private Const LauncherPathOptionDefault As String = "C:\Program Files\SIMU\Launcher.exe"
  Private Const LauncherPathOptionCategory As String = "System Integration"
  Private Const LauncherPathOptionDescription As String = "The full path and filename of the Simutronics Launcher on your system."
  Private Const DefaultLoginClientOptionName As String = "Default Login Client"
  Private Const DefaultLoginClientOptionDefault As String = BLSGEPlugin & "." & BLSGEType
  Private Const DefaultLoginClientOptionCategory As String = "Login Settings"
  Private Const DefaultLoginClientOptionDescription As String = "The login client to use by default, specified in the form '<plugin>.<name>' without the quotes.  '" & BLSGEPlugin & "." & BLSGEType & "' is the default value."
  Private Const NextToolOptionName As String = "Next Tool"
  Private Shared ReadOnly NextToolOptionTypeEditor As Type = Nothing
  Private Const NextToolOptionDefault As String = ""
  Private Const NextToolOptionCategory As String = "Tool Integration"
  Private Const NextToolOptionDescription As String = "The path of the tool to execute next (i.e. PsiNet)."
  Private Const RunNextToolOptionName As String = "Run Next Tool"
  Private Const RunNextToolOptionDefault As Boolean = False
  Private Const RunNextToolOptionCategory As String = "Tool Integration"
  Private Const RunNextToolOptionDescription As String = "Whether or not to run the program specified in Next Tool rather than executing the Launcher."
  Private Const LaunchFromSGEOptionName As String = "Launch from SGE"
  Private Const LaunchFromSGEOptionDefault As Boolean = False
  Private Const LaunchFromSGEOptionCategory As String = "System Integration"
  Private Const LaunchFromSGEOptionDescription As String = "Whether or not to setup SGE to run Black Lightning instead of the Launcher."
  Private Const BackupSGELaunchOptionName As String = "Backup SGE Launch"
  Private Const LaunchFromSALOptionName As String = "Launch from Windows"
  Private Const LaunchFromSALOptionDefault As Boolean = False
  Private Const LaunchFromSALOptionCategory As String = "System Integration"
  Private Const LaunchFromSALOptionDescription As String = "Whether or not to setup Windows to run Black Lightning instead of the Launcher.  Turning this option on will also cause most browsers (though not IE) to execute Black Lightning instead of the Launcher."
  Private Const BackupSALLaunchOptionName As String = "Backup SAL Launch"

  Private Shared _ApplicationPath As String
  Private Shared _PreferencesPath As String
  Private Shared _ApplicationExecutable As String
  Private Shared _Instances As List(Of BlackLightning)
  Private Shared _InstancesMutex As Mutex
  Private Shared _DefaultPermissions As PermissionSet
  Private _SalFile As SalFile = Nothing
  Private _Dispatcher As Dispatcher = Nothing
  Private _PluginManager As PluginManager = Nothing
  Private _PacketRegistry As PacketRegistry = Nothing
  Private _Timekeeper As Timekeeper = Nothing
  Private _Options As OptionSet = Nothing
  Private _Icons As ImageList = Nothing
  Private _Username As String = Nothing
  Private _Password As String = Nothing
  Private _GameCode As String = Nothing
  Private _CharCode As String = Nothing
  Private _FECode As String = Nothing
  Private _LoginClient As LoginClient = Nothing
  Private _LoginClientOptions As OptionSet = Nothing

  Public Declare Unicode Sub SetForegroundWindow Lib "user32.dll" (ByVal Hwnd As IntPtr)
  Public Declare Unicode Function WritePrivateProfileString Lib "kernel32.dll" (ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal Filename As String) As Boolean

  Shared Sub New()
    Dim Prefs As String = System.Windows.Forms.Application.UserAppDataPath

    ' Erase the old {current user}\Application Data\Simutronics\Black Lightning\vX folder
    System.IO.Directory.Delete(Prefs)
    ' UserAppDataPath creates its folder on first access, so the version folder and its product
    ' folder are removed again. The company folder goes only when nothing else is in it. The
    ' preferences then live in a "Black Lightning" folder beside it, ending in a separator so file
    ' names can be appended directly.
    Prefs = System.IO.Directory.GetParent(Prefs).FullName
    System.IO.Directory.Delete(Prefs)
    Prefs = System.IO.Directory.GetParent(Prefs).FullName
    If System.IO.Directory.GetFileSystemEntries(Prefs).Length = 0 Then System.IO.Directory.Delete(Prefs)
    Prefs = System.IO.Directory.GetParent(Prefs).FullName
    Prefs = Prefs & System.IO.Path.DirectorySeparatorChar.ToString & "Black Lightning"
    System.IO.Directory.CreateDirectory(Prefs)
    Prefs = Prefs & System.IO.Path.DirectorySeparatorChar.ToString
    _ApplicationPath = System.Windows.Forms.Application.StartupPath & System.IO.Path.DirectorySeparatorChar.ToString
    _PreferencesPath = Prefs

    Dim Location As String = System.Windows.Forms.Application.ExecutablePath
    Dim Bits As String() = Location.Split(System.IO.Path.DirectorySeparatorChar)
    Location = Bits(Bits.Length - 1)
    ' Stop and LoadOptions strip ".exe" to build the options file names. An upper-case extension
    ' is lowered first so that strip still works, e.g. "BL.EXE" gives "BL.options".
    _ApplicationExecutable = Location.Replace(".EXE", ".exe")

    ' Create the default PermissionSet
    _DefaultPermissions = New PermissionSet(PermissionState.None)
    _DefaultPermissions.AddPermission(New System.Drawing.Printing.PrintingPermission(System.Drawing.Printing.PrintingPermissionLevel.SafePrinting))
    _DefaultPermissions.AddPermission(New System.Security.Permissions.ReflectionPermission(System.Security.Permissions.ReflectionPermissionFlag.MemberAccess))
    _DefaultPermissions.AddPermission(New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.Execution))
    _DefaultPermissions.AddPermission(New System.Data.SqlClient.SqlClientPermission(System.Security.Permissions.PermissionState.Unrestricted))
    _DefaultPermissions.AddPermission(New System.Data.Odbc.OdbcPermission(PermissionState.Unrestricted))
    _DefaultPermissions.AddPermission(New System.Security.Permissions.UIPermission(UIPermissionWindow.AllWindows, UIPermissionClipboard.AllClipboard))

    _Instances = New List(Of BlackLightning)
    _InstancesMutex = New Mutex
  End Sub

  Shared ReadOnly Property ApplicationPath() As String
    Get
      Return _ApplicationPath
    End Get
  End Property 'ApplicationPath

  Shared ReadOnly Property PreferencesPath() As String
    Get
      Return _PreferencesPath
    End Get
  End Property 'PreferencesPath

  Shared ReadOnly Property ApplicationExecutable() As String
    Get
      Return _ApplicationExecutable
    End Get
  End Property 'ApplicationExecutable

  Shared ReadOnly Property DefaultPermissions() As PermissionSet
    Get
      Return _DefaultPermissions
    End Get
  End Property 'DefaultPermissions

  <STAThread()> _
  Public Shared Sub Main(ByVal Args As String())
    Try
      AddHandler SingletonApplication.ApplicationInstanceStart, AddressOf CreateInstance
      Dim Nuru As New Lighter(Saxt.Ir, Saxt.Iq, "BlackLightning")
      SingletonApplication.Run(Args)
    Catch Ex As Exception
      Dim TED As New ThreadExceptionDialog(Ex)
      TED.ShowDialog()
      SingletonApplication.Exit()
    End Try
  End Sub 'Main

  Public Shared Function CreateSecurityPolicy(ByVal Permissions As PermissionSet) As PolicyLevel
    ' Allow execution permission for all files in the current directory
    Dim CurrentDirectoryPermissions As New PermissionSet(PermissionState.None)
    CurrentDirectoryPermissions.AddPermission(New SecurityPermission(SecurityPermissionFlag.Execution))
    CurrentDirectoryPermissions.AddPermission(New FileIOPermission(FileIOPermissionAccess.Read, ApplicationPath))
    CurrentDirectoryPermissions.AddPermission(New FileIOPermission(FileIOPermissionAccess.PathDiscovery, ApplicationPath))
    ' Both groups use AllMembershipCondition, so every assembly matches both. As union groups,
    ' their grants add up: execution and read/path discovery of ApplicationPath, plus the
    ' permissions passed in.
    Dim CurrentDirectoryPolicy As New UnionCodeGroup(New AllMembershipCondition, New PolicyStatement(CurrentDirectoryPermissions))

    ' Allow the specified permissions for all code
    Dim AllCodePolicy As New UnionCodeGroup(New AllMembershipCondition, New PolicyStatement(Permissions))

    ' Create policy level
    Dim Policy As PolicyLevel = System.Security.Policy.PolicyLevel.CreateAppDomainLevel
    Policy.RootCodeGroup.AddChild(CurrentDirectoryPolicy)
    Policy.RootCodeGroup.AddChild(AllCodePolicy)

    Return Policy
  End Function 'CreateSecurityPolicy

  Public Shared Function IsVersionCompatible(ByVal Version As Version) As Boolean
    If Version.Major = 0 AndAlso _
       Version.Minor = 0 AndAlso _
       Version.Build = 0 AndAlso _
       Version.Revision = 0 Then
      Return True
    Else
      Dim EarliestCompatibleVersion As New Version(My.Resources.EarliestCompatibleVersion)
      Dim CurrentVersion As New Version(System.Windows.Forms.Application.ProductVersion)
      If CurrentVersion.Major = 0 AndAlso _
         CurrentVersion.Minor = 0 AndAlso _
         CurrentVersion.Build = 0 AndAlso _
         CurrentVersion.Revision = 0 Then
        Return True
      ElseIf Version < EarliestCompatibleVersion Then
        Return False
      ElseIf Version > CurrentVersion Then
        Return False
      Else
        Return True
      End If
    End If
  End Function 'IsVersionCompatible

  Private Shared Sub CreateInstance(ByVal Sender As Object, ByVal e As TelroVik.ApplicationInstanceStartEventArgs)
    Dim Instance As New BlackLightning
    ' All instances share one list, and it is only touched while _InstancesMutex is held.
    _InstancesMutex.WaitOne()
    _Instances.Add(Instance)
    _InstancesMutex.ReleaseMutex()
    ' The instance is listed before it runs, so the RemoveInstance call from its Stop always finds
    ' it.
    Instance.Run(e.Args)
  End Sub 'CreateInstance

  Private Shared Sub RemoveInstance(ByVal BL As BlackLightning)
    _InstancesMutex.WaitOne()
    _Instances.Remove(BL)
    ' Count is read while the mutex is still held, so only the call that empties the list closes
    ' the mutex and exits.
    Dim Count As Integer = _Instances.Count
    _InstancesMutex.ReleaseMutex()
    If Count = 0 Then
      _InstancesMutex.Close()
      SingletonApplication.Exit()
    End If
  End Sub 'RemoveInstance

  Public Sub New()
    _PacketRegistry = New PacketRegistry
    _Timekeeper = New Timekeeper
    _Icons = New ImageList
    ' Images are added in the order of the IconIndex constants (0 to 5), and option sets refer to
    ' them by those numbers. Inserting or reordering an image shifts every icon after it.
    _Icons.Images.Add(My.Resources.BlackLightningIcon)
    _Icons.Images.Add(My.Resources.BlackLightningFilesIcon)
    _Icons.Images.Add(My.Resources.BlackLightningFileIcon)
    _Icons.Images.Add(My.Resources.BlackLightningGearIcon)
    _Icons.Images.Add(My.Resources.BlackLightningKeysIcon)
    _Icons.Images.Add(My.Resources.BlackLightningKeyIcon)
    LoadOptions()
  End Sub 'New

  ReadOnly Property SalFile() As SalFile
    Get
      Return _SalFile
    End Get
  End Property 'SalFile

  ReadOnly Property Dispatcher() As Dispatcher
    Get
      Return _Dispatcher
    End Get
  End Property 'Dispatcher

  ReadOnly Property PluginManager() As PluginManager
    Get
      Return _PluginManager
    End Get
  End Property 'PluginManager

  ReadOnly Property PacketRegistry() As PacketRegistry
    Get
      Return _PacketRegistry
    End Get
  End Property 'PacketRegistry

  ReadOnly Property Timekeeper() As Timekeeper
    Get
      Return _Timekeeper
    End Get
  End Property 'Timekeeper

  ReadOnly Property Options() As OptionSet
    Get
      Return _Options
    End Get
  End Property 'Options

  Public Sub Run(ByVal Args As String())
    _SalFile = Login(Args)
    If _SalFile Is Nothing Then
      [Stop]()
    Else
      Dim Options As TelroVik.Xml.XmlFile = Nothing
      ' Character options can only be loaded after login, because the file name comes from the
      ' character. A missing file leaves the computer and user values in effect.
      Try
        Options = New TelroVik.Xml.XmlFile(PreferencesPath & _SalFile.Character & OptionsFileExtension)
        _Options.Load(Options.RootTag, CharacterOptionValueIndex)
      Catch ex As System.IO.FileNotFoundException
      End Try

      Dim LauncherPath As String = FindLauncherPath()
      If LauncherPath Is Nothing Then
        [Stop]()
      Else
        Dim FrontEnd As FrontEnd = Global.BlackLightning.FrontEnd.Create(_SalFile)
        FrontEnd.ExecuteAndConnect(LauncherPath)
        Dim Blocking As New Connection
        Blocking.Blocking = True
        Blocking.Connect(_SalFile.GameHost, _SalFile.GamePort)
        ' The front end is started and the game connection opened before the GameServer is created
        ' from that same connection.
        FrontEnd.Handshake(Blocking, True)
        Dim GameServer As GameServer = Global.BlackLightning.GameServer.Create(_SalFile, Blocking, True)

        ' _Dispatcher is assigned before the PluginManager is built, so the Dispatcher property is
        ' already set when the PluginManager constructor receives this instance.
        _Dispatcher = New Dispatcher(Me, FrontEnd, GameServer)
        _PluginManager = New PluginManager(Me)
        _Dispatcher.Run()
      End If
    End If
  End Sub 'Run

  Public Sub [Stop]()
    If _PluginManager IsNot Nothing Then _PluginManager.Unload()
    ' Each value index is saved to its own file. Character values are saved only after a login
    ' produced a SalFile, user values go under PreferencesPath, and computer values go beside the
    ' executable.
    If _SalFile IsNot Nothing Then SaveOptions(CharacterOptionValueIndex, PreferencesPath & _SalFile.Character & OptionsFileExtension)
    SaveOptions(UserOptionValueIndex, PreferencesPath & ApplicationExecutable.Replace(".exe", "") & OptionsFileExtension)
    SaveOptions(GlobalOptionValueIndex, ApplicationPath & ApplicationExecutable.Replace(".exe", "") & OptionsFileExtension)
    _Timekeeper.Dispose()
    ' This comes last because removing the final instance exits the application.
    RemoveInstance(Me)
  End Sub 'Stop

  Public Sub Reconnect()
    _SalFile = Relogin()
    ' When re-login fails, the current dispatcher and game connection are left as they are, and
    ' only the front end is told.
    If _SalFile Is Nothing Then
      _Dispatcher.SendPacket(New PluginLib.Modules.RawBLPacket(PluginLib.Modules.Program.BlackLightning, PluginLib.Modules.Program.FrontEnd, "Unable to re-login to the login server."))
    Else
      Dim NewConnection As New Connection
      NewConnection.Blocking = True
      NewConnection.Connect(_SalFile.GameHost, _SalFile.GamePort)

      _Dispatcher.FrontEnd.SalFile = _SalFile
      _Dispatcher.FrontEnd.Handshake(NewConnection, False)
      Dim GameServer As GameServer = Global.BlackLightning.GameServer.Create(_SalFile, NewConnection, False)
      _Dispatcher.Reconnect(GameServer)
    End If
  End Sub 'Reconnect

  Public Sub ShowLoginClientOptions()
    Dim Permission As New EnvironmentPermission(PermissionState.Unrestricted)
    Dim DialogOptions As New TelroVik.Windows.Forms.OptionDialog
    DialogOptions.RootOptionSet = _Options
    DialogOptions.Icon = My.Resources.BlackLightningIcon
    DialogOptions.ImageList = _Icons
    DialogOptions.Sorter = New OptionSetNameSorter
    ' MachineName and UserName demand EnvironmentPermission, so it is asserted just for these
    ' reads. It is reverted before the dialog shows, so dialog code never runs under the assert.
    Permission.Assert()
    DialogOptions.ValueIndexNames.Add(GlobalOptionValueIndex, "Computer: " & System.Environment.MachineName)
    DialogOptions.ValueIndexNames.Add(UserOptionValueIndex, "User: " & System.Environment.UserName)
    System.Security.CodeAccessPermission.RevertAssert()
    DialogOptions.ShowDialog()
  End Sub 'ShowLoginClientOptions

  Public Sub ShowPluginOptions()
    Dim Permission As New EnvironmentPermission(PermissionState.Unrestricted)
    Dim DialogOptions As New TelroVik.Windows.Forms.OptionDialog
    DialogOptions.RootOptionSet = _Options
    DialogOptions.Icon = My.Resources.BlackLightningIcon
    DialogOptions.ImageList = _Icons
    DialogOptions.Sorter = New OptionSetNameSorter
    ' Same assert as in ShowLoginClientOptions. This dialog also labels the character column, so
    ' _SalFile must already be set.
    Permission.Assert()
    DialogOptions.ValueIndexNames.Add(GlobalOptionValueIndex, "Computer: " & System.Environment.MachineName)
    DialogOptions.ValueIndexNames.Add(UserOptionValueIndex, "User: " & System.Environment.UserName)
    DialogOptions.ValueIndexNames.Add(CharacterOptionValueIndex, "Character: " & _SalFile.Character)
    System.Security.CodeAccessPermission.RevertAssert()

    ' Bring the option dialog to the foreground
    AddHandler DialogOptions.Shown, New EventHandler(AddressOf OptionDialog_Shown)
    DialogOptions.ShowDialog()

    ' Bring the last active FrontEnd window to the foreground
    _Dispatcher.FrontEnd.BringToFront()
  End Sub 'ShowPluginOptions

  Private Sub OptionDialog_Shown(ByVal Sender As Object, ByVal e As EventArgs)
    ' The dialog may open behind the front end window, so it is forced to the foreground once
    ' shown.
    SetForegroundWindow(TryCast(Sender, Form).Handle)
  End Sub 'OptionDialog_Shown

  Private Sub LoadOptions()
    _Options = New OptionSet(BlackLightningOptionSetName)
    ' A missing computer-wide file only means first run on this computer, so an empty Login
    ' Clients set is created instead.
    Try
      LoadOptions(_Options, GlobalOptionValueIndex, ApplicationPath & ApplicationExecutable.Replace(".exe", "") & OptionsFileExtension)
    Catch ex As System.IO.FileNotFoundException
      ' Add direct child OptionSet for LoginClients
      _Options.AddOptionSet(New OptionSet(LoginClientsOptionSetName))
    End Try
    ' A missing per-user file only means first run for this user, so an empty Plugins set is
    ' created instead.
    Try
      LoadOptions(_Options, UserOptionValueIndex, PreferencesPath & ApplicationExecutable.Replace(".exe", "") & OptionsFileExtension)
    Catch ex As System.IO.FileNotFoundException
      ' Add direct child OptionSet for Plugins
      _Options.AddOptionSet(New OptionSet(PluginsOptionSetName))
    End Try
    ' Load options that don't come in from files
    Dim PluginsOptionSet As OptionSet = _Options.GetOrCreateOptionSet(PluginsOptionSetName)
    Dim LoginClientsOptionSet As OptionSet = _Options.GetOrCreateOptionSet(LoginClientsOptionSetName)
    _Options.IconIndex = IconIndex
    _Options.SelectedIconIndex = IconIndex
    PluginsOptionSet.IconIndex = FilesIconIndex
    PluginsOptionSet.SelectedIconIndex = FilesIconIndex
    LoginClientsOptionSet.IconIndex = KeysIconIndex
    LoginClientsOptionSet.SelectedIconIndex = KeysIconIndex
    Dim [Option] As [Option] = _Options.GetOrCreateOption(LauncherPathOptionName)
    [Option].Initialize(New OptionInitializer(LauncherPathOptionDefault.GetType(), LauncherPathOptionDefault, LauncherPathOptionDescription, LauncherPathOptionCategory, False, False, Nothing, LauncherPathOptionTypeEditor, GlobalOptionValueIndex))
    ' Add Default Login Client option to both Global and User value sets
    [Option] = _Options.GetOrCreateOption(DefaultLoginClientOptionName)
    [Option].Initialize(New OptionInitializer(DefaultLoginClientOptionDefault.GetType(), DefaultLoginClientOptionDefault, DefaultLoginClientOptionDescription, DefaultLoginClientOptionCategory, GlobalOptionValueIndex, UserOptionValueIndex))
    ' Add option to run next tool instead of the launcher
    [Option] = _Options.GetOrCreateOption(RunNextToolOptionName)
    [Option].Initialize(New OptionInitializer(RunNextToolOptionDefault.GetType(), RunNextToolOptionDefault, RunNextToolOptionDescription, NextToolOptionCategory, GlobalOptionValueIndex, UserOptionValueIndex))
    ' Add option to specify the next tool to run
    [Option] = _Options.GetOrCreateOption(NextToolOptionName)
    [Option].Initialize(New OptionInitializer(NextToolOptionDefault.GetType(), NextToolOptionDefault, NextToolOptionDescription, NextToolOptionCategory, False, False, Nothing, NextToolOptionTypeEditor, GlobalOptionValueIndex, UserOptionValueIndex))
    ' Add option to run the launcher from SGE
    [Option] = _Options.GetOrCreateOption(LaunchFromSGEOptionName)
    [Option].Initialize(New OptionInitializer(LaunchFromSGEOptionDefault.GetType(), LaunchFromSGEOptionDefault, LaunchFromSGEOptionDescription, LaunchFromSGEOptionCategory, GlobalOptionValueIndex))
    ' The stored value is replaced by what win.ini actually holds. It is applied before the
    ' ValueChanged handler is attached, so loading never rewrites win.ini.
    [Option].Value = AssociatedWithSGE()
    [Option].ApplyNewValues()
    AddHandler [Option].ValueChanged, AddressOf LaunchFromSGE_ValueChanged
    ' Add backup SGE launch option
    [Option] = _Options.GetOrCreateOption(BackupSGELaunchOptionName)
    ' The default is the Launcher Path value at load time. AssociateWithSGE overwrites it with the
    ' real win.ini entry when the option is switched on.
    [Option].Initialize(New OptionInitializer(LauncherPathOptionDefault.GetType(), _Options.GetOption(LauncherPathOptionName).Value, "", "", True, GlobalOptionValueIndex))
    ' Add option to run the launcher from a double-clicked .sal file
    [Option] = _Options.GetOrCreateOption(LaunchFromSALOptionName)
    [Option].Initialize(New OptionInitializer(LaunchFromSALOptionDefault.GetType(), LaunchFromSALOptionDefault, LaunchFromSALOptionDescription, LaunchFromSALOptionCategory, GlobalOptionValueIndex))
    ' The stored value is replaced by what the registry actually holds. It is applied before the
    ' ValueChanged handler is attached, so loading never rewrites the registry.
    [Option].Value = AssociatedWithSAL()
    [Option].ApplyNewValues()
    AddHandler [Option].ValueChanged, AddressOf LaunchFromSAL_ValueChanged
    ' Add backup SAL launch option
    [Option] = _Options.GetOrCreateOption(BackupSALLaunchOptionName)
    ' The default is the launcher path in the shell command form, e.g. "C:\Program
    ' Files\SIMU\Launcher.exe" %1, so restoring it yields a command Windows can run.
    [Option].Initialize(New OptionInitializer(LauncherPathOptionDefault.GetType(), """" & CStr(_Options.GetOption(LauncherPathOptionName).Value) & """ %1", "", "", True, GlobalOptionValueIndex))
  End Sub 'LoadOptions

  Private Sub LoadOptions(ByVal Options As OptionSet, ByVal ValueIndex As Integer, ByVal Filename As String)
    Dim OptionsFile As New TelroVik.Xml.XmlFile(Filename)
    Options.Load(OptionsFile.RootTag, ValueIndex)
  End Sub 'LoadOptions

  Private Sub SaveOptions(ByVal ValueIndex As Integer, ByVal Filename As String)
    Dim OptionsTag As TelroVik.Xml.XmlTag = _Options.Save(ValueIndex)
    If OptionsTag Is Nothing Then
      ' Save returns Nothing when this index holds no values. The file is then deleted so stale
      ' values are not loaded next time; File.Delete does not throw when the file is already
      ' absent.
      System.IO.File.Delete(Filename)
    Else
      Dim OptionsFile As New TelroVik.Xml.XmlFile(OptionsTag)
      OptionsFile.Save(Filename)
    End If
  End Sub 'SaveOptions

  Private Function FindLauncherPath() As String
    Dim RunNextTool As Boolean = CBool(_Options.GetOption(RunNextToolOptionName).Value)
    Dim LauncherPath As String = Nothing
    ' The Next Tool path is used only when Run Next Tool is on; otherwise the Launcher Path is
    ' used. File.Exists returns False for Nothing, so an unset path falls through to the prompts.
    If RunNextTool Then LauncherPath = TryCast(_Options.GetOption(NextToolOptionName).Value, String) _
      Else LauncherPath = TryCast(_Options.GetOption(LauncherPathOptionName).Value, String)
    If System.IO.File.Exists(LauncherPath) Then Return LauncherPath
    Dim MBResult As DialogResult = MessageBox.Show("Black Lightning was unable to load the next tool: " & LauncherPath & ControlChars.Lf & "Would you like to run the Simutronics Launcher instead?" & _
                                                   ControlChars.Lf & ControlChars.Lf & "Click Yes to use the Launcher or No to exit Black Lightning.", "Load Error", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
    If MBResult = DialogResult.Yes Then
      LauncherPath = TryCast(_Options.GetOption(LauncherPathOptionName).Value, String)
      If System.IO.File.Exists(LauncherPath) Then Return LauncherPath
    Else
      Return Nothing
    End If

    Dim ThePathNotFoundDialog As New LauncherDialog
    ThePathNotFoundDialog.LauncherPath = LauncherPath
    If ThePathNotFoundDialog.ShowDialog <> DialogResult.OK Then Return Nothing
    ' Only a path that exists is stored back into Launcher Path, so a bad entry in the dialog
    ' never replaces the saved value.
    If System.IO.File.Exists(ThePathNotFoundDialog.LauncherPath) Then
      Dim [Option] As [Option] = _Options.GetOption(LauncherPathOptionName)
      [Option].Value = ThePathNotFoundDialog.LauncherPath
      [Option].ApplyNewValue()
      Return ThePathNotFoundDialog.LauncherPath
    Else
      Return Nothing
    End If
  End Function 'FindLauncherPath

  Private Function Login(ByVal Args As String()) As SalFile
    Dim LoginClientOption As [Option] = _Options.GetOption(DefaultLoginClientOptionName)
    ' The option is expected in the form "<plugin>.<name>". The default "PluginLib.BLSGE" gives
    ' Plugin "PluginLib" and Type "BLSGE". A value without a dot leaves Bits with fewer than two
    ' entries.
    Dim Bits As String() = TryCast(LoginClientOption.Value, String).Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)
    Dim Plugin As String = Bits(0)
    Dim [Type] As String = Bits(1)

    ' Check for optional arguments
    Dim LoginArgs As String() = Nothing
    If Args.Length <> 0 Then
      ' A .~xt file is a launch file written by SGE. The character and login codes are read from
      ' the SGE settings, which is what makes @reconnect possible. The password is kept only if
      ' SGE remembered it.
      If Args(0).EndsWith(".~xt") Then
        Dim TheSalFile As SalFile = PluginLib.LoginClients.SalFile.Load(Args(0))
        Dim SGESettings As New SGESettings(Global.BlackLightning.SGESettings.FindFile())
        TheSalFile.Character = SGESettings.Character
        _Username = SGESettings.Username
        _GameCode = SGESettings.Game
        _CharCode = SGESettings.Character
        _FECode = SGESettings.FrontEnd
        If SGESettings.RememberPassword Then _
          _Password = SGESettings.Password
        Return TheSalFile
      ElseIf Args(0).EndsWith(".sal") Then
        ' A .sal file carries no credentials, so a later Relogin will report the missing fields.
        Return PluginLib.LoginClients.SalFile.Load(Args(0))
      Else
        Dim Index As Integer = Args(0).IndexOf(".")
        If Index < 0 Then Throw New ArgumentException("Cannot find a login client because the first argument isn't an SAL file and doesn't contain a fully qualified login client name of the form 'PluginName.LoginClientName'.")
        Plugin = Args(0).Substring(0, Index)
        [Type] = Args(0).Substring(Index + 1)
      End If
    End If

    ' Every argument after the first is passed on to the login client, e.g. {"P.C", "a", "b"}
    ' gives {"a", "b"}. ReDim's bound is the last index, so Length - 2 yields Length - 1 slots.
    If Args.Length >= 2 Then
      ReDim LoginArgs(Args.Length - 2)
      For i As Integer = 1 To Args.Length - 1
        LoginArgs(i - 1) = Args(i)
      Next
    Else
      LoginArgs = New String() {}
    End If

    Return Login(Plugin, [Type], LoginArgs)
  End Function 'Login

  Private Function Relogin() As SalFile
    ' Verify that we have all the information necessary to re-login
    Dim Missing As New List(Of String)
    If _Username Is Nothing Then Missing.Add("Username")
    If _Password Is Nothing Then Missing.Add("Password")
    If _GameCode Is Nothing Then Missing.Add("Game Code")
    If _CharCode Is Nothing Then Missing.Add("Character Code")
    If _FECode Is Nothing Then Missing.Add("Front End Code")
    ' All five values are needed to build the AutoLogin arguments. The front end is told which
    ' ones are missing instead of attempting a login.
    If Missing.Count > 0 Then
      Dim Text As String = String.Join(", ", Missing.ToArray)
      _Dispatcher.SendPacket(New PluginLib.Modules.RawBLPacket(PluginLib.Modules.Program.BlackLightning, PluginLib.Modules.Program.FrontEnd, "Unable to use @reconnect because the following login information is unavailable: " & Text & "." & ControlChars.Lf & _
                                                                                                                                             "This can occur for three reasons:" & ControlChars.Lf & _
                                                                                                                                             "  1. You logged in via the play.net web site." & ControlChars.Lf & _
                                                                                                                                             "  2. You logged in with SGE and didn't check the 'Remember my password' box." & ControlChars.Lf & _
                                                                                                                                             "  3. You logged in with a login client that does not support sharing the above information with Black Lightning."))
      Return Nothing
    End If

    ' Since we have all the information necessary create an array of arguments and re-log
    Dim Args(4) As String
    Args(0) = "username=" & _Username
    Args(1) = "password=" & _Password
    Args(2) = "gamecode=" & _GameCode
    Args(3) = "charcode=" & _CharCode
    Args(4) = "fecode=" & _FECode
    Return Login(AutoLoginClientPlugin, AutoLoginClientType, Args)
  End Function 'Relogin

  Private Function Login(ByVal PluginName As String, ByVal ClientName As String, ByVal Args As String()) As SalFile
    ' Create an instance of the login client and subscribe to its SendMessage event
    Dim LoginClient As LoginClient = Nothing

    Try
      ' On the first login _PluginManager is still Nothing, because Run creates it only after
      ' login.
      LoginClient = LoginClient.Create(PluginName, ClientName, _PluginManager)
      ' Subscribe to SendMessage
      AddHandler LoginClient.SendMessage, AddressOf MessageReceived
    Catch ex As LoadException
      Dim MBResult As DialogResult = MessageBox.Show("Black Lightning was unable to load the login client: " & PluginName & "." & ClientName & ControlChars.Lf & _
                                                     "Would you like to load BLSGE instead?" & ControlChars.Lf & ControlChars.Lf & _
                                                     "Click Yes to use BLSGE or No to exit Black Lightning.", "Load Error", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
      ' Yes retries with BLSGE, passing the same arguments.
      If MBResult = DialogResult.Yes Then _
        Return Login(BLSGEPlugin, BLSGEType, Args) _
        Else Return Nothing
    End Try

    ' Get or create the login client's option set
    Dim LoginClientsOptionSet As OptionSet = _Options.GetOptionSet(LoginClientsOptionSetName)
    Dim LoginClientOptionSet As OptionSet = Nothing
    ' Each login client gets its own option set under Login Clients, created on its first use.
    If LoginClientsOptionSet.HasOptionSet(LoginClient.Name) Then
      LoginClientOptionSet = LoginClientsOptionSet.GetOptionSet(LoginClient.Name)
    Else
      LoginClientOptionSet = New OptionSet(LoginClient.Name)
      LoginClientsOptionSet.AddOptionSet(LoginClientOptionSet)
    End If
    Try
      ' The client's option messages act on its set, and changes to the set reach the client.
      _LoginClient = LoginClient
      _LoginClientOptions = LoginClientOptionSet
      AddHandler LoginClientOptionSet.OptionValueChanged, AddressOf LoginClientOption_ValueChanged
      LoginClient.HandleMessage(New PluginLib.LoadedMessage(PreferencesPath))
    Catch ex As LoadException
      LoginClientsOptionSet.RemoveOptionSet(LoginClientOptionSet.Name)
      Dim MBResult As DialogResult = MessageBox.Show("Black Lightning was unable to load the login client: " & PluginName & "." & ClientName & ControlChars.Lf & _
                                                     "Would you like to load BLSGE instead?" & ControlChars.Lf & ControlChars.Lf & _
                                                     "Click Yes to use BLSGE or No to exit Black Lightning.", "Load Error", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
      If MBResult = DialogResult.Yes Then _
        Return Login(BLSGEPlugin, BLSGEType, Args) _
        Else Return Nothing
    End Try

    ' Log the character in
    Dim SalFile As SalFile = LoginClient.Login(Args)
    LoginClient.HandleMessage(New PluginLib.UnloadedMessage)
    RemoveHandler LoginClientOptionSet.OptionValueChanged, AddressOf LoginClientOption_ValueChanged
    ' The login information is kept for @reconnect.
    If SalFile IsNot Nothing Then
      _Username = TryCast(LoginClient.GetProperty(LoginClientProperty.Username), String)
      _Password = TryCast(LoginClient.GetProperty(LoginClientProperty.Password), String)
      _GameCode = TryCast(LoginClient.GetProperty(LoginClientProperty.GameCode), String)
      _CharCode = TryCast(LoginClient.GetProperty(LoginClientProperty.CharCode), String)
      _FECode = TryCast(LoginClient.GetProperty(LoginClientProperty.FECode), String)
    End If

    ' Timers registered by the login client are removed once it finishes, so none fire after
    ' login.
    SyncLock Timekeeper.Timers
      Timekeeper.Timers.RemoveAll(AddressOf New Timer.OwnerMatches(LoginClient).Check)
    End SyncLock

    Return SalFile
  End Function 'Login

  Private Sub AssociateWithSGE(ByVal Yes As Boolean)
    Dim BackupLaunchPathOption As [Option] = _Options.GetOption(BackupSGELaunchOptionName)
    ' Don't need to check the backup path since AssociatedWithSGE() would have returned false...
    Dim Path As String = If(Yes, Application.ExecutablePath, TryCast(BackupLaunchPathOption.Value, String))
    If Yes Then
      Dim win_ini As New IniFile(System.Environment.GetEnvironmentVariable("SystemRoot") & System.IO.Path.DirectorySeparatorChar.ToString & "win.ini")
      BackupLaunchPathOption.Value = win_ini("Simutronics", "LauncherPath")
    Else
      BackupLaunchPathOption.Value = BackupLaunchPathOption.DefaultValue
    End If
    ' Applied at once: an apply pass that has already gone past the backup would leave it pending.
    BackupLaunchPathOption.ApplyNewValue()
    ' The bare file name "win.ini" is resolved by Windows to the file in the Windows directory,
    ' the same file read above through SystemRoot.
    WritePrivateProfileString("Simutronics", "LauncherPath", Path, "win.ini")
  End Sub 'AssociateWithSGE

  Private Function AssociatedWithSGE() As Boolean
    Dim win_ini As New IniFile(System.Environment.GetEnvironmentVariable("SystemRoot") & System.IO.Path.DirectorySeparatorChar.ToString & "win.ini")
    Dim MyPathToSGE As String = win_ini("Simutronics", "LauncherPath")
    ' When win.ini has no LauncherPath entry, the answer is False. Otherwise the paths are
    ' compared without regard to case.
    If MyPathToSGE Is Nothing Then Return False Else Return (MyPathToSGE.ToLower = Application.ExecutablePath.ToLower)
  End Function 'AssociatedWithSGE

  Private Sub AssociateWithSAL(ByVal Yes As Boolean)
    ' The key is made where it is missing; a command that was not there is backed up as the default.
    Using sal_com As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Classes\Simutronics.Autolaunch\Shell\Open\command")
      Dim BackupLaunchPathOption As [Option] = _Options.GetOption(BackupSALLaunchOptionName)
      ' Don't need to check the backup path since AssociatedWithSAL() would have returned false...
      Dim Path As String = If(Yes, """" & Application.ExecutablePath & """ %1", TryCast(BackupLaunchPathOption.Value, String))
      BackupLaunchPathOption.Value = If(Yes, sal_com.GetValue(Nothing, BackupLaunchPathOption.DefaultValue), TryCast(BackupLaunchPathOption.DefaultValue, String))
      BackupLaunchPathOption.ApplyNewValue()
      sal_com.SetValue(Nothing, Path)
    End Using
  End Sub 'AssociateWithSAL

  Private Function AssociatedWithSAL() As Boolean
    ' Read only: without the key, or without its command, nothing is associated.
    Using sal_com As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Classes\Simutronics.Autolaunch\Shell\Open\command")
      If sal_com Is Nothing Then Return False
      ' The command must match exactly, apart from case, the quoted executable path followed by %1,
      ' as written by AssociateWithSAL.
      Return (TryCast(sal_com.GetValue(Nothing, ""), String).ToLower = """" & Application.ExecutablePath.ToLower & """ %1")
    End Using
  End Function 'AssociatedWithSAL

  Friend Sub MessageReceived(ByVal Sender As Object, ByVal e As PluginLib.SendMessageEventArgs)
    If TypeOf e.Message Is PluginLib.ShowOptionsMessage Then
      ShowLoginClientOptions()
    ElseIf TypeOf e.Message Is PluginLib.RegisterTimerMessage Then
      Dim SM As PluginLib.RegisterTimerMessage = TryCast(e.Message, PluginLib.RegisterTimerMessage)
      ' Timers are keyed by the sending handler and the message ID. Unregistering removes every
      ' timer with that pair.
      SyncLock Timekeeper.Timers
        Timekeeper.Timers.Add(New Timer(TryCast(Sender, PluginLib.IMessageHandler), SM.ID, SM.Start, SM.ExpireCount, SM.Interval))
      End SyncLock
    ElseIf TypeOf e.Message Is PluginLib.UnregisterTimerMessage Then
      Dim SM As PluginLib.UnregisterTimerMessage = TryCast(e.Message, PluginLib.UnregisterTimerMessage)
      SyncLock Timekeeper.Timers
        Timekeeper.Timers.RemoveAll(AddressOf New Timer.IDMatches(TryCast(Sender, PluginLib.IMessageHandler), SM.ID).Check)
      End SyncLock
    ElseIf TypeOf e.Message Is PluginLib.RegisterOptionMessage Then
      Dim SM As PluginLib.RegisterOptionMessage = TryCast(e.Message, PluginLib.RegisterOptionMessage)
      ' Login clients run before a character is known, so their values are the computer's and the user's.
      _LoginClientOptions.GetOrCreateOption(SM.Name).Initialize(SM.GetInitializer(New Integer() {GlobalOptionValueIndex, UserOptionValueIndex}))
    ElseIf TypeOf e.Message Is PluginLib.UnregisterOptionMessage Then
      _LoginClientOptions.RemoveOption(TryCast(e.Message, PluginLib.UnregisterOptionMessage).Name)
    ElseIf TypeOf e.Message Is PluginLib.ChangeOptionValueMessage Then
      Dim SM As PluginLib.ChangeOptionValueMessage = TryCast(e.Message, PluginLib.ChangeOptionValueMessage)
      Dim [Option] As [Option] = _LoginClientOptions.GetOption(SM.Name)
      [Option].Value = SM.Value
      [Option].ApplyNewValue()
    End If
  End Sub 'MessageReceived

  Private Sub LoginClientOption_ValueChanged(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
    Dim [Option] As [Option] = TryCast(Sender, [Option])
    If e.ValueIndex = [Option].LowestValueIndex Then _LoginClient.HandleMessage(New PluginLib.OptionValueChangedMessage([Option].Name, e.OldValue, e.NewValue))
  End Sub 'LoginClientOption_ValueChanged

  Private Sub LaunchFromSGE_ValueChanged(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
    AssociateWithSGE(CBool(e.NewValue))
  End Sub 'LaunchFromSGE_ValueChanged

  Private Sub LaunchFromSAL_ValueChanged(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
    AssociateWithSAL(CBool(e.NewValue))
  End Sub 'LaunchFromSAL_ValueChanged
End Class 'BlackLightning
End Namespace
