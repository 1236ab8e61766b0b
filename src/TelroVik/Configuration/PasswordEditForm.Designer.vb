Namespace TelroVik.Configuration
    Partial Class PasswordEditForm
        Inherits System.Windows.Forms.Form

        Private txtPassword As TextBox
        Private btnOK As Button
        Private btnCancel As Button

        Private Sub InitializeComponent()
            ' Instantiate components.
            txtPassword = New TextBox
            btnOK = New Button
            btnCancel = New Button

            ' Initialize the password text box.
            txtPassword.Dock = DockStyle.Top
            txtPassword.Font = New Font( _
                                        Control.DefaultFont.FontFamily, _
                                        12, _
                                        FontStyle.Bold _
                                            )
            txtPassword.Name = "txtPassword"
            txtPassword.PasswordChar = "*"c
            txtPassword.TabIndex = 1

            ' Initialize the OK button.
            btnOK.Name = "btnOK"
            btnOK.Location = New Point(21, 34)
            btnOK.TabIndex = 2
            btnOK.Text = "OK"
            AddHandler btnOK.Click, AddressOf btnOK_Click

            ' Initialize the Cancel button.
            btnCancel.Name = "btnCancel"
            btnCancel.Location = New Point(104, 34)
            btnCancel.TabIndex = 3
            btnCancel.Text = "Cancel"
            AddHandler btnCancel.Click, AddressOf btnCancel_Click

            ' Initialize form.
            Me.AcceptButton = btnOK
            Me.CancelButton = btnCancel
            Me.ClientSize = New Size(200, 65)
            Me.DialogResult = DialogResult.Cancel
            Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
            Me.Name = "PasswordEditForm"
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.CenterParent
            Me.Text = "Change Password"

            ' Place controls.
            Me.Controls.Add(txtPassword)
            Me.Controls.Add(btnOK)
            Me.Controls.Add(btnCancel)

            ' Add shown handler for the text box.
            AddHandler Me.Shown, AddressOf Me.this_Shown

        End Sub
    End Class
End Namespace
