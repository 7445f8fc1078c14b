Imports System.Reflection

Public Class LibraryTests
    Inherits HostTest

    ''' <summary>
    ''' Looks up the library's ChildPage in collTabPages, where open libraries are keyed by name,
    ''' and returns the ListView it keeps with one row per code item.
    ''' </summary>
    Private Function RootList(ByVal strLibrary As String) As ListView
        Return CType(gVariables.collTabPages(strLibrary), ChildPage).RootListView
    End Function

    <Fact>
    Public Sub OpenAddsEachChosenFileOnce()
        Dim strAlpha As String = MakeLibrary("Alpha")
        Dim strBeta As String = MakeLibrary("Beta")
        ' Opening blocks in the file dialog's modal loop, so the answer is queued before the
        ' click: once the dialog shows, both quoted paths are typed into its private name box and
        ' its open button is pressed by reflection, giving two libraries from one click.
        WhenShown(Function(frm) frm.GetType().Name = "DialogForm",
                  Sub(frm)
                      Dim bfField As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                      CType(GetType(FileDialog).GetField("fileNameComboBox", bfField).GetValue(ctlMain.FileOpenDialog), ComboBox).Text = """" & strAlpha & """ """ & strBeta & """"
                      CType(GetType(FileDialog).GetField("openSaveButton", bfField).GetValue(ctlMain.FileOpenDialog), Button).PerformClick()
                  End Sub)
        ClickToolBarButton(ctlMain.OpenButton)

        Assert.Equal("Database (*.mdb)|*.mdb", ctlMain.FileOpenDialog.Filter)
        ' Tree.Nodes(0) is a root above all libraries, so libraries sit at Nodes(0).Nodes and
        ' their folders one level further down.
        Assert.Equal(New String() {"Alpha", "Beta"}, Tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(tn) tn.Text).ToArray())
        Assert.Equal(New String() {"Files", "Strings"}, Tree.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(tn) tn.Text).ToArray())
        Assert.Equal(New String() {"Connection string", "Read a text file"}, NodeOf("Alpha", 5).Nodes.Cast(Of TreeNode)().Select(Function(tn) tn.Text).ToArray())
        ' Trimming the root's text plus one separator from FullPath leaves the path inside the
        ' tree, here "Alpha\Strings\Formatting\Percent of a total".
        Assert.Equal("Alpha\Strings\Formatting\Percent of a total", NodeOf("Alpha", 4).FullPath.Substring(Tree.Nodes(0).Text.Length + 1))
        Assert.Equal(New String() {"Alpha", "Beta"}, Viewer.tabRoot.TabPages.Cast(Of TabPage)().Select(Function(tp) tp.Text).ToArray())
        Assert.Equal(7, RootList("Alpha").Items.Count)
        Dim lviReverse As ListViewItem = RootList("Alpha").Items.Cast(Of ListViewItem)().Single(Function(lvi) CInt(lvi.Tag) = 2)
        ' A row holds the item name, its folder and its date; the date is formatted with the
        ' current culture, so the expected text is built the same way.
        Assert.Equal(New String() {"Reverse a string", "Strings", CDate("2024-02-10 09:15:00").ToString()}, lviReverse.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(lvs) lvs.Text).ToArray())

        ' Opening a library that is already open must not add a second tab page, so the count
        ' stays at two.
        ctlMain.OpenCodeLib(strAlpha, True)
        Assert.Equal(2, gVariables.collTabPages.Count)

        ' A text file given the .mdb extension, so opening it has to fail.
        Dim strBad As String = IO.Path.Combine(IO.Path.GetDirectoryName(strAlpha), "Notes.mdb")
        IO.File.WriteAllText(strBad, "These are notes, not a code library.")
        ' The message box blocks OpenCodeLib, so its answer is queued first; afterwards the
        ' captured text must name the bad path, and the tree, the tab pages and htPassword must
        ' all be left as they were.
        Dim shownText As Func(Of String) = AnswerMessageBox()
        ctlMain.OpenCodeLib(strBad, True)
        Assert.Contains(strBad, shownText())
        Assert.Equal(2, gVariables.collTabPages.Count)
        Assert.Equal(2, Tree.Nodes(0).Nodes.Count)
        Assert.False(gVariables.htPassword.ContainsKey("Notes"))
    End Sub

    <Fact>
    Public Sub BrowsingShowsTheLibraryListsOrTheItem()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        ctlMain.OpenCodeLib(MakeLibrary("Beta"), False)

        ' Selecting a library node shows the library lists in tabRoot, opened on that library's
        ' tab, and hides the item view.
        Tree.SelectedNode = Tree.Nodes(0).Nodes(0)
        Assert.True(gVariables.ViewerWindow.Visible)
        Assert.True(Viewer.tabRoot.Visible)
        Assert.False(Viewer.tabLeft.Visible)
        Assert.Equal("Alpha", Viewer.tabRoot.SelectedTab.Text)

        ' Selecting an item node from the second library makes it the current library and fills
        ' code, notes, files and references.
        Tree.SelectedNode = NodeOf("Beta", 6)
        Assert.Equal("Beta", gVariables.strMDB)
        Assert.True(Viewer.tabLeft.Visible)
        Assert.Equal("Return System.IO.File.ReadAllText(strPath)", Viewer.teText.Text)
        Assert.Equal("Reads the whole file at once.", Viewer.txtNotes.Text)
        ' The size column uses FormatNumber with no decimals, so 2048 appears with the culture's
        ' digit grouping.
        Assert.Equal(New String() {"ReadFile.vb", "VB Source", CDate("2024-04-12 12:05:00").ToString(), FormatNumber(2048, 0)}, Viewer.lvFiles.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(lvs) lvs.Text).ToArray())
        Assert.Equal("System.IO", Viewer.lvReferences.Items.Cast(Of ListViewItem)().Single().Text)

        Tree.SelectedNode = NodeOf("Beta", 1)
        Assert.Empty(Viewer.lvFiles.Items)
        ' Node 1 is a folder: it has no files, and its child items are listed in lvItems, sorted
        ' here because the list order is not what is checked.
        Assert.Equal(New String() {"Formatting", "Reverse a string"}, Viewer.lvItems.Items.Cast(Of ListViewItem)().Select(Function(lvi) lvi.Text).OrderBy(Function(str) str).ToArray())

        Tree.SelectedNode = Tree.Nodes(0)
        Assert.True(Viewer.tabRoot.Visible)
    End Sub

    <Fact>
    Public Sub ExpandingAndCollapsingSwitchTheImages()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        Dim tnLibrary As TreeNode = Tree.Nodes(0).Nodes(0)

        tnLibrary.Expand()
        NodeOf("Alpha", 1).Expand()
        ' Library nodes switch between images 1 (expanded) and 0 (collapsed), folders between 3
        ' and 2, and the collapsed root shows 14.
        Assert.Equal({1, 3}, {tnLibrary.ImageIndex, NodeOf("Alpha", 1).ImageIndex})
        NodeOf("Alpha", 1).Collapse()
        tnLibrary.Collapse()
        Assert.Equal({0, 2}, {tnLibrary.ImageIndex, NodeOf("Alpha", 1).ImageIndex})
        Tree.Nodes(0).Collapse()
        Assert.Equal(14, Tree.Nodes(0).ImageIndex)
    End Sub

    <Fact>
    Public Sub NavigationKeysAreHeldWhileASearchRuns()
        Dim kaDown As New KeyEventArgs(Keys.Down)
        Dim kaLetter As New KeyEventArgs(Keys.A)
        Dim kaIdle As New KeyEventArgs(Keys.End)
        ' While isProcessing is set, key-up of a navigation key such as Down is marked handled but
        ' a letter is not; once it is cleared, even End passes.
        gVariables.isProcessing = True
        Try
            Raise(Tree, "OnKeyUp", kaDown)
            Raise(Tree, "OnKeyUp", kaLetter)
        Finally
            gVariables.isProcessing = False
        End Try
        Raise(Tree, "OnKeyUp", kaIdle)
        Assert.Equal({True, False, False}, {kaDown.Handled, kaLetter.Handled, kaIdle.Handled})
    End Sub

    <Fact>
    Public Sub ProtectedItemAsksForItsPasswordUntilItIsRight()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        Tree.SelectedNode = NodeOf("Alpha", 6)

        ' Each AnswerPassword answers only the next password dialog, and it is queued before the
        ' selection that opens it, because the dialog blocks.
        AnswerPassword("wrong")
        Dim shownText As Func(Of String) = AnswerMessageBox()
        Tree.SelectedNode = NodeOf("Alpha", 7)
        ' A wrong password shows this message and leaves the selection on the previous node, 6.
        Assert.Equal("'Connection string' Password is incorrect.", shownText())
        Assert.Same(NodeOf("Alpha", 6), Tree.SelectedNode)

        ' Cancelling the dialog also leaves the selection on node 6.
        AnswerPassword(Nothing)
        Tree.SelectedNode = NodeOf("Alpha", 7)
        Assert.Same(NodeOf("Alpha", 6), Tree.SelectedNode)

        AnswerPassword("secret")
        Tree.SelectedNode = NodeOf("Alpha", 7)
        Assert.Same(NodeOf("Alpha", 7), Tree.SelectedNode)
        Assert.StartsWith("Dim strConn", Viewer.teText.Text)

        ' Nothing is queued for a dialog this time, so item 7 must open again without asking,
        ' showing that the right password is kept.
        Tree.SelectedNode = NodeOf("Alpha", 6)
        Tree.SelectedNode = NodeOf("Alpha", 7)
        Assert.Same(NodeOf("Alpha", 7), Tree.SelectedNode)
    End Sub

    <Fact>
    Public Sub LibraryListSelectsNodesAndSortsByColumn()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        Dim lvRoot As ListView = RootList("Alpha")

        ' Selecting a row selects the tree node whose ID matches the row's Tag.
        lvRoot.Items.Cast(Of ListViewItem)().Single(Function(lvi) CInt(lvi.Tag) = 6).Selected = True
        Assert.Same(NodeOf("Alpha", 6), Tree.SelectedNode)

        Tree.SelectedNode = Tree.Nodes(0)
        ' The list gets focus before Enter is raised, as a user's key press would need, and Enter
        ' selects the node of the row that is still selected.
        lvRoot.Focus()
        Raise(lvRoot, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Same(NodeOf("Alpha", 6), Tree.SelectedNode)

        ' Column 2 holds the dates, so the click reorders the seven rows into the tag order 5, 1,
        ' 3, 2, 4, 6, 7.
        Raise(lvRoot, "OnColumnClick", New ColumnClickEventArgs(2))
        Assert.Equal(New Integer() {5, 1, 3, 2, 4, 6, 7}, lvRoot.Items.Cast(Of ListViewItem)().Select(Function(lvi) CInt(lvi.Tag)).ToArray())
    End Sub

    <Fact>
    Public Sub DoubleClickOnAChildItemSelectsItsNode()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        Tree.SelectedNode = NodeOf("Alpha", 5)
        ' The Items page is brought to the front so that lvItems shows the children of folder 5.
        Viewer.tabLeft.SelectedTab = Viewer.ItemsPage

        Viewer.lvItems.Items.Cast(Of ListViewItem)().Single(Function(lvi) CInt(lvi.Tag) = 6).Selected = True
        Raise(Viewer.lvItems, "OnDoubleClick", EventArgs.Empty)
        Assert.Same(NodeOf("Alpha", 6), Tree.SelectedNode)
    End Sub

    <Fact>
    Public Sub CloseClosesTheCurrentLibraryAndCloseAllTheRest()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        ctlMain.OpenCodeLib(MakeLibrary("Beta"), False)
        ctlMain.OpenCodeLib(MakeLibrary("Gamma"), False)
        ' A search across all three libraries runs first, so closing must also remove the closed
        ' library's results.
        ctlMain.SearchComboBox.Text = "string"
        ClickToolBarButton(ctlMain.SearchButton)
        Tree.SelectedNode = NodeOf("Alpha", 2)

        ' Node 2 of Alpha is selected, which makes Alpha the library that Close acts on.
        ClickToolBarButton(ctlMain.CloseButton)
        Assert.Equal(New String() {"Beta", "Gamma"}, Tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(tn) tn.Text).ToArray())
        Assert.Equal(New String() {"Beta", "Gamma"}, Viewer.tabRoot.TabPages.Cast(Of TabPage)().Select(Function(tp) tp.Text).ToArray())
        Assert.False(gVariables.collTabPages.Contains("Alpha"))
        ' SubItems(1) of a result is its library name; Distinct reduces the rows to the libraries
        ' still listed.
        Assert.Equal(New String() {"Beta", "Gamma"}, ctlMain.SearchControl.SearchList.Items.Cast(Of ListViewItem)().Select(Function(lvi) lvi.SubItems(1).Text).Distinct().OrderBy(Function(str) str).ToArray())
        ' After a close, the current library name and curTabPage both follow the tab that is now
        ' selected.
        Assert.Equal(Viewer.tabRoot.SelectedTab.Text, gVariables.strMDB)
        Assert.Same(Viewer.tabRoot.SelectedTab, gVariables.curTabPage)

        ctlMain.CloseMenuItem.PerformClick()
        Assert.Single(gVariables.collTabPages)

        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        ctlMain.CloseAllMenuItem.PerformClick()
        Assert.Equal(0, gVariables.collTabPages.Count)
        Assert.Empty(Tree.Nodes(0).Nodes)
        Assert.Empty(ctlMain.SearchControl.SearchList.Items)
    End Sub

    <Fact>
    Public Sub UnloadSavesTheLibrariesAndTheNextStartRestoresThem()
        ' SaveState makes the unload store the open libraries, and TabPage "2" brings back
        ' FilesPage in the item view on the next start.
        SaveSetting(gVariables.AppName, "Settings", "SaveState", "True")
        SaveSetting(gVariables.AppName, "Settings", "TabPage", "2")
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        ctlMain.OpenCodeLib(MakeLibrary("Beta"), False)
        Dim strGamma As String = MakeLibrary("Gamma")
        ctlMain.OpenCodeLib(strGamma, False)
        Tree.SelectedNode = NodeOf("Beta", 4)

        Restart()
        ' The first Restart saves all three libraries; deleting Gamma before the second start
        ' checks that a missing file is dropped both from the tree and from the stored Settings\DB
        ' list, which keeps two entries.
        IO.File.Delete(strGamma)
        Restart()

        Assert.Equal(New String() {"Alpha", "Beta"}, Tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(tn) tn.Text).ToArray())
        Assert.Equal(2, GetAllSettings(gVariables.AppName, "Settings\DB").GetLength(0))
        Assert.Same(NodeOf("Beta", 4), Tree.SelectedNode)
        Assert.Equal("Return (part / total).ToString(""0%"")", Viewer.teText.Text)
        Assert.Same(Viewer.FilesPage, Viewer.tabLeft.SelectedTab)
    End Sub

End Class
