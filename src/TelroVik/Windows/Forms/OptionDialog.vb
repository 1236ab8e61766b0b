' Shows a tree of OptionSet objects and edits the selected set's options in a property grid, at a
' value level chosen from a dropdown. RefreshDisplay rebuilds the dropdown and the tree from
' RootOptionSet and restores the previous selection; it runs when the form is shown. Change events
' from every set in the tree are wired so the Apply button tracks pending changes at the current
' level. OK and Apply commit through ApplyAllNewValues, while Cancel discards through
' CancelAllNewValues. The dropdown and checkbox write shared static settings on OptionDescriptor,
' so every grid edit follows them. The editing buttons add cloned template sets, remove sets and
' swap sibling OrderIndex values.
Imports TelroVik.Configuration
Namespace TelroVik.Windows.Forms
Partial Public Class OptionDialog

    Private _RootSet As TelroVik.Configuration.OptionSet = Nothing
    ''' <summary>
    ''' True only while a bulk apply or cancel runs. It makes RefreshApplyEnabled ignore the burst
    ''' of change events those calls raise.
    ''' </summary>
    Private _ApplyingAll As Boolean = False
    ''' <summary>
    ''' Value index to display name, filled by callers through ValueIndexNames before display. If it
    ''' is empty at RefreshDisplay, it gets the single entry 0, "Values".
    ''' </summary>
    Private _IndexNames As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Reverse of _IndexNames, rebuilt on each RefreshDisplay. Two levels with the same display
    ''' name make that rebuild throw.
    ''' </summary>
    Private _NameIndices As Dictionary(Of String, Integer)
    Private _ShowUninitialized As Boolean = False
    Private _ShowEmpty As Boolean = False
    ''' <summary>
    ''' -1 means no preferred level. RefreshDisplay then selects the last dropdown entry, which is
    ''' the lowest index.
    ''' </summary>
    Private _InitialValueIndex As Integer = -1
    Private _Sorter As IComparer(Of TelroVik.Configuration.OptionSet) = Nothing


    Public Sub New()
        InitializeComponent()
    End Sub
    Public Property RootOptionSet() As TelroVik.Configuration.OptionSet
        Get
            Return _RootSet
        End Get
        Set(ByVal Value As TelroVik.Configuration.OptionSet)
            If _RootSet IsNot Nothing Then
                WireEvents(_RootSet, False)
            End If
            _RootSet = Value
            If _RootSet IsNot Nothing Then WireEvents(_RootSet, True)
            trvOptionSets.Nodes.Clear()
        End Set
    End Property
    Public Property InitialValueIndex() As Integer
        Get
            Return _InitialValueIndex
        End Get
        Set(ByVal Value As Integer)
            _InitialValueIndex = Value
        End Set
    End Property
    Public ReadOnly Property ValueIndexNames() As Dictionary(Of Integer, String)
        Get
            Return _IndexNames
        End Get
    End Property
    Public Property ShowOptionLevels() As Boolean
        Get
            Return pnlTop.Visible
        End Get
        Set(ByVal value As Boolean)
            ' Each assignment moves splMain down and shrinks it by pnlTop.Height when true, or
            ' does the reverse when false. This keeps the split area directly below the panel.
            pnlTop.Visible = value
            If value Then
                splMain.Location = New Point(splMain.Left, splMain.Top + pnlTop.Height)
                splMain.Size = New Size(splMain.Width, splMain.Height - pnlTop.Height)
            Else
                splMain.Location = New Point(splMain.Left, splMain.Top - pnlTop.Height)
                splMain.Size = New Size(splMain.Width, splMain.Height + pnlTop.Height)
            End If
        End Set
    End Property
    Public Property ShowUninitializedSets() As Boolean
        Get
            Return _ShowUninitialized
        End Get
        Set(value As Boolean)
            _ShowUninitialized = value
        End Set
    End Property
    Public Property ShowEmptySets() As Boolean
        Get
            Return _ShowEmpty
        End Get
        Set(value As Boolean)
            _ShowEmpty = value
        End Set
    End Property
    Public Property ImageList() As ImageList
        Get
            Return trvOptionSets.ImageList
        End Get
        Set(ByVal value As ImageList)
            ' Shared with the New menu, so each menu item's IconIndex refers to the same images as
            ' the tree nodes.
            trvOptionSets.ImageList = value
            btnNew.DropDown.ImageList = value
        End Set
    End Property
    Public Property Sorter() As System.Collections.Generic.IComparer(Of OptionSet)
        Get
            Return _Sorter
        End Get
        Set(value As System.Collections.Generic.IComparer(Of OptionSet))
            _Sorter = value
        End Set
    End Property
    Public Property AllowOptionSetEditing() As Boolean
        Get
            Return tlsOptionSetTools.Visible
        End Get
        Set(ByVal value As Boolean)
            tlsOptionSetTools.Visible = value
        End Set
    End Property
    ''' <summary>
    ''' Registers a template set as a New menu entry whose Tag holds the template; btnNew_Click
    ''' clones it. The first template registered also becomes btnNew's own Tag.
    ''' </summary>
    Public Sub AddOptionSetType(ByVal Base As TelroVik.Configuration.OptionSet)
        Dim mi As New ToolStripMenuItem(Base.Name)
        mi.ImageIndex = Base.IconIndex
        mi.Tag = Base
        AddHandler mi.Click, AddressOf btnNew_Click
        btnNew.DropDown.Items.Add(mi)

        If btnNew.DropDown.Items.Count = 1 Then btnNew.Tag = Base
    End Sub
    Public Sub ApplyAllNewValues()
        ' With no change at any level, nothing is pending, so there is nothing to do.
        If Not _IndexNames.Keys.Any(Function(Index) _RootSet.HasValueChanged(Index)) Then Return
        ' The flag brackets the bulk call; one Apply-state update follows instead of one per
        ' changed option.
        _ApplyingAll = True
        _RootSet.ApplyNewValues()
        _ApplyingAll = False
        prgOptions.Refresh()
        RefreshApplyEnabled()
    End Sub
    Public Sub CancelAllNewValues()
        If Not _IndexNames.Keys.Any(Function(Index) _RootSet.HasValueChanged(Index)) Then Return
        ' Apply is disabled directly here rather than recomputed through RefreshApplyEnabled.
        _ApplyingAll = True
        _RootSet.CancelNewValues()
        _ApplyingAll = False
        prgOptions.Refresh()
        btnApply.Enabled = False
    End Sub

    ''' <summary>
    ''' Does nothing without a root set.
    ''' </summary>
    Public Sub RefreshDisplay()
        If _RootSet Is Nothing Then Return
        If _IndexNames.Count = 0 Then
            _IndexNames.Add(0, "Values")
            _InitialValueIndex = 0
        End If

        ' Both the path text and the set instance are captured, so the selection can be found
        ' again after the tree is rebuilt from new nodes.
        Dim SelectedPath As String = String.Empty
        Dim SelectedOptionSetInstance As OptionSet = Nothing
        If trvOptionSets.Nodes.Count > 0 Then
            If trvOptionSets.SelectedNode IsNot Nothing Then
                SelectedPath = trvOptionSets.SelectedNode.FullPath
                SelectedOptionSetInstance = TryCast(trvOptionSets.SelectedNode.Tag, OptionSet)
            End If
            trvOptionSets.Nodes.Clear()
        End If

        Dim keys As New List(Of Integer)(_IndexNames.Keys)
        keys.Sort()

        ' Filled before any dropdown item is selected, because selecting raises
        ' SelectedIndexChanged, which looks the name up here.
        _NameIndices = New Dictionary(Of String, Integer)

        ddlOptionLevel.BeginUpdate()
        ddlOptionLevel.Items.Clear()
        ' Walks the ascending keys backwards, so the highest index is listed first. With keys
        ' {0,1,2} and an initial index of 1, the items are the names of 2, 1 and 0, and
        ' SelectedIndex becomes 1.
        For i As Integer = keys.Count - 1 To 0 Step -1
            Dim k As Integer = keys(i)
            Dim v As String = _IndexNames(k)
            _NameIndices.Add(v, k)
            ddlOptionLevel.Items.Add(v)
            If k = _InitialValueIndex Then ddlOptionLevel.SelectedIndex = ddlOptionLevel.Items.Count - 1
        Next
        ddlOptionLevel.EndUpdate()
        If _InitialValueIndex < 0 Then ddlOptionLevel.SelectedIndex = ddlOptionLevel.Items.Count - 1
        trvOptionSets.BeginUpdate()
        ' The root is added regardless of the ShowEmpty and ShowUninitialized filters; only its
        ' descendants are filtered.
        trvOptionSets.Nodes.Add(BuildNode(_RootSet))
        trvOptionSets.ExpandAll()

        If SelectedPath = String.Empty Then
            trvOptionSets.SelectedNode = trvOptionSets.TopNode
        Else
            ' Matches each path segment among siblings by text or by the saved instance, then
            ' descends to the first child for the next segment. "Root\Display\Colors" matches
            ' Root, scans its children to Display, then scans Display's children to Colors. A
            ' segment with no match leaves n as Nothing and the selection is not restored.
            Dim PathPieces() As String = SelectedPath.Split(New String() {trvOptionSets.PathSeparator}, StringSplitOptions.None)
            Dim n As TreeNode = trvOptionSets.TopNode
            For i As Integer = 0 To PathPieces.Length - 1
                Dim p As String = PathPieces(i)
                While n IsNot Nothing AndAlso n.Text <> p AndAlso n.Tag IsNot SelectedOptionSetInstance
                    n = n.NextNode
                End While
                If n Is Nothing Then Exit For
                If i < PathPieces.Length - 1 Then
                    n = n.FirstNode
                End If
            Next i
            If n IsNot Nothing Then
                trvOptionSets.SelectedNode = n
            End If
        End If

        trvOptionSets.EndUpdate()

        ' SelectNode is called only when the selection is missing or lands on a different path, as
        ' on the first display, where the saved path is empty. When the path is unchanged, the
        ' grid keeps its current object.
        If trvOptionSets.SelectedNode Is Nothing Then
            SelectNode(trvOptionSets.TopNode)
        ElseIf SelectedPath <> trvOptionSets.SelectedNode.FullPath Then
            SelectNode(trvOptionSets.SelectedNode)
        End If
    End Sub
    ''' <summary>
    ''' Recurses through the whole subtree, so every descendant's events reach this dialog. Removal
    ''' uses the same handler delegates.
    ''' </summary>
    Private Sub WireEvents(ByVal OS As TelroVik.Configuration.OptionSet, ByVal Yes As Boolean)
        If Yes Then
            AddHandler OS.OptionValueChanged, AddressOf OptionSet_OptionValueChanged
            AddHandler OS.OptionTemporaryValueChanged, AddressOf OptionSet_OptionTemporaryValueChanged
        Else
            RemoveHandler OS.OptionValueChanged, AddressOf OptionSet_OptionValueChanged
            RemoveHandler OS.OptionTemporaryValueChanged, AddressOf OptionSet_OptionTemporaryValueChanged
        End If
        For Each Child As TelroVik.Configuration.OptionSet In OS.Children
            WireEvents(Child, Yes)
        Next Child
    End Sub
    Private Sub SelectNode(ByVal Node As TreeNode)
        trvOptionSets.SelectedNode = Node
        ' Expects Node to be non-null and tagged with an OptionSet. A set with no options of its
        ' own disables and clears the grid.
        Dim OptSet As OptionSet = TryCast(Node.Tag, OptionSet)
        lblOptionSet.Text = OptSet.Name
        If OptSet.Options.Count = 0 Then
            prgOptions.Enabled = False
            prgOptions.SelectedObject = Nothing
        Else
            prgOptions.Enabled = True
            prgOptions.SelectedObject = OptSet
        End If
    End Sub
    ''' <summary>
    ''' Builds the node for OS and its children recursively, in GetSortedChildren order. A child is
    ''' skipped unless it passes both the has-options test and the initialized test, each of which
    ''' its Show flag bypasses. A skipped child hides its whole subtree.
    ''' </summary>
    Private Function BuildNode(ByVal OS As TelroVik.Configuration.OptionSet) As TreeNode
        Dim tn As New TreeNode(OS.Name)
        tn.Tag = OS

        If trvOptionSets.ImageList IsNot Nothing Then
            tn.ImageIndex = OS.IconIndex
            tn.SelectedImageIndex = OS.SelectedIconIndex
        End If

        For Each Child As TelroVik.Configuration.OptionSet In OS.GetSortedChildren(_Sorter)
            If (_ShowEmpty OrElse Child.HasOptions(True)) AndAlso _
                (_ShowUninitialized OrElse Child.AnyOptionsInitialized(True)) Then
                tn.Nodes.Add(BuildNode(Child))
            End If
        Next Child
        Return tn
    End Function
    ''' <summary>
    ''' Only checks the level currently named by OptionDescriptor.CurrentValueIndex, whereas
    ''' ApplyAllNewValues checks every level in _IndexNames.
    ''' </summary>
    Private Sub RefreshApplyEnabled()
        If Not _ApplyingAll AndAlso _RootSet IsNot Nothing Then
            btnApply.Enabled = _RootSet.HasValueChanged(TelroVik.Configuration.OptionDescriptor.CurrentValueIndex)
        End If
    End Sub
    Private Sub this_Shown(ByVal Sender As Object, ByVal e As System.EventArgs)
        RefreshDisplay()
    End Sub
    Private Sub ddlOptionLevel_SelectedIndexChanged(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        ' Sets the shared static level, which affects every OptionDescriptor, then refreshes the
        ' grid so it shows values at that level.
        _InitialValueIndex = _NameIndices(TryCast(ddlOptionLevel.SelectedItem, String))
        TelroVik.Configuration.OptionDescriptor.CurrentValueIndex = _InitialValueIndex
        prgOptions.Refresh()
        RefreshApplyEnabled()
    End Sub
    Private Sub chbPropogate_CheckedChanged(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        ' Sets a shared static flag, affecting all descriptors and not just this dialog's sets.
        TelroVik.Configuration.OptionDescriptor.PropogateChanges = chbPropogate.Checked
    End Sub
    Private Sub btnNew_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        ' Sender is the clicked menu item, or the button itself, whose Tag holds a template set.
        Dim SelectedBase As OptionSet = TryCast(TryCast(Sender, ToolStripItem).Tag, OptionSet)

        Dim tn As TreeNode = trvOptionSets.SelectedNode

        Dim tos As OptionSet = TryCast(tn.Tag, OptionSet)
        ' Names must be unique among the children of the selected set.
        If tos.HasOptionSet(SelectedBase.Name) Then
            MessageBox.Show(Me, "Unable to add the item because another item already exists at this level" & _
                            " with the same name.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Cloning keeps the template unchanged for later additions. The node is added directly
        ' without a rebuild, so the Show filters are not applied to it.
        Dim NewSet As OptionSet = TryCast(SelectedBase.Clone(), OptionSet)
        Dim NewNode As New TreeNode(NewSet.Name, NewSet.IconIndex, NewSet.SelectedIconIndex)
        NewNode.Tag = NewSet
        tn.Nodes.Add(NewNode)
        tn.ExpandAll()
        tos.AddOptionSet(NewSet)
        ' The new set goes last, after hidden ones too. OrderIndex is 1-based and equals the child
        ' count after adding.
        NewSet.OrderIndex = tos.Children.Count
        ' Wiring the new subtree lets its edits update the Apply button.
        WireEvents(NewSet, True)
        SelectNode(NewNode)
        trvOptionSets.Refresh()
    End Sub
    Private Sub btnDelete_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        ' The root set, the one node without a parent, cannot be removed.
        If trvOptionSets.SelectedNode.Parent Is Nothing Then Return
        Dim tn As TreeNode = trvOptionSets.SelectedNode
        Dim parent As TreeNode = tn.Parent
        Dim res As DialogResult = MessageBox.Show(Me, "Are you sure you want to permanently remove the '" & tn.Text & "' option from the menu?", _
                                                  "Are you sure?", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If res <> DialogResult.Yes Then Return

        ' The set is removed from its parent and then unwired, so it no longer drives the Apply
        ' state.
        Dim [to] As OptionSet = TryCast(tn.Tag, OptionSet)
        Dim pa As OptionSet = TryCast(parent.Tag, OptionSet)
        pa.RemoveOptionSet([to].Name)
        WireEvents([to], False)
        Dim i As Integer = 1
        ' Renumbers the remaining children 1, 2, 3 in sorted order, closing the gap left by the
        ' removal; this matches the numbering btnNew_Click assumes.
        For Each Child As TelroVik.Configuration.OptionSet In pa.GetSortedChildren(_Sorter)
            Child.OrderIndex = i
            i += 1
        Next Child

        trvOptionSets.Nodes.Remove(tn)
        SelectNode(parent)
    End Sub
    ''' <summary>
    ''' Swaps OrderIndex with the previous visible sibling; siblings hidden by the filters are not
    ''' considered. The selection survives the rebuild because its path text is unchanged.
    ''' </summary>
    Private Sub btnUp_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        Dim tn As TreeNode = trvOptionSets.SelectedNode
        Dim prev As TreeNode = tn.PrevNode
        If prev Is Nothing Then Return

        Dim toCurr As OptionSet = TryCast(tn.Tag, OptionSet)
        Dim toPrev As OptionSet = TryCast(prev.Tag, OptionSet)

        Dim x As Integer = toCurr.OrderIndex
        toCurr.OrderIndex = toPrev.OrderIndex
        toPrev.OrderIndex = x

        RefreshDisplay()
    End Sub
    ''' <summary>
    ''' Mirrors btnUp_Click using the next visible sibling.
    ''' </summary>
    Private Sub btnDown_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        Dim tn As TreeNode = trvOptionSets.SelectedNode
        Dim nex As TreeNode = tn.NextNode
        If nex Is Nothing Then Return

        Dim toCurr As OptionSet = TryCast(tn.Tag, OptionSet)
        Dim toNext As OptionSet = TryCast(nex.Tag, OptionSet)

        Dim x As Integer = toCurr.OrderIndex
        toCurr.OrderIndex = toNext.OrderIndex
        toNext.OrderIndex = x

        RefreshDisplay()
    End Sub
    Private Sub trvOptionSets_NodeMouseClick(ByVal Sender As Object, ByVal e As TreeNodeMouseClickEventArgs)
        SelectNode(e.Node)
    End Sub
    Private Sub OptionSet_OptionValueChanged(ByVal Sender As Object, ByVal e As TelroVik.Configuration.OptionValueChangedEventArgs)
        RefreshApplyEnabled()
    End Sub
    Private Sub OptionSet_OptionTemporaryValueChanged(ByVal Sender As Object, ByVal e As TelroVik.Configuration.OptionValueChangedEventArgs)
        RefreshApplyEnabled()
    End Sub
    Private Sub btnOK_Click(ByVal Sender As Object, ByVal e As EventArgs)
        ' Pending changes are committed before the dialog closes with an OK result.
        ApplyAllNewValues()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal Sender As Object, ByVal e As EventArgs)
        ' Pending changes at every level are discarded before the dialog closes with a Cancel
        ' result.
        CancelAllNewValues()
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub btnApply_Click(ByVal Sender As Object, ByVal e As EventArgs)
        Me.ApplyAllNewValues()
    End Sub
End Class
End Namespace
