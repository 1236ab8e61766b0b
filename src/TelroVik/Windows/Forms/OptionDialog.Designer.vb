Namespace TelroVik.Windows.Forms
Partial Class OptionDialog
    Inherits System.Windows.Forms.Form

    Private pnlTop As Panel
    Private lblOptionLevel As Label
    Private ddlOptionLevel As ComboBox
    Private chbPropogate As CheckBox
    Private splMain As SplitContainer
    Private tlsOptionSetTools As ToolStrip
    Private btnNew As ToolStripSplitButton
    Private btnDelete As ToolStripButton
    Private sep1 As ToolStripSeparator
    Private btnUp As ToolStripButton
    Private btnDown As ToolStripButton
    Private trvOptionSets As TreeView
    Private lblOptionSet As Label
    Private prgOptions As PropertyGrid
    Private btnOK As Button
    Private btnCancel As Button
    Private btnApply As Button

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso _RootSet IsNot Nothing Then WireEvents(_RootSet, False)
        MyBase.Dispose(Disposing)
    End Sub
    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblOptionLevel = New System.Windows.Forms.Label()
        Me.ddlOptionLevel = New System.Windows.Forms.ComboBox()
        Me.chbPropogate = New System.Windows.Forms.CheckBox()
        Me.splMain = New System.Windows.Forms.SplitContainer()
        Me.tlsOptionSetTools = New System.Windows.Forms.ToolStrip()
        Me.btnNew = New System.Windows.Forms.ToolStripSplitButton()
        Me.btnDelete = New System.Windows.Forms.ToolStripButton()
        Me.sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnUp = New System.Windows.Forms.ToolStripButton()
        Me.btnDown = New System.Windows.Forms.ToolStripButton()
        Me.trvOptionSets = New System.Windows.Forms.TreeView()
        Me.lblOptionSet = New System.Windows.Forms.Label()
        Me.prgOptions = New System.Windows.Forms.PropertyGrid()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.splMain.Panel1.SuspendLayout()
        Me.splMain.Panel2.SuspendLayout()
        Me.splMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(0, 29)
        Me.pnlTop.TabIndex = 0
        '
        'lblOptionLevel
        '
        Me.pnlTop.Controls.Add(Me.lblOptionLevel)
        Me.pnlTop.Controls.Add(Me.ddlOptionLevel)
        Me.pnlTop.Controls.Add(Me.chbPropogate)
        Me.lblOptionLevel.AutoSize = True
        Me.lblOptionLevel.Location = New System.Drawing.Point(12, 11)
        Me.lblOptionLevel.Name = "lblOptionLevel"
        Me.lblOptionLevel.Size = New System.Drawing.Size(70, 13)
        Me.lblOptionLevel.TabIndex = 1
        Me.lblOptionLevel.Text = "Option Level:"
        '
        'ddlOptionLevel
        '
        Me.ddlOptionLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlOptionLevel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ddlOptionLevel.FormattingEnabled = True
        Me.ddlOptionLevel.Location = New System.Drawing.Point(87, 8)
        Me.ddlOptionLevel.Name = "ddlOptionLevel"
        Me.ddlOptionLevel.Size = New System.Drawing.Size(160, 21)
        Me.ddlOptionLevel.TabIndex = 2
        AddHandler Me.ddlOptionLevel.SelectedIndexChanged, AddressOf Me.ddlOptionLevel_SelectedIndexChanged
        '
        'chbPropogate
        '
        Me.chbPropogate.AutoSize = True
        Me.chbPropogate.Checked = TelroVik.Configuration.OptionDescriptor.PropogateChanges
        Me.chbPropogate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chbPropogate.Location = New System.Drawing.Point(260, 10)
        Me.chbPropogate.Name = "chbPropogate"
        Me.chbPropogate.Size = New System.Drawing.Size(232, 17)
        Me.chbPropogate.TabIndex = 3
        Me.chbPropogate.Text = "Propogate Changes to Lower Option Levels"
        AddHandler Me.chbPropogate.CheckedChanged, AddressOf Me.chbPropogate_CheckedChanged
        '
        'splMain
        '
        Me.splMain.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.splMain.Location = New System.Drawing.Point(8, 37)
        Me.splMain.Name = "splMain"
        Me.splMain.Size = New System.Drawing.Size(484, 424)
        Me.splMain.SplitterDistance = 175
        Me.splMain.TabIndex = 1
        '
        'splMain.Panel1
        '
        Me.splMain.Panel1MinSize = 100
        Me.splMain.Panel1.Controls.Add(Me.trvOptionSets)
        Me.splMain.Panel1.Controls.Add(Me.tlsOptionSetTools)
        '
        'splMain.Panel2
        '
        Me.splMain.Panel2MinSize = 100
        Me.splMain.Panel2.Controls.Add(Me.prgOptions)
        Me.splMain.Panel2.Controls.Add(Me.lblOptionSet)
        '
        'tlsOptionSetTools
        '
        Me.tlsOptionSetTools.Name = "tlsOptionSetTools"
        Me.tlsOptionSetTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tlsOptionSetTools.Visible = False
        Me.tlsOptionSetTools.ImageList = New System.Windows.Forms.ImageList()
        Me.tlsOptionSetTools.TabIndex = 0
        Me.tlsOptionSetTools.Items.Add(Me.btnNew)
        Me.tlsOptionSetTools.Items.Add(Me.btnDelete)
        Me.tlsOptionSetTools.Items.Add(Me.sep1)
        Me.tlsOptionSetTools.Items.Add(Me.btnUp)
        Me.tlsOptionSetTools.Items.Add(Me.btnDown)
        '
        'btnNew
        '
        Me.btnNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnNew.DropDown = New System.Windows.Forms.ToolStripDropDownMenu()
        Me.btnNew.ImageIndex = 0
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Text = "Add New Child OptionSet"
        AddHandler Me.btnNew.ButtonClick, AddressOf Me.btnNew_Click
        '
        'btnDelete
        '
        Me.btnDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDelete.ImageIndex = 1
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Text = "Remove Selected OptionSet"
        AddHandler Me.btnDelete.Click, AddressOf Me.btnDelete_Click
        '
        'sep1
        '
        Me.sep1.Name = "sep1"
        '
        'btnUp
        '
        Me.btnUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnUp.ImageIndex = 2
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Text = "Move Selected OptionSet Up"
        AddHandler Me.btnUp.Click, AddressOf Me.btnUp_Click
        '
        'btnDown
        '
        Me.btnDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDown.ImageIndex = 3
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Text = "Move Selected OptionSet Down"
        AddHandler Me.btnDown.Click, AddressOf Me.btnDown_Click
        '
        'trvOptionSets
        '
        Me.trvOptionSets.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvOptionSets.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.trvOptionSets.HideSelection = False
        Me.trvOptionSets.Name = "trvOptionSets"
        Me.trvOptionSets.PathSeparator = "/"
        Me.trvOptionSets.TabIndex = 1
        AddHandler Me.trvOptionSets.NodeMouseClick, AddressOf Me.trvOptionSets_NodeMouseClick
        '
        'lblOptionSet
        '
        Me.lblOptionSet.BackColor = System.Drawing.SystemColors.Highlight
        Me.lblOptionSet.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblOptionSet.Font = New System.Drawing.Font(System.Windows.Forms.Control.DefaultFont.FontFamily, 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblOptionSet.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.lblOptionSet.Name = "lblOptionSet"
        Me.lblOptionSet.Size = New System.Drawing.Size(0, 30)
        Me.lblOptionSet.TabIndex = 0
        Me.lblOptionSet.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'prgOptions
        '
        Me.prgOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prgOptions.Name = "prgOptions"
        Me.prgOptions.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnOK.Location = New System.Drawing.Point(251, 469)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnCancel.Location = New System.Drawing.Point(334, 469)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'btnApply
        '
        Me.btnApply.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnApply.Enabled = False
        Me.btnApply.Location = New System.Drawing.Point(417, 469)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 3
        Me.btnApply.Text = "Apply"
        AddHandler Me.btnApply.Click, AddressOf Me.btnApply_Click
        '
        'OptionDialog
        '
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.splMain)
        Me.Controls.Add(Me.pnlTop)
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(500, 500)
        Me.Name = "OptionDialog"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Options"
        AddHandler Me.Shown, AddressOf Me.this_Shown
        Me.splMain.Panel1.ResumeLayout(False)
        Me.splMain.Panel2.ResumeLayout(False)
        Me.splMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
