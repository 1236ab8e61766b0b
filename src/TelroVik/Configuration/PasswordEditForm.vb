Namespace TelroVik.Configuration
    ''' <summary>
    ''' Implements a simple form that contains a password
    ''' editibg text box.
    ''' </summary>
    Partial Public Class PasswordEditForm
        Inherits Form

        ''' <summary>
        ''' Instantiates a new PasswordEditForm.
        ''' </summary>
        Public Sub New()
            ' Attempt to initialize components.  Should be an
            ' automatically generated method.
            InitializeComponent()

        End Sub

        ''' <summary>
        ''' Gets or sets the password in the edit box.
        ''' </summary>
        ''' <remarks>This is the actual value being edited.</remarks>
        Public Property Password() As String
            Get
                ' Returns the plain text; PasswordChar only masks what is shown.
                Return txtPassword.Text
            End Get
            Set(ByVal Value As String)
                ' The Shown handler selects all of this text, so typing replaces the old password.
                txtPassword.Text = Value
            End Set
        End Property

        ''' <summary>
        ''' Selects the entirety of the text box's text.
        ''' </summary>
        Private Sub this_Shown(ByVal Sender As Object, ByVal e As System.EventArgs)
            ' Select all text in the passsword text box.
            txtPassword.SelectAll()
        End Sub

        ''' <summary>
        ''' Closes the PasswordEditForm, accepting input.
        ''' </summary>
        Private Sub btnOK_Click(ByVal Sender As Object, ByVal e As EventArgs)
            ' Close gracefully.
            Me.DialogResult = DialogResult.OK
            ' DialogResult is set before Close, so the caller of ShowDialog receives OK.
            Me.Close()

        End Sub

        ''' <summary>
        ''' Closes the PasswordEditForm, not taking input.
        ''' </summary>
        Private Sub btnCancel_Click(ByVal Sender As Object, ByVal e As EventArgs)
            ' Close gracefully.
            Me.DialogResult = DialogResult.Cancel
            ' Escape also reaches this handler, because this button is the form's CancelButton.
            Me.Close()

        End Sub
    End Class
End Namespace
