' Runs a three-page login dialog that collects credentials, then a game, then a character, and
' returns the resulting SalFile from Login. Each page is a panel, and ChangeState shows one panel
' at a time and records it in _State, which btnBack_Click and btnNext_Click dispatch on.
' Next_Login connects, authenticates and loads the game list with each game's type and
' subscription. Next_Game selects a game and loads its characters, and Next_Character builds the
' SalFile, disconnects and closes the form with OK. Settings are registered as options on load,
' copied into private fields by HandleMessage_OptionValueChanged, and written back from control
' events through ChangeOptionValue.
Imports System.Windows.Forms

Namespace BlackLightning.PluginLib.LoginClients
  Partial Friend Class BLSGE
    Inherits LoginClient


    ''' <summary>
    ''' The three pages of the dialog, in forward order. _State holds the last one entered, and the
    ''' Back and Next click handlers choose their action from it.
    ''' </summary>
    Private Enum State As Integer
      Login
      Game
      Character
    End Enum

    ''' <summary>
    ''' Returned by GetProperty when LoginClientProperty.HelpText is requested.
    ''' </summary>
    Private Const HelpText As String = "The default login interface for Black Lightning."

    ''' <summary>
    ''' Each option is a group of name, default and hidden flag, passed together to RegisterOption
    ''' in HandleMessage_Loaded. The name is also the key matched in
    ''' HandleMessage_OptionValueChanged, so renaming one changes which stored setting is read. This
    ''' name is also used as the caption of chbRemember.
    ''' </summary>
    Private Const SaveLoginInfoOptionName As String = "Save Login Information"
    Private Const SaveLoginInfoOptionDefault As Boolean = True
    Private Const SaveLoginInfoOptionHidden As Boolean = True

    Private Const UsernameOptionName As String = "Username"
    Private Const UsernameOptionDefault As String = ""
    Private Const UsernameOptionHidden As Boolean = True

    Private Const PasswordOptionName As String = "Password"
    Private Const PasswordOptionDefault As String = ""
    Private Const PasswordOptionHidden As Boolean = True
    ''' <summary>
    ''' Passed as the extra last argument to RegisterOption for the password option only. No other
    ''' option registration in this class receives it.
    ''' </summary>
    Private Const PasswordOptionEncrypt As String = "PASSWORD_OPTION_KEY_PLACEHOLDER"

    Private Const ShowAvailGamesOptionName As String = "Show Only Available Games"
    Private Const ShowAvailGamesOptionDefault As Boolean = True
    Private Const ShowAvailGamesOptionHidden As Boolean = True

    Private Const LastGameOptionName As String = "Last Game Played"
    Private Const LastGameOptionDefault As String = ""
    Private Const LastGameOptionHidden As Boolean = True

    Private Const LastCharOptionName As String = "Last Character Played"
    Private Const LastCharOptionDefault As String = ""
    Private Const LastCharOptionHidden As Boolean = True

    Private Const LastFEOptionName As String = "Last Front End Used"
    ''' <summary>
    ''' STORM and WIZ are the only front-end codes this class writes. Next_Character stores this
    ''' default when rdbStormFront is checked and the literal WIZ otherwise. HandleMessage_Loaded
    ''' compares the stored value against the same two strings.
    ''' </summary>
    Private Const LastFEOptionDefault As String = "STORM"
    Private Const LastFEOptionHidden As Boolean = True

    ''' <summary>
    ''' InitializeControls must run before ChangeState, because ChangeState enables, hides and
    ''' focuses those controls. Entering Login with the default message shows the credentials panel,
    ''' disables Back and sets the first status text.
    ''' </summary>
    Public Sub New()
      MyBase.New()

      InitializeControls()

      ChangeState(State.Login, True, True)
    End Sub

    ''' <summary>
    ''' Only set when a page is entered, never when it is left. While a page is disabled for network
    ''' work, this still names that page, so a retry re-enters the same page.
    ''' </summary>
    Private _State As State

    ''' <summary>
    ''' Mirrors of the registered options. They are written only by HandleMessage_OptionValueChanged
    ''' and copied into the controls on load and after the options dialog closes.
    ''' </summary>
    Private _SaveLoginInformation As Boolean
    Private _StoredUsername As String
    Private _StoredPassword As String
    Private _ShowAvailGames As Boolean
    Private _LastGame As String
    Private _LastChar As String
    Private _LastFE As String
    ''' <summary>
    ''' Routes the three message types this client handles to their handlers. Any other message type
    ''' falls through and is ignored.
    ''' </summary>
    Public Overrides Sub HandleMessage(ByVal Message As Message)
      If TypeOf Message Is LoadedMessage Then
        HandleMessage_Loaded(TryCast(Message, LoadedMessage))
      ElseIf TypeOf Message Is UnloadedMessage Then
        HandleMessage_Unloaded(TryCast(Message, UnloadedMessage))
      ElseIf TypeOf Message Is OptionValueChangedMessage Then
        HandleMessage_OptionValueChanged(TryCast(Message, OptionValueChangedMessage))
      End If
    End Sub
    Public Sub HandleMessage_Loaded(ByVal Message As LoadedMessage)
      ' Registers every persisted setting with its default and hidden flag. The private fields
      ' below are filled only through HandleMessage_OptionValueChanged.
      Me.RegisterOption(SaveLoginInfoOptionName, GetType(System.Boolean), SaveLoginInfoOptionDefault, Nothing, Nothing, SaveLoginInfoOptionHidden)
      Me.RegisterOption(UsernameOptionName, GetType(String), UsernameOptionDefault, Nothing, Nothing, UsernameOptionHidden)
      Me.RegisterOption(PasswordOptionName, GetType(String), PasswordOptionDefault, Nothing, Nothing, PasswordOptionHidden, False, PasswordOptionEncrypt)
      Me.RegisterOption(ShowAvailGamesOptionName, GetType(System.Boolean), ShowAvailGamesOptionDefault, Nothing, Nothing, ShowAvailGamesOptionHidden)
      Me.RegisterOption(LastGameOptionName, GetType(String), LastGameOptionDefault, Nothing, Nothing, LastGameOptionHidden)
      Me.RegisterOption(LastCharOptionName, GetType(String), LastCharOptionDefault, Nothing, Nothing, LastCharOptionHidden)
      Me.RegisterOption(LastFEOptionName, GetType(String), LastFEOptionDefault, Nothing, Nothing, LastFEOptionHidden)

      Me.RegisterOption("Color", GetType(System.Drawing.Color), System.Drawing.Color.Blue)
      Me.RegisterOption("Boolean", GetType(Boolean), False)
      Me.RegisterOption("Point", GetType(System.Drawing.Point), New System.Drawing.Point(0, 0))
      Me.RegisterOption("Size", GetType(System.Drawing.Size), New System.Drawing.Size(0, 0))

      ' Each assignment here can fire a control event when the value actually changes. chbRemember
      ' writes its option back. The text boxes write their option and clear _Games.
      ' chbAllowedGames rebuilds the game list, which does nothing while _Games is Nothing, and
      ' then writes its option.
      chbRemember.Checked = _SaveLoginInformation
      txtUsername.Text = _StoredUsername
      txtPassword.Text = _StoredPassword
      chbAllowedGames.Checked = _ShowAvailGames

      ' Example: if _LastFE is WIZ, rdbStormFront becomes unchecked and rdbWizard checked. If
      ' _LastFE is STORM, the reverse happens. If it holds neither code, both end up unchecked,
      ' and Next_Character then takes its WIZ branch.
      rdbStormFront.Checked = (_LastFE = LastFEOptionDefault)
      rdbWizard.Checked = (_LastFE = "WIZ")
    End Sub
    Public Sub HandleMessage_Unloaded(ByVal Message As UnloadedMessage)
      ' Credentials are written to options on every keystroke, so they are blanked here unless
      ' Remember is checked when the client unloads.
      If Not chbRemember.Checked Then
        Me.ChangeOptionValue(UsernameOptionName, "")
        Me.ChangeOptionValue(PasswordOptionName, "")
      End If
    End Sub
    ''' <summary>
    ''' Copies a changed option into its field by matching the option name. TryCast leaves a string
    ''' field Nothing when the new value is not a String. DirectCast throws if a Boolean option
    ''' carries any other type.
    ''' </summary>
    Public Sub HandleMessage_OptionValueChanged(ByVal Message As OptionValueChangedMessage)
      If Message.Name = SaveLoginInfoOptionName Then
        _SaveLoginInformation = DirectCast(Message.NewValue, Boolean)
      ElseIf Message.Name = UsernameOptionName Then
        _StoredUsername = TryCast(Message.NewValue, String)
      ElseIf Message.Name = PasswordOptionName Then
        _StoredPassword = TryCast(Message.NewValue, String)
      ElseIf Message.Name = ShowAvailGamesOptionName Then
        _ShowAvailGames = DirectCast(Message.NewValue, Boolean)
      ElseIf Message.Name = LastGameOptionName Then
        _LastGame = TryCast(Message.NewValue, String)
      ElseIf Message.Name = LastCharOptionName Then
        _LastChar = TryCast(Message.NewValue, String)
      ElseIf Message.Name = LastFEOptionName Then
        _LastFE = TryCast(Message.NewValue, String)
      End If
    End Sub

    ''' <summary>
    ''' Answers host queries about the current login. The text boxes are read live. The game,
    ''' character and front-end values come from the fields set while moving through the pages.
    ''' </summary>
    Public Overrides Function GetProperty(ByVal [Property] As LoginClientProperty) As Object
      Select Case [Property]
        Case LoginClientProperty.HelpText
          Return HelpText

        Case LoginClientProperty.Username
          Return Me.txtUsername.Text

        Case LoginClientProperty.Password
          Return Me.txtPassword.Text

        Case LoginClientProperty.GameCode
          ' Requires a game to have been chosen in Next_Game. _SelectedGame starts as Nothing, so
          ' this case dereferences Nothing before then.
          Return _SelectedGame.Code

        Case LoginClientProperty.CharCode
          ' Both values stay Nothing until Next_Character runs. _SelectedChar holds the character
          ' code and _SelectedFE holds STORM or WIZ.
          Return _SelectedChar

        Case LoginClientProperty.FECode
          Return _SelectedFE

        Case Else
          Return Nothing
      End Select
    End Function
    ''' <summary>
    ''' Shows the dialog modally and blocks until it closes. Only Next_Character sets DialogResult
    ''' to OK after storing _SalFile. Any other way of closing returns Nothing.
    ''' </summary>
    Public Overrides Function Login(ByVal Args() As String) As SalFile

      If Me.ShowDialog() <> DialogResult.OK Then
        Return Nothing
      Else
        Return _SalFile
      End If
    End Function

    ''' <summary>
    ''' Back and Next are shared by all three pages. ChangeState enables or disables them for each
    ''' page.
    ''' </summary>
    Private btnBack As Button
    Private btnNext As Button

    Private stbStatus As StatusBar

    ''' <summary>
    ''' Login page controls, all parented to pnlLogin.
    ''' </summary>
    Private pnlLogin As Panel
    Private lblLoginTitle As Label
    Private lblUsername As Label
    Private lblPassword As Label
    Private txtUsername As TextBox
    Private txtPassword As TextBox
    Private btnOptions As Button
    Private chbRemember As CheckBox
    Private lblTerms As LinkLabel

    ''' <summary>
    ''' Game page controls, all parented to pnlGame.
    ''' </summary>
    Private pnlGame As Panel
    Private lblGameTitle As Label
    Private lblAccountName As Label
    Private lsvGames As System.Windows.Forms.ListView
    Private lscGameCode As System.Windows.Forms.ColumnHeader
    Private lscGameName As System.Windows.Forms.ColumnHeader
    Private lscGameAccess As System.Windows.Forms.ColumnHeader
    Private chbAllowedGames As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Character page controls, all parented to pnlCharacter.
    ''' </summary>
    Private pnlCharacter As Panel
    Private lblCharTitle As Label
    Private lsvChars As System.Windows.Forms.ListView
    Private lscCharCode As System.Windows.Forms.ColumnHeader
    Private lscCharName As System.Windows.Forms.ColumnHeader
    Private lblGameName As System.Windows.Forms.Label
    Private lblCharSlots As System.Windows.Forms.Label
    Private rdbStormFront As System.Windows.Forms.RadioButton
    Private rdbWizard As System.Windows.Forms.RadioButton

    ''' <summary>
    ''' Builds every control in code, sets its layout and wires its event handlers. The three panels
    ''' overlap at the same position, and the shared buttons and status bar sit below them.
    ''' </summary>
    Private Sub InitializeControls()
      Me.btnBack = New System.Windows.Forms.Button
      Me.btnNext = New System.Windows.Forms.Button

      Me.stbStatus = New System.Windows.Forms.StatusBar

      Me.pnlLogin = New System.Windows.Forms.Panel
      Me.lblLoginTitle = New System.Windows.Forms.Label
      Me.lblUsername = New System.Windows.Forms.Label
      Me.lblPassword = New System.Windows.Forms.Label
      Me.txtUsername = New System.Windows.Forms.TextBox
      Me.txtPassword = New System.Windows.Forms.TextBox
      Me.btnOptions = New System.Windows.Forms.Button
      Me.chbRemember = New System.Windows.Forms.CheckBox
      Me.lblTerms = New System.Windows.Forms.LinkLabel
      Me.pnlGame = New System.Windows.Forms.Panel
      Me.lblGameTitle = New System.Windows.Forms.Label
      Me.lblAccountName = New System.Windows.Forms.Label
      Me.lsvGames = New System.Windows.Forms.ListView
      Me.lscGameCode = New System.Windows.Forms.ColumnHeader
      Me.lscGameName = New System.Windows.Forms.ColumnHeader
      Me.lscGameAccess = New System.Windows.Forms.ColumnHeader
      Me.chbAllowedGames = New System.Windows.Forms.CheckBox
      Me.pnlCharacter = New System.Windows.Forms.Panel
      Me.lblCharTitle = New System.Windows.Forms.Label
      Me.lblGameName = New System.Windows.Forms.Label
      Me.lblCharSlots = New System.Windows.Forms.Label
      Me.lsvChars = New System.Windows.Forms.ListView
      Me.lscCharName = New System.Windows.Forms.ColumnHeader
      Me.lscCharCode = New System.Windows.Forms.ColumnHeader
      Me.rdbStormFront = New System.Windows.Forms.RadioButton
      Me.rdbWizard = New System.Windows.Forms.RadioButton
      ' Layout is suspended on the form and each panel while the controls are configured, then
      ' resumed at the end so positions are applied in one pass.
      Me.pnlLogin.SuspendLayout()
      Me.pnlGame.SuspendLayout()
      Me.pnlCharacter.SuspendLayout()
      Me.SuspendLayout()
      '
      'btnBack
      '
      Me.btnBack.Enabled = False
      Me.btnBack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
      ' The panels are 248 high, so buttons at y 252 sit just below whichever panel is visible.
      Me.btnBack.Location = New System.Drawing.Point(8, 252)
      Me.btnBack.Name = "btnBack"
      Me.btnBack.TabIndex = 4
      Me.btnBack.Text = "<< Back"
      ' Both button handlers act on _State rather than on the visible panel.
      AddHandler Me.btnBack.Click, AddressOf btnBack_Click
      '
      'btnNext
      '
      Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
      Me.btnNext.Location = New System.Drawing.Point(208, 252)
      Me.btnNext.Name = "btnNext"
      Me.btnNext.TabIndex = 5
      Me.btnNext.Text = "Next >>"
      AddHandler Me.btnNext.Click, AddressOf btnNext_Click
      '
      'stbStatus
      '
      Me.stbStatus.Location = New System.Drawing.Point(0, 281)
      Me.stbStatus.Name = "stbStatus"
      ' Placed at y 281 with height 22, so the status bar fills the bottom of the 303-high client
      ' area exactly.
      Me.stbStatus.Size = New System.Drawing.Size(292, 22)
      Me.stbStatus.SizingGrip = False
      Me.stbStatus.Text = "Welcome to Black Lightning"
      '
      'pnlLogin
      '
      Me.pnlLogin.Location = New System.Drawing.Point(0, 0)
      Me.pnlLogin.Name = "pnlLogin"
      ' All three panels are 292 by 248 at (0, 0), stacked on top of each other. Only the Visible
      ' flag that ChangeState sets decides which one is seen.
      Me.pnlLogin.Size = New System.Drawing.Size(292, 248)
      Me.pnlLogin.TabIndex = 1
      Me.pnlLogin.Visible = True
      Me.pnlLogin.Controls.Add(Me.lblLoginTitle)
      Me.pnlLogin.Controls.Add(Me.lblUsername)
      Me.pnlLogin.Controls.Add(Me.txtUsername)
      Me.pnlLogin.Controls.Add(Me.lblPassword)
      Me.pnlLogin.Controls.Add(Me.txtPassword)
      Me.pnlLogin.Controls.Add(Me.btnOptions)
      Me.pnlLogin.Controls.Add(Me.chbRemember)
      Me.pnlLogin.Controls.Add(Me.lblTerms)
      '
      'lblLoginTitle
      '
      Me.lblLoginTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblLoginTitle.Location = New System.Drawing.Point(8, 8)
      Me.lblLoginTitle.Name = "lblLoginTitle"
      Me.lblLoginTitle.Size = New System.Drawing.Size(276, 40)
      Me.lblLoginTitle.Text = "Login to Play.Net"
      Me.lblLoginTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'lblUsername
      '
      Me.lblUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblUsername.Location = New System.Drawing.Point(16, 64)
      Me.lblUsername.Name = "lblUsername"
      Me.lblUsername.Size = New System.Drawing.Size(96, 26)
      Me.lblUsername.Text = "Username:"
      Me.lblUsername.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'lblPassword
      '
      Me.lblPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblPassword.Location = New System.Drawing.Point(16, 104)
      Me.lblPassword.Name = "lblPassword"
      Me.lblPassword.Size = New System.Drawing.Size(96, 26)
      Me.lblPassword.Text = "Password:"
      Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'txtUsername
      '
      Me.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      Me.txtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.txtUsername.Location = New System.Drawing.Point(112, 64)
      Me.txtUsername.Name = "txtUsername"
      Me.txtUsername.Size = New System.Drawing.Size(168, 26)
      Me.txtUsername.TabIndex = 1
      Me.txtUsername.Text = ""
      ' Every edit writes the username option and clears the cached game list.
      AddHandler Me.txtUsername.TextChanged, AddressOf txtUsername_TextChanged
      '
      'txtPassword
      '
      Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.txtPassword.Location = New System.Drawing.Point(112, 104)
      Me.txtPassword.Name = "txtPassword"
      ' Masks the typed characters so the password is not shown on screen.
      Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
      Me.txtPassword.Size = New System.Drawing.Size(168, 26)
      Me.txtPassword.TabIndex = 2
      Me.txtPassword.Text = ""
      AddHandler Me.txtPassword.TextChanged, AddressOf txtPassword_TextChanged
      '
      'btnOptions
      '
      Me.btnOptions.FlatStyle = System.Windows.Forms.FlatStyle.Flat
      Me.btnOptions.Location = New System.Drawing.Point(16, 144)
      Me.btnOptions.Name = "btnOptions"
      Me.btnOptions.TabIndex = 3
      Me.btnOptions.Text = "Options"
      AddHandler Me.btnOptions.Click, AddressOf btnOptions_Click
      '
      'chbRemember
      '
      Me.chbRemember.FlatStyle = System.Windows.Forms.FlatStyle.Flat
      Me.chbRemember.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.chbRemember.Location = New System.Drawing.Point(112, 144)
      Me.chbRemember.Name = "chbRemember"
      Me.chbRemember.Size = New System.Drawing.Size(172, 24)
      Me.chbRemember.TabIndex = 4
      ' The checkbox caption reuses the option name, so changing the constant changes the visible
      ' text too.
      Me.chbRemember.Text = SaveLoginInfoOptionName
      ' Toggling writes the Save Login Information option immediately. HandleMessage_Unloaded then
      ' reads the box itself, not the option.
      AddHandler Me.chbRemember.CheckedChanged, AddressOf chbRemember_CheckedChanged
      '
      'lblTerms
      '
      Me.lblTerms.LinkArea = New System.Windows.Forms.LinkArea(133, 46)
      Me.lblTerms.Location = New System.Drawing.Point(16, 178)
      Me.lblTerms.Name = "lblTerms"
      Me.lblTerms.Size = New System.Drawing.Size(264, 56)
      Me.lblTerms.TabIndex = 5
      Me.lblTerms.TabStop = True
      ' LinkArea counts characters of this text, starting at index 133 for 46 characters. Editing
      ' the wording moves the clickable span, so both must be kept in step.
      Me.lblTerms.Text = "By entering your name and password, you're accepting the Simutronics Terms and Co" & _
          "nditions.  These terms are available for viewing at http://www.play.net/playdotn" & _
          "et/simu_policy.asp"
      Me.lblTerms.TextAlign = System.Drawing.ContentAlignment.BottomLeft
      ' Clicking the link opens the terms page.
      AddHandler Me.lblTerms.LinkClicked, AddressOf lblTerms_LinkClicked
      '
      'pnlGame
      '
      Me.pnlGame.Dock = System.Windows.Forms.DockStyle.Top
      Me.pnlGame.Location = New System.Drawing.Point(0, 0)
      Me.pnlGame.Name = "pnlGame"
      Me.pnlGame.Size = New System.Drawing.Size(292, 248)
      Me.pnlGame.TabIndex = 2
      ' Hidden at start. ChangeState makes it visible only when the Game page is entered.
      Me.pnlGame.Visible = False
      Me.pnlGame.Controls.Add(Me.lblGameTitle)
      Me.pnlGame.Controls.Add(Me.lblAccountName)
      Me.pnlGame.Controls.Add(Me.lsvGames)
      Me.pnlGame.Controls.Add(Me.chbAllowedGames)
      '
      'lblGameTitle
      '
      Me.lblGameTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblGameTitle.Location = New System.Drawing.Point(16, 8)
      Me.lblGameTitle.Name = "lblGameTitle"
      Me.lblGameTitle.Size = New System.Drawing.Size(264, 40)
      Me.lblGameTitle.Text = "Select Game"
      Me.lblGameTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'lblAccountName
      '
      Me.lblAccountName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblAccountName.Location = New System.Drawing.Point(8, 44)
      Me.lblAccountName.Name = "lblAccountName"
      Me.lblAccountName.Size = New System.Drawing.Size(276, 28)
      Me.lblAccountName.Text = ""
      Me.lblAccountName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'lsvGames
      '
      Me.lsvGames.Activation = System.Windows.Forms.ItemActivation.Standard
      Me.lsvGames.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      ' Column order is code, name, access. This must match the string array built in
      ' PopulateGamesList and the SubItems(0) read as the game code in Next_Game.
      Me.lsvGames.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.lscGameCode, Me.lscGameName, Me.lscGameAccess})
      Me.lsvGames.FullRowSelect = True
      Me.lsvGames.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
      Me.lsvGames.HideSelection = False
      Me.lsvGames.HoverSelection = False
      Me.lsvGames.LabelWrap = False
      Me.lsvGames.Location = New System.Drawing.Point(8, 72)
      ' Single selection lets Next_Game take SelectedItems(0) as the only choice. HideSelection
      ' False keeps the preselected last game highlighted when focus moves away.
      Me.lsvGames.MultiSelect = False
      Me.lsvGames.Name = "lsvGames"
      Me.lsvGames.Size = New System.Drawing.Size(276, 152)
      ' Ascending sort orders rows by the first column, the game code, so row order can differ
      ' from the order of _Games.
      Me.lsvGames.Sorting = System.Windows.Forms.SortOrder.Ascending
      Me.lsvGames.TabIndex = 1
      Me.lsvGames.View = System.Windows.Forms.View.Details
      ' With Standard activation, activating a row runs the same path as pressing Next.
      AddHandler Me.lsvGames.ItemActivate, AddressOf lsvGames_ItemActivate
      '
      'lscGameCode
      '
      Me.lscGameCode.Text = "Code"
      Me.lscGameCode.Width = 40
      '
      'lscGameName
      '
      Me.lscGameName.Text = "Name"
      Me.lscGameName.Width = 160
      '
      'lscGameAccess
      '
      Me.lscGameAccess.Text = "Access"
      Me.lscGameAccess.Width = 60
      '
      'chbAllowedGames
      '
      Me.chbAllowedGames.FlatStyle = System.Windows.Forms.FlatStyle.Flat
      Me.chbAllowedGames.Location = New System.Drawing.Point(8, 224)
      Me.chbAllowedGames.Name = "chbAllowedGames"
      Me.chbAllowedGames.Size = New System.Drawing.Size(276, 24)
      Me.chbAllowedGames.TabIndex = 2
      Me.chbAllowedGames.Text = "Only display games that my account can access"
      ' Toggling refilters the list and persists the choice.
      AddHandler Me.chbAllowedGames.CheckedChanged, AddressOf chbAllowedGames_CheckedChanged
      '
      'pnlCharacter
      '
      Me.pnlCharacter.Location = New System.Drawing.Point(0, 0)
      Me.pnlCharacter.Name = "pnlCharacter"
      Me.pnlCharacter.Size = New System.Drawing.Size(292, 248)
      Me.pnlCharacter.TabIndex = 3
      Me.pnlCharacter.Visible = False
      Me.pnlCharacter.Controls.Add(Me.lblCharTitle)
      Me.pnlCharacter.Controls.Add(Me.lblGameName)
      Me.pnlCharacter.Controls.Add(Me.lblCharSlots)
      Me.pnlCharacter.Controls.Add(Me.lsvChars)
      Me.pnlCharacter.Controls.Add(Me.rdbStormFront)
      Me.pnlCharacter.Controls.Add(Me.rdbWizard)
      '
      'lblCharTitle
      '
      Me.lblCharTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblCharTitle.Location = New System.Drawing.Point(8, 8)
      Me.lblCharTitle.Name = "lblCharTitle"
      Me.lblCharTitle.Size = New System.Drawing.Size(276, 40)
      Me.lblCharTitle.Text = "Select Character"
      Me.lblCharTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'lblGameName
      '
      Me.lblGameName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblGameName.Location = New System.Drawing.Point(8, 44)
      Me.lblGameName.Name = "lblAccess"
      Me.lblGameName.Size = New System.Drawing.Size(226, 28)
      Me.lblGameName.Text = "Access:"
      Me.lblGameName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'lblCharSlots
      '
      Me.lblCharSlots.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblCharSlots.Location = New System.Drawing.Point(234, 44)
      Me.lblCharSlots.Name = "lblCharSlots"
      Me.lblCharSlots.Size = New System.Drawing.Size(50, 28)
      Me.lblCharSlots.Text = "Slots Used:"
      Me.lblCharSlots.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      '
      'lsvChars
      '
      Me.lsvChars.Activation = System.Windows.Forms.ItemActivation.Standard
      Me.lsvChars.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      Me.lsvChars.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.lscCharName, Me.lscCharCode})
      Me.lsvChars.FullRowSelect = True
      Me.lsvChars.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
      Me.lsvChars.HideSelection = False
      Me.lsvChars.LabelWrap = False
      Me.lsvChars.Location = New System.Drawing.Point(8, 72)
      Me.lsvChars.MultiSelect = False
      Me.lsvChars.Name = "lsvChars"
      Me.lsvChars.Size = New System.Drawing.Size(276, 152)
      Me.lsvChars.Sorting = System.Windows.Forms.SortOrder.Ascending
      Me.lsvChars.TabIndex = 1
      Me.lsvChars.View = System.Windows.Forms.View.Details
      ' Activating a character row runs the same path as pressing Next.
      AddHandler Me.lsvChars.ItemActivate, AddressOf lsvChars_ItemActivate
      '
      'lscCharCode
      '
      Me.lscCharCode.Text = "Code"
      Me.lscCharCode.Width = 130
      '
      'lscCharName
      '
      Me.lscCharName.Text = "Name"
      Me.lscCharName.Width = 130
      '
      'rdbStormFront
      '
      Me.rdbStormFront.Checked = True
      Me.rdbStormFront.Location = New System.Drawing.Point(56, 230)
      Me.rdbStormFront.Name = "rdbStormFront"
      Me.rdbStormFront.Size = New System.Drawing.Size(90, 16)
      Me.rdbStormFront.Text = "StormFront"
      '
      'rdbWizard
      '
      Me.rdbWizard.Location = New System.Drawing.Point(162, 230)
      Me.rdbWizard.Name = "rdbWizard"
      Me.rdbWizard.Size = New System.Drawing.Size(90, 16)
      Me.rdbWizard.Text = "Wizard"
      '
      'BLSGE
      '
      Me.AcceptButton = Me.btnNext
      Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 13.0!)
      Me.BackColor = System.Drawing.SystemColors.Control
      Me.ClientSize = New System.Drawing.Size(292, 303)
      ' Starts as None. ShowDialog returns whatever this holds when the form closes, and closing
      ' through the window frame gives Cancel, so Login returns Nothing.
      Me.DialogResult = System.Windows.Forms.DialogResult.None
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
      Me.MaximizeBox = False
      Me.Name = "BLSGE"
      Me.Text = "Black Lightning"
      Me.Controls.Add(Me.btnBack)
      Me.Controls.Add(Me.btnNext)
      Me.Controls.Add(Me.stbStatus)
      Me.Controls.Add(Me.pnlLogin)
      Me.Controls.Add(Me.pnlGame)
      Me.Controls.Add(Me.pnlCharacter)
      ' Closed fires however the form is shut, including mid-sequence, so any open connection is
      ' released there.
      AddHandler Me.Closed, AddressOf this_Closed
      ' ResumeLayout(False) restores layout without forcing an immediate pass. The form lays out
      ' when it is first shown.
      Me.pnlLogin.ResumeLayout(False)
      Me.pnlGame.ResumeLayout(False)
      Me.pnlCharacter.ResumeLayout(False)
      Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' All progress and error text goes to the single status bar, overwriting the previous message.
    ''' </summary>
    Private Sub SetStatus(ByVal Status As String)
      Me.stbStatus.Text = Status
    End Sub
    ''' <summary>
    ''' Enters or leaves one page. Enter shows the page's panel, enables its controls and focuses
    ''' its list or text box. Leaving hides and disables them and shows the wait cursor. Each Next
    ''' handler leaves the current page before network work, then enters the next page or re-enters
    ''' the same one. DefaultMessage False keeps an error already in the status bar.
    ''' </summary>
    Private Sub ChangeState(ByVal S As State, ByVal Enter As Boolean, ByVal DefaultMessage As Boolean)
      Select Case S
        Case State.Login
          ' Login has no previous page, so Back is disabled on entry. It is enabled when Login is
          ' left, and the Game page's entry then sets both buttons again.
          Me.btnBack.Enabled = Not Enter
          Me.btnNext.Enabled = Enter

          Me.txtUsername.Enabled = Enter
          Me.txtPassword.Enabled = Enter
          Me.btnOptions.Enabled = Enter
          Me.chbRemember.Enabled = Enter

          Me.pnlLogin.Visible = Enter

          ' Focus and default status text apply only on entry. Leaving a page changes neither.
          If Enter Then
            Me.txtUsername.Focus()
            If DefaultMessage Then
              Me.SetStatus("Enter your username and password.")
            End If
          End If

        Case State.Game
          Me.btnBack.Enabled = Enter
          Me.btnNext.Enabled = Enter

          Me.lsvGames.Enabled = Enter
          Me.chbAllowedGames.Enabled = Enter

          Me.pnlGame.Visible = Enter

          If Enter Then
            Me.lsvGames.Focus()
            If DefaultMessage Then
              Me.SetStatus("Select the game you want to play.")
            End If
          End If

        Case State.Character
          Me.btnBack.Enabled = Enter
          Me.btnNext.Enabled = Enter

          Me.lsvChars.Enabled = Enter

          Me.pnlCharacter.Visible = Enter

          If Enter Then
            Me.lsvChars.Focus()
            If DefaultMessage Then
              Me.SetStatus("Select the character you want to play.")
            End If
          End If

      End Select

      ' Leaving does not change _State. The next Enter call records the new page.
      If Enter Then
        _State = S
      End If

      ' Example: ChangeState(State.Game, False, False) shows the wait cursor during lookups, and
      ' the following Enter call restores the default cursor.
      System.Windows.Forms.Cursor.Current = If(Enter, System.Windows.Forms.Cursors.Default, System.Windows.Forms.Cursors.WaitCursor)
    End Sub
    ''' <summary>
    ''' Disconnects when the form closes while a connection is still open, for example after Cancel
    ''' on the game page.
    ''' </summary>
    Private Sub this_Closed(ByVal Sender As Object, ByVal e As System.EventArgs)
      If Me.Connected Then
        Me.SetStatus("Disconnecting...")
        Me.Disconnect()
      End If
    End Sub

    ''' <summary>
    ''' On the Login page _State matches neither case, so Back does nothing there. The button is
    ''' also disabled on that page.
    ''' </summary>
    Private Sub btnBack_Click(ByVal Sender As Object, ByVal e As System.EventArgs)
      Select Case _State
        Case State.Game
          Me.Back_Game()
        Case State.Character
          Me.Back_Character()
      End Select
    End Sub
    ''' <summary>
    ''' Runs the forward step for the current page. Each step validates its input and either
    ''' advances or re-enters its own page.
    ''' </summary>
    Private Sub btnNext_Click(ByVal Sender As Object, ByVal e As System.EventArgs)
      Select Case _State
        Case State.Login
          Me.Next_Login()
        Case State.Game
          Me.Next_Game()
        Case State.Character
          Me.Next_Character()
      End Select
    End Sub

    ''' <summary>
    ''' Every keystroke writes the option, so credentials are stored while typing.
    ''' HandleMessage_Unloaded clears them later if Remember is off. Changed credentials are
    ''' authenticated again, so the game list of the old ones is dropped.
    ''' </summary>
    Private Sub txtUsername_TextChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
      Me.ChangeOptionValue(UsernameOptionName, Me.txtUsername.Text)
      _Games = Nothing
    End Sub
    Private Sub txtPassword_TextChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
      Me.ChangeOptionValue(PasswordOptionName, Me.txtPassword.Text)
      _Games = Nothing
    End Sub

    ''' <summary>
    ''' The options dialog can change any setting. Afterwards the controls are reloaded from the
    ''' mirrored fields, which in turn fires their change handlers and writes the same values back.
    ''' </summary>
    Private Sub btnOptions_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs)
      Me.ShowOptions()
      Me.chbRemember.Checked = _SaveLoginInformation
      Me.txtUsername.Text = _StoredUsername
      Me.txtPassword.Text = _StoredPassword
      Me.chbAllowedGames.Checked = _ShowAvailGames
    End Sub

    ''' <summary>
    ''' Persists the checkbox state. HandleMessage_Unloaded reads the box to decide whether to blank
    ''' the stored credentials.
    ''' </summary>
    Private Sub chbRemember_CheckedChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
      Me.ChangeOptionValue(SaveLoginInfoOptionName, Me.chbRemember.Checked)
    End Sub

    ''' <summary>
    ''' Passes TermsURL to Process.Start, which opens it with the shell's default handler.
    ''' </summary>
    Private Sub lblTerms_LinkClicked(ByVal Sender As Object, ByVal e As EventArgs)
      System.Diagnostics.Process.Start(TermsURL)
    End Sub

    ''' <summary>
    ''' Set only by Next_Character and returned by Login once the dialog closes with OK.
    ''' </summary>
    Private _SalFile As SalFile = Nothing

    ''' <summary>
    ''' Game list of the current login. The text box handlers clear it whenever the credentials are
    ''' edited, which forces Next_Login to authenticate again.
    ''' </summary>
    Private _Games As List(Of GameInfo) = Nothing
    Private _SelectedGame As GameInfo = Nothing
    ''' <summary>
    ''' Character list of _SelectedGame. It is cleared on each new login so Next_Game cannot reuse
    ''' characters from an earlier account.
    ''' </summary>
    Private _Chars As CharacterList = Nothing
    Private _SelectedChar As String = Nothing
    ''' <summary>
    ''' Front-end code chosen on the last page: STORM or WIZ.
    ''' </summary>
    Private _SelectedFE As String = Nothing
    ''' <summary>
    ''' Leaves the Login page first, which disables input and shows the wait cursor during the
    ''' network steps.
    ''' </summary>
    Private Sub Next_Login()
      Me.ChangeState(State.Login, False, False)

      ' A cached game list is reused only while the connection is still open and the credentials
      ' are the same, for example after Back from the game page. Otherwise the whole login
      ' sequence runs again.
      If _Games IsNot Nothing AndAlso Me.Connected Then
        Me.ChangeState(State.Game, True, True)
      Else
        ' The connection is opened only when none is already open. The status shows the port in
        ' use.
        Me.SetStatus("Connecting to eaccess.play.net:" & LoginServerPort.ToString & "...")
        If Not Me.Connected Then
          ' Any exception from Connect sends the user back to the Login page with the error kept
          ' in the status bar.
          Try
            Me.Connect()
          Catch
            Me.SetStatus("Unable to connect to eaccess.play.net:" & LoginServerPort.ToString & ".")
            Me.ChangeState(State.Login, True, False)
            Exit Sub
          End Try
        End If

        ' The server key is needed before the password can be encrypted, and the encrypted form is
        ' what Authenticate receives.
        Me.SetStatus("Requesting encryption key...")
        Dim key As String = Me.GetEncryptionKey()

        Me.SetStatus("Encrypting password...")
        Dim encrPass As String = Me.EncryptPassword(Me.txtPassword.Text, key)

        Me.SetStatus("Authenticating username: " & Me.txtUsername.Text & "...")
        ' Only AuthenticationException is caught here. Other exception types propagate out of
        ' Next_Login.
        Try
          Me.Authenticate(Me.txtUsername.Text, encrPass)
        Catch ex As System.Security.Authentication.AuthenticationException
          Me.SetStatus("Error: " & ex.Message)
          Me.ChangeState(State.Login, True, False)
          Exit Sub
        End Try

        ' Shown in uppercase above the game list, whatever case was typed.
        Me.lblAccountName.Text = Me.txtUsername.Text.ToUpper()

        Me.SetStatus("Retrieving game list...")
        _Games = Me.GetGameList()
        ' _Chars is reset in step with the new game list, so the cache check in Next_Game fails
        ' and characters are fetched again.
        _Chars = Nothing
        ' Each game takes two lookups that fill in its type and subscription on the GameInfo
        ' objects held in _Games. PopulateGamesList filters on that subscription.
        For Each game As GameInfo In _Games
          Me.SetStatus("Looking up game: " & game.Name)
          game.Type = Me.GetGameType(game.Code)
          game.Subscription = Me.GetSubscription(game.Code)
        Next

        ' The list is built after the lookups because the filter and the Access column both need
        ' Subscription.
        Me.PopulateGamesList()

        Me.ChangeState(State.Game, True, True)
      End If
    End Sub
    ''' <summary>
    ''' Does nothing until a game list exists. This matters because chbAllowedGames is set during
    ''' load, before any login has happened.
    ''' </summary>
    Private Sub PopulateGamesList()
      If _Games Is Nothing Then Exit Sub

      Me.lsvGames.Items.Clear()
      For Each game As GameInfo In _Games
        Dim shouldSkip As Boolean = True

        ' With the box unchecked every game is listed. With it checked only Normal and Premium
        ' subscriptions pass. For example, three games with Normal, Premium and any other value
        ' give two rows.
        If Not (Me.chbAllowedGames.Checked) OrElse _
          game.Subscription = Subscription.Normal OrElse _
          game.Subscription = Subscription.Premium _
        Then
          shouldSkip = False
        End If

        If Not shouldSkip Then
          Dim item As New ListViewItem(New String() {game.Code, game.Name, game.Subscription.ToString()})

          ' Preselects the game played last time, matched by code, so pressing Next continues with
          ' it.
          If game.Code = _LastGame Then
            item.Selected = True
          End If

          Me.lsvGames.Items.Add(item)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Rebuilds the list first, then persists the new filter choice.
    ''' </summary>
    Private Sub chbAllowedGames_CheckedChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
      Me.PopulateGamesList()
      Me.ChangeOptionValue(ShowAvailGamesOptionName, Me.chbAllowedGames.Checked)
    End Sub
    Private Sub lsvGames_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs)
      Me.Next_Game()
    End Sub
    ''' <summary>
    ''' Moves back without any network call. _Games stays cached, so Next from Login returns here at
    ''' once if the connection is still open and the credentials were not edited.
    ''' </summary>
    Private Sub Back_Game()
      Me.ChangeState(State.Game, False, False)
      Me.ChangeState(State.Login, True, True)
    End Sub
    ''' <summary>
    ''' Leaves the Game page before checking the selection, so every path below must enter a page
    ''' again.
    ''' </summary>
    Private Sub Next_Game()
      Me.ChangeState(State.Game, False, False)

      ' The character list is reused only while still connected and for the same game. Moving
      ' from the character page back to the game page and forward again shows the cached list.
      If _Chars IsNot Nothing AndAlso Me.Connected AndAlso Me.lsvGames.SelectedItems.Count > 0 AndAlso Me.lsvGames.SelectedItems(0).Text = _SelectedGame.Code Then
        Me.ChangeState(State.Character, True, True)
      Else
        ' With no row selected, the Game page is re-entered with the error kept in the status bar.
        If Me.lsvGames.SelectedItems.Count = 0 Then
          Me.SetStatus("You must select a game to continue.")
          Me.ChangeState(State.Game, True, False)
        Else
          ' Column 0 of lsvGames is the game code, as set by the column order and by the row array
          ' in PopulateGamesList.
          Dim gameCode As String = Me.lsvGames.SelectedItems.Item(0).SubItems(0).Text

          ' Linear search for the GameInfo with that code. The last-game option is saved only when
          ' a match is found.
          For Each game As GameInfo In _Games
            If game.Code = gameCode Then
              _SelectedGame = game

              Me.ChangeOptionValue(LastGameOptionName, gameCode)
              Exit For
            End If
          Next

          Me.SetStatus("Logging into game: " & _SelectedGame.Name & "...")
          ' The game must be selected on the server before GetCharacterList, since the list is for
          ' that game.
          Me.SelectGame(_SelectedGame.Code)

          Me.SetStatus("Retrieving character list...")
          _Chars = Me.GetCharacterList()
          Me.lblGameName.Text = _SelectedGame.Name
          ' Shown as used over total. For example, 2 slots used of 4 displays 2/4.
          Me.lblCharSlots.Text = _Chars.SlotsUsed.ToString() & "/" & _Chars.SlotsTotal.ToString()
          Me.PopulateCharacterList()

          Me.ChangeState(State.Character, True, True)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Characters maps code to name. Each row is built as name then code, matching the lsvChars
    ''' column order.
    ''' </summary>
    Private Sub PopulateCharacterList()
      Me.lsvChars.Items.Clear()
      For Each kvpair As KeyValuePair(Of String, String) In _Chars.Characters
        Dim item As New ListViewItem(New String() {kvpair.Value, kvpair.Key})

        ' Preselects the character played last time. _LastChar stores the code, so it is compared
        ' against the key.
        If kvpair.Key = _LastChar Then
          item.Selected = True
        End If

        Me.lsvChars.Items.Add(item)
      Next
    End Sub
    Private Sub lsvChars_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs)
      Me.Next_Character()
    End Sub
    ''' <summary>
    ''' Returns to the game list without any network call. _Chars stays cached for the same game.
    ''' </summary>
    Private Sub Back_Character()
      Me.ChangeState(State.Character, False, False)
      Me.ChangeState(State.Game, True, True)
    End Sub
    ''' <summary>
    ''' Final step: validate the choice, persist it, fetch the SalFile, disconnect and close with
    ''' OK.
    ''' </summary>
    Private Sub Next_Character()
      Me.ChangeState(State.Character, False, False)

      If Me.lsvChars.SelectedItems.Count = 0 Then
        Me.SetStatus("You must select a character to continue.")
        Me.ChangeState(State.Character, True, False)
        Exit Sub
      End If

      ' Column 0 of lsvChars holds the character name and column 1 holds the code. This follows
      ' from the column order in InitializeControls and the {Value, Key} item built in
      ' PopulateCharacterList. Reordering either one swaps the name and the code passed to
      ' GetSalFile.
      Dim charName As String = Me.lsvChars.SelectedItems(0).SubItems(0).Text

      _SelectedChar = Me.lsvChars.SelectedItems(0).SubItems(1).Text
      ' Same radio test as the GetSalFile call below. rdbStormFront gives STORM, and anything
      ' else, including neither box checked, gives WIZ.
      _SelectedFE = If(Me.rdbStormFront.Checked, LastFEOptionDefault, "WIZ")

      ' Persisted so the next load preselects this character and front end.
      Me.ChangeOptionValue(LastCharOptionName, _SelectedChar)
      Me.ChangeOptionValue(LastFEOptionName, _SelectedFE)

      ' GetSalFile takes the character code, its display name and the front-end enum chosen by the
      ' same radio button.
      _SalFile = Me.GetSalFile(_SelectedChar, charName, If(Me.rdbStormFront.Checked, FrontEnd.StormFront, FrontEnd.Wizard))

      Me.SetStatus("Disconnecting...")
      ' The connection is closed before the form closes, so only the SalFile is handed back to the
      ' caller.
      Me.Disconnect()

      Me.SetStatus("Launching game...")
      ' Setting OK makes ShowDialog in Login return OK, so Login returns _SalFile instead of
      ' Nothing.
      Me.DialogResult = DialogResult.OK
      Me.Close()
    End Sub
  End Class
End Namespace
