Namespace BlackLightning
    ''' <summary>Asks for the launcher's path, typed in or browsed to.</summary>
    Friend Class LauncherDialog
        Inherits Form

        Private txtLauncherPath As New TextBox
        Private WithEvents btnBrowse As New Button
        Private btnOK As New Button
        Private btnCancel As New Button

        ''' <summary>
        ''' The layout is built in code. Because btnOK and btnCancel carry DialogResult values and
        ''' are the form's AcceptButton and CancelButton, Enter and Esc close a modal ShowDialog
        ''' with OK or Cancel.
        ''' </summary>
        Public Sub New()
            Dim lblPrompt As New Label
            lblPrompt.Location = New Point(8, 8)
            lblPrompt.Size = New Size(376, 32)
            lblPrompt.Text = "The launcher could not be found. Enter the full path and filename of the launcher:"
            txtLauncherPath.Location = New Point(8, 44)
            txtLauncherPath.Size = New Size(296, 20)
            btnBrowse.Location = New Point(312, 42)
            btnBrowse.Text = "Browse..."
            btnOK.Location = New Point(228, 76)
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnCancel.Location = New Point(312, 76)
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            Me.AcceptButton = btnOK
            Me.CancelButton = btnCancel
            Me.ClientSize = New Size(392, 108)
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Text = "Black Lightning"
            Me.Controls.AddRange(New Control() {lblPrompt, txtLauncherPath, btnBrowse, btnOK, btnCancel})
        End Sub

        ''' <summary>
        ''' Returns whatever is in the text box, unchecked. The caller must verify that the file
        ''' exists. Setting it prefills the box.
        ''' </summary>
        Public Property LauncherPath() As String
            Get
                Return txtLauncherPath.Text
            End Get
            Set(ByVal Value As String)
                txtLauncherPath.Text = Value
            End Set
        End Property

        ''' <summary>
        ''' The browser opens at the current text. Only OK replaces the path, so cancelling keeps
        ''' what was typed.
        ''' </summary>
        Private Sub btnBrowse_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
            Dim Browser As New OpenFileDialog
            Browser.FileName = LauncherPath
            If Browser.ShowDialog(Me) = DialogResult.OK Then LauncherPath = Browser.FileName
        End Sub
    End Class
End Namespace
