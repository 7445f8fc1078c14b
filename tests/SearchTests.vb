''' <summary>
''' Tests the add-in's search across open libraries by typing into its search box and clicking its
''' toolbar button through reflection. Search gives the results as sorted "Library:Item" strings
''' taken from the results list, and Result picks the single row for a library and item. The checks
''' cover a hidden window when no library is open, matches in every open library with the window
''' caption, the status bar messages and the search history, and the literal matching of LIKE
''' wildcard characters. They also check that a result opens its node in the right library, asking
''' for a password where needed, and that a column click sorts the results.
''' </summary>
Public Class SearchTests
    Inherits HostTest

    Private Function Search(ByVal strText As String) As String()
        ctlMain.SearchComboBox.Text = strText
        ClickToolBarButton(ctlMain.SearchButton)
        ' Sorting makes the expected arrays independent of the order in which libraries and rows
        ' are added; SubItems(1) is the library name.
        Return ctlMain.SearchControl.SearchList.Items.Cast(Of ListViewItem)().Select(Function(lvi) lvi.SubItems(1).Text & ":" & lvi.Text).OrderBy(Function(str) str).ToArray()
    End Function

    Private Function Result(ByVal strLibrary As String, ByVal strNode As String) As ListViewItem
        ' Single throws when no row or more than one row fits, so each library and item pair must
        ' be unique.
        Return ctlMain.SearchControl.SearchList.Items.Cast(Of ListViewItem)().Single(Function(lvi) lvi.SubItems(1).Text = strLibrary AndAlso lvi.Text = strNode)
    End Function

    <Fact>
    Public Sub SearchListsTheMatchesOfEveryOpenLibrary()
        Search("string")
        Assert.False(gVariables.SearchWindow.Visible)

        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        ctlMain.OpenCodeLib(MakeLibrary("Beta"), False)
        Dim lstStatus As New List(Of String)
        ' Every change to the status text is recorded to check the messages a search shows.
        AddHandler frmHost.Dte.StatusBar.Label.TextChanged, Sub() lstStatus.Add(frmHost.Dte.StatusBar.Label.Text)

        Assert.Equal(New String() {"Alpha:Connection string", "Alpha:Percent of a total", "Alpha:Reverse a string", "Alpha:Strings", "Beta:Connection string", "Beta:Percent of a total", "Beta:Reverse a string", "Beta:Strings"}, Search("string"))
        Assert.True(gVariables.SearchWindow.Visible)
        Assert.Equal("Code Library Search for string - 8 found", gVariables.SearchWindow.Caption)
        Assert.Equal({Drawing.Color.RoyalBlue.ToArgb(), 2}, {Result("Alpha", "Strings").ForeColor.ToArgb(), Result("Alpha", "Strings").ImageIndex})
        Assert.Equal(5, Result("Alpha", "Reverse a string").ImageIndex)
        Assert.Equal(CDate("2024-02-10 09:15:00").ToString(), Result("Beta", "Reverse a string").SubItems(2).Text)
        ' The two per-library messages are sorted so the check holds whichever library reports
        ' first; the final "" clears the status bar.
        Assert.Equal(New String() {"Searching...", "Alpha Searching...", "Beta Searching...", ""}, lstStatus.Take(1).Concat(lstStatus.Skip(1).Take(2).OrderBy(Function(str) str)).Concat(lstStatus.Skip(3)).ToArray())
        Assert.False(frmHost.Dte.StatusBar.ProgressBar.Visible)

        Search("the whole file at once")
        Assert.Equal("Code Library Search for the whole file at once - 2...", gVariables.SearchWindow.Caption)
        Search("string")
        ' "string" is searched again but appears only once in the history, after "the whole file
        ' at once".
        Assert.Equal(New String() {"the whole file at once", "string"}, ctlMain.SearchComboBox.Items.Cast(Of String)().ToArray())

        ' A blank search leaves the earlier "string" results and caption as they were, so it still
        ' gives eight rows.
        Assert.Equal(8, Search(" ").Length)
        Assert.Equal("Code Library Search for string - 8 found", gVariables.SearchWindow.Caption)
    End Sub

    <Fact>
    Public Sub PercentUnderscoreAndBracketMatchThemselves()
        ' Row 9 holds "500", "snakeXcase" and "arr0", text that would match if %, _ and [] acted
        ' as LIKE wildcards; only row 10 may match. "SNAKE_CASE" matching "snake_case" shows that
        ' case is ignored.
        ctlMain.OpenCodeLib(MakeLibrary("Gamma", "INSERT INTO CodeItems VALUES (9, 0, 'Rate 500 off', 1, '2024-06-01 10:00:00', 0, '', 'snakeXcase arr0', NULL);" & vbLf &
                                                  "INSERT INTO CodeItems VALUES (10, 0, 'Rate 50% OFF', 1, '2024-06-02 10:00:00', 0, '', 'snake_case arr[0]', NULL);"), False)
        Assert.Equal(New String() {"Gamma:Percent of a total", "Gamma:Rate 50% OFF"}, Search("50%"))
        Assert.Equal(New String() {"Gamma:Rate 50% OFF"}, Search("SNAKE_CASE"))
        Assert.Equal(New String() {"Gamma:Rate 50% OFF"}, Search("arr[0]"))
    End Sub

    <Fact>
    Public Sub AResultSelectsItsNodeInItsLibrary()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        ctlMain.OpenCodeLib(MakeLibrary("Beta"), False)
        Tree.SelectedNode = NodeOf("Alpha", 1)
        Search("Reverse")

        Dim lvSearch As ListView = ctlMain.SearchControl.SearchList
        lvSearch.Focus()
        ' The double-click carries no position, so the row it acts on is set as the focused item
        ' first.
        lvSearch.FocusedItem = Result("Beta", "Reverse a string")
        Raise(lvSearch, "OnDoubleClick", EventArgs.Empty)
        Assert.Same(NodeOf("Beta", 2), Tree.SelectedNode)
        Assert.Equal("Beta", gVariables.strMDB)

        Search("Connection")
        lvSearch.Focus()
        lvSearch.FocusedItem = Result("Alpha", "Connection string")
        lvSearch.FocusedItem.Selected = True
        ' "Connection string" is a protected item, so Enter opens a password dialog, which is
        ' answered before Enter is raised.
        AnswerPassword("secret")
        Raise(lvSearch, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Same(NodeOf("Alpha", 7), Tree.SelectedNode)
        Assert.Equal("Alpha", gVariables.strMDB)
    End Sub

    <Fact>
    Public Sub AColumnClickSortsTheResults()
        ctlMain.OpenCodeLib(MakeLibrary("Alpha"), False)
        Search("e")

        ' Column 2 holds the dates, so the click puts the six rows that match "e" into the tag
        ' order 5, 1, 2, 4, 6, 7.
        Raise(ctlMain.SearchControl.SearchList, "OnColumnClick", New ColumnClickEventArgs(2))
        Assert.Equal(New Integer() {5, 1, 2, 4, 6, 7}, ctlMain.SearchControl.SearchList.Items.Cast(Of ListViewItem)().Select(Function(lvi) CInt(lvi.Tag)).ToArray())
    End Sub

End Class
