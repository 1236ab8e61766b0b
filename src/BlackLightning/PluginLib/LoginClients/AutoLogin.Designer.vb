Imports System.Windows.Forms
Imports System.Drawing

Namespace BlackLightning.PluginLib.LoginClients

    Partial Class AutoLogin
        Inherits LoginClient

        Private lblTitle As Label
        Private stbStatus As StatusBar

        ''' <summary>
        ''' Positions and sizes the form controls.
        ''' </summary>
        Public Sub InitializeControls()
            Me.stbStatus = New System.Windows.Forms.StatusBar()
            Me.lblTitle = New System.Windows.Forms.Label()

            Me.stbStatus.Location = New System.Drawing.Point(0, 56)
            Me.stbStatus.Name = "stbStatus"
            Me.stbStatus.Size = New System.Drawing.Size(292, 22)
            Me.stbStatus.SizingGrip = False
            Me.stbStatus.Text = "Welcome to Black Lightning"

            Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblTitle.Location = New System.Drawing.Point(8, 8)
            Me.lblTitle.Name = "lblTitle"
            Me.lblTitle.Size = New System.Drawing.Size(276, 40)
            Me.lblTitle.Text = "Automatic Login"
            Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter

            Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 13.0!)
            Me.BackColor = System.Drawing.SystemColors.Control
            Me.ClientSize = New System.Drawing.Size(292, 78)
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.MaximizeBox = False
            Me.Name = "AutoLogin"
            Me.Text = "Black Lightning"

            Me.Controls.Add(Me.stbStatus)
            Me.Controls.Add(Me.lblTitle)

            AddHandler Me.Shown, AddressOf this_Shown
        End Sub

    End Class

End Namespace
