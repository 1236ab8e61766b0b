Imports TelroVik.Configuration

Namespace BlackLightning
    ''' <summary>
    ''' The login settings that the launcher saved: an INI file with one [Login] section.
    ''' </summary>
    Friend Class SGESettings
        ''' <summary>
        ''' Every property reads its key from this one section.
        ''' </summary>
        Private Const Section As String = "Login"
        Private _File As IniFile

        Public Sub New(ByVal Filename As String)
            _File = New IniFile(Filename)
        End Sub

        ''' The settings file in the user's application data folder.
        Public Shared Function FindFile() As String
            ' Only builds the path and does not check whether the file exists.
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SGE.ini")
        End Function

        Public ReadOnly Property Character() As String
            Get
                ' Each property reads through the IniFile on every access; nothing is cached here.
                Return _File(Section, "Character")
            End Get
        End Property

        Public ReadOnly Property Username() As String
            Get
                Return _File(Section, "Username")
            End Get
        End Property

        Public ReadOnly Property Game() As String
            Get
                Return _File(Section, "Game")
            End Get
        End Property

        Public ReadOnly Property FrontEnd() As String
            Get
                Return _File(Section, "FrontEnd")
            End Get
        End Property

        Public ReadOnly Property Password() As String
            Get
                Return _File(Section, "Password")
            End Get
        End Property

        Public ReadOnly Property RememberPassword() As Boolean
            Get
                ' True only for exactly "1". Values such as "true" or "yes", or any other text,
                ' give False.
                Return _File(Section, "RememberPassword") = "1"
            End Get
        End Property
    End Class
End Namespace
