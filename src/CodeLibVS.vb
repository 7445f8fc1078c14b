' Runs a Visual Studio add-in that browses code libraries stored as Access .mdb databases. It
' hosts a viewer control and a search control in two tool windows, keeps one tree of every open
' library's items, and fills the viewer with the code, notes, files, references and children of
' the selected item. OpenCodeLib reads a library's non-deleted CodeItems into TreeNodes keyed by
' ID and links them by ParentID. Selecting a node runs LoadCodeGrid, which queries that item
' through ReadItemRows. State is shared through gVariables: curTabPage, strMDB and mdbPath name
' the current library and are kept in step, and every query reuses OleDbComm and OleDbReader.
' CreateToolWindows sets ViewerControl and SearchControl, which every other method uses, so it
' comes before them.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports VSUserControlHostLib
Imports CodeLibrary
Imports Microsoft.Win32
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

''' <summary>
''' The fixed Guid and ProgId give the class a stable COM identity, and AutoDual exposes its public
''' members to COM clients through a generated dual interface.
''' </summary>
<Guid("B9EFBFB4-7481-4c5d-AD6C-28EA3BF37488"), ProgId("CodeLibVS.CodeLibVS"), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class CodeLibVS

    ''' <summary>
    ''' Set by CreateToolWindows from the control hosted in the viewer tool window; WithEvents lets
    ''' ViewerControl_lvDoubleClick handle its lvDoubleClick event.
    ''' </summary>
    Friend WithEvents ViewerControl As CodeLibViewer
    ''' <summary>
    ''' Set by CreateToolWindows from the control hosted in the search tool window; WithEvents lets
    ''' SearchControl_ItemDoubleClicked handle its ItemDoubleClicked event.
    ''' </summary>
    Friend WithEvents SearchControl As CodeLibSearch

    ''' <summary>
    ''' Scratch node: OpenCodeLib puts each item's parent here while linking the tree, and
    ''' CodeLibVS_GetDBInfo leaves the restored selection in it.
    ''' </summary>
    Dim tnParent As TreeNode
    ''' <summary>
    ''' The node OpenCodeLib builds for the database row being read.
    ''' </summary>
    Dim tnNew As TreeNode
    Dim PrevNodeTag As Integer = -1
    Dim PrevNodeDB As String = ""
    ''' <summary>
    ''' Built by SearchDatabases once per search and reused for every open library.
    ''' </summary>
    Dim sqlStr As String
    ''' <summary>
    ''' The tabRoot index last handled by tabRoot_SelectedIndexChanged. A value of -1 can never
    ''' equal a real index, so setting it forces the next call to resync curTabPage and strMDB.
    ''' </summary>
    Dim tbRootSelectedIndex As Integer

    ''' <summary>
    ''' Reads the CodeLibVS.ToolBarImages resources embedded in this assembly; GetToolBarBitmap
    ''' takes its images from here.
    ''' </summary>
    Private Shared rmToolBarItems As New System.Resources.ResourceManager("CodeLibVS.ToolBarImages", System.Reflection.Assembly.GetExecutingAssembly())

    Public Sub New()
        MyBase.New()

        tbRootSelectedIndex = -1

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        SearchComboBox.Left = SearchButton.Rectangle.Left + SearchButton.Rectangle.Width + 2
        ' The combo box is placed two pixels right of the search button and added to the tool bar,
        ' so it sits inline with the buttons.
        MainToolBar.Controls.Add(SearchComboBox)
    End Sub

    ''' <summary>
    ''' Creates the viewer and search tool windows. Each window hosts a user control from this
    ''' assembly through the VSUserControlHost control and is hidden again once the control is set.
    ''' An exception in either block is swallowed, which leaves that control field Nothing.
    ''' </summary>
    Public Sub CreateToolWindows()
        Try
            Dim HostCtl As IVSUserControlHostCtl
            Dim HostCtlObj As Object = Nothing

            ' CreateToolWindow returns the window and passes the host control object back through
            ' HostCtlObj by reference.
            gVariables.ViewerWindow = gVariables.applicationObject.Windows.CreateToolWindow(gVariables.addInInstance, "VSUserControlHost.VSUserControlHostCtl", gVariables.ViewerCaption, "{1D995D07-CD8F-4843-9BCE-558800A614CB}", HostCtlObj)
            gVariables.ViewerWindow.Visible = True

            HostCtl = CType(HostCtlObj, IVSUserControlHostCtl)
            ' Loads the CodeLibVS.CodeLibViewer type from this assembly's file into the host and
            ' returns the new instance.
            HostCtlObj = HostCtl.HostUserControl(System.Reflection.Assembly.GetExecutingAssembly.Location, "CodeLibVS.CodeLibViewer")
            ViewerControl = CType(HostCtlObj, CodeLibViewer)

            gVariables.ViewerWindow.Visible = False
        Catch ex As Exception
        End Try

        Try
            Dim HostCtl As IVSUserControlHostCtl
            Dim HostCtlObj As Object = Nothing

            gVariables.SearchWindow = gVariables.applicationObject.Windows.CreateToolWindow(gVariables.addInInstance, "VSUserControlHost.VSUserControlHostCtl", gVariables.SearchCaption, "{6E2EDBFC-67B5-47a4-93A6-7C46322A4342}", HostCtlObj)
            gVariables.SearchWindow.Visible = True

            HostCtl = CType(HostCtlObj, IVSUserControlHostCtl)
            HostCtlObj = HostCtl.HostUserControl(System.Reflection.Assembly.GetExecutingAssembly.Location, "CodeLibVS.CodeLibSearch")
            SearchControl = CType(HostCtlObj, CodeLibSearch)

            gVariables.SearchWindow.Visible = False

        Catch ex As Exception
        End Try

        ' The page collection must exist before the steps below. LoadToolBar hooks tabRoot,
        ' LoadTreeView resets the tree, GetDBInfo reopens the saved libraries and restores the
        ' selection, and LastState picks the left tab.
        gVariables.collTabPages = New Collection
        CodeLibVS_LoadToolBar()
        CodeLibVS_LoadTreeView()
        CodeLibVS_GetDBInfo()
        LastState()
    End Sub

    ''' <summary>
    ''' ResourceManager.GetObject returns Nothing for an unknown name, so an unknown name gives
    ''' Nothing here.
    ''' </summary>
    Public Shared Function GetToolBarBitmap(ByVal name As String) As Bitmap
        Return CType(rmToolBarItems.GetObject(name), Bitmap)
    End Function

    ''' <summary>
    ''' tabRoot is hooked by hand because it belongs to ViewerControl and is not a WithEvents field.
    ''' The method then loads the button images, lists the syntax mode names in _Syntax and applies
    ''' the saved editor options.
    ''' </summary>
    Private Sub CodeLibVS_LoadToolBar()
        With ViewerControl
            AddHandler .tabRoot.SelectedIndexChanged, AddressOf tabRoot_SelectedIndexChanged
        End With

        ' AddStrip splits the bitmap into images of the list's size and returns the index of the
        ' first one, which becomes the button's image.
        OpenButton.ImageIndex = ToolImages.Images.AddStrip(GetToolBarBitmap("OpenFile"))
        CloseButton.ImageIndex = ToolImages.Images.AddStrip(GetToolBarBitmap("CloseFile"))
        SearchButton.ImageIndex = ToolImages.Images.AddStrip(GetToolBarBitmap("Find"))

        ' Syntax mode files are read from a "modes" folder beside the file named by xmlPath.
        Dim syntaxProvider As New ICSharpCode.TextEditor.Document.FileSyntaxModeProvider(Path.GetDirectoryName(gVariables.xmlPath) & "\modes")
        ' Sized to the number of modes; with no modes, ReDim to -1 gives an empty array.
        ReDim gVariables._Syntax(syntaxProvider.SyntaxModes.Count - 1)

        Dim intTemp As Integer = 0
        For Each smMode As ICSharpCode.TextEditor.Document.SyntaxMode In syntaxProvider.SyntaxModes
            gVariables._Syntax(intTemp) = smMode.Name
            intTemp += 1
        Next

        Call ApplyEditorSettings(ViewerControl.teText)
    End Sub

    ''' <summary>
    ''' Reads each editor option with GetSetting under AppName\Settings, using the default string
    ''' when none is stored. The text is converted implicitly, so Boolean options expect "True" or
    ''' "False" and numeric ones expect digits. Any other stored text throws InvalidCastException.
    ''' </summary>
    Friend Shared Sub ApplyEditorSettings(ByVal teText As ICSharpCode.TextEditor.TextEditorControl)
        With teText.TextEditorProperties
            .AllowCaretBeyondEOL = GetSetting(gVariables.AppName, "Settings", "AllowCaretBeyondEOL", "True")
            .AutoInsertCurlyBracket = GetSetting(gVariables.AppName, "Settings", "AutoInsertCurlyBracket", "True")
            .ConvertTabsToSpaces = GetSetting(gVariables.AppName, "Settings", "ConvertTabsToSpaces", "False")

            .EnableFolding = GetSetting(gVariables.AppName, "Settings", "Folding", "True")
            ' The stored text has the form Font.ToString gives; ParseFontSetting keeps only its
            ' name and size, so the default gives Courier New at 10.
            .Font = ParseFontSetting(GetSetting(gVariables.AppName, "Settings", "TextFont", "[Font: Name=Courier New, Size=10, Units=3, GdiCharSet=1, GdiVerticalFont=False]"))
            .HideMouseCursor = GetSetting(gVariables.AppName, "Settings", "HideMouseCursor", "True")
            ' Stored as the enum's integer value; the default 2 is cast straight to IndentStyle.
            .IndentStyle = CType(CInt(GetSetting(gVariables.AppName, "Settings", "IndentStyle", "2")), ICSharpCode.TextEditor.Document.IndentStyle)

            .ShowEOLMarker = GetSetting(gVariables.AppName, "Settings", "EOL", "False")
            .ShowHorizontalRuler = GetSetting(gVariables.AppName, "Settings", "HorizontalRuler", "False")
            .ShowInvalidLines = GetSetting(gVariables.AppName, "Settings", "InvalidLine", "False")
            .ShowLineNumbers = GetSetting(gVariables.AppName, "Settings", "LineNumber", "True")
            .ShowMatchingBracket = GetSetting(gVariables.AppName, "Settings", "ShowMatchingBracket", "True")
            .ShowSpaces = GetSetting(gVariables.AppName, "Settings", "Space", "False")
            .ShowTabs = GetSetting(gVariables.AppName, "Settings", "Tab", "False")
            .ShowVerticalRuler = GetSetting(gVariables.AppName, "Settings", "ColumnRuler", "False")

            .TabIndent = GetSetting(gVariables.AppName, "Settings", "TabIndent", "4")
            .UseAntiAliasedFont = GetSetting(gVariables.AppName, "Settings", "AntiAlias", "False")
            .VerticalRulerRow = GetSetting(gVariables.AppName, "Settings", "ColumnRulerRow", "80")
        End With

        With teText.ActiveTextAreaControl.TextArea
            .AllowDrop = CBool(GetSetting(gVariables.AppName, "Settings", "AllowDrop", "True"))
        End With

        ' Makes the editor apply the properties set above.
        teText.OptionsChanged()
    End Sub

    ''' <summary>
    ''' Splits on commas and equals signs. For "[Font: Name=Courier New, Size=10, Units=3, ...]" the
    ''' tokens are "[Font: Name", "Courier New", " Size", "10", and so on, so token 1 is the name
    ''' and token 3 the size. Units and other parts are ignored. Text with fewer than four tokens
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function ParseFontSetting(ByVal FontStr As String) As Font
        Dim fTokens As String() = FontStr.Split(New Char() {","c, "="c})
        Return New Font(fTokens(1), Convert.ToSingle(CDec(fTokens(3))))
    End Function

    ''' <summary>
    ''' Resets the tree to the bare "Code Library" root and empties the current root list and the
    ''' search results. Open libraries stay in collTabPages. Because the tree was just cleared,
    ''' LoadCodeGrid finds no usable selection and returns at once.
    ''' </summary>
    Private Sub CodeLibVS_LoadTreeView()
        With CodeItemsTree.Nodes
            .Clear()

            ' The root has no Tag. The image handlers give a Tag-less node image 14, and
            ' LoadCodeGrid treats it like a library node.
            .AddRange(New TreeNode() {New TreeNode("Code Library", 14, 14)})
        End With

        If Not gVariables.curTabPage Is Nothing Then
            If Not gVariables.curTabPage.RootListView Is Nothing Then
                gVariables.curTabPage.RootListView.Items.Clear()
                gVariables.curTabPage.RootListView.Invalidate()
            End If
        End If

        'Clear The Search ListView Items
        SearchControl.SearchList.Items.Clear()
        SearchControl.SearchList.Invalidate()

        'Clear the selected database in the tool window.
        gVariables.strMDB = ""

        LoadCodeGrid()
    End Sub

    ''' <summary>
    ''' An empty argument means the saved "TabPage" setting. Val turns non-numeric text into 0, so a
    ''' bad value selects the first tab.
    ''' </summary>
    Private Sub LastState(Optional ByVal TabNumber As String = "")
        If TabNumber = "" Then TabNumber = GetSetting(gVariables.AppName, "Settings", "TabPage", "0")
        ViewerControl.tabLeft.SelectedIndex = Val(TabNumber)
    End Sub

    ''' <summary>
    ''' Decodes Base64, inflates the result as a zlib stream, and turns each block read into ASCII
    ''' text, so any byte above 127 becomes "?". Invalid Base64 throws FormatException from
    ''' Convert.FromBase64String.
    ''' </summary>
    Public Shared Function DecompressBase64(ByVal strBase64 As String) As String
        Dim bytData As Byte() = Convert.FromBase64String(strBase64)
        Dim zipStream As New InflaterInputStream(New MemoryStream(bytData))
        Dim sbResult As New StringBuilder
        ' The bound 100000 gives a buffer of 100001 bytes.
        Dim bytBuffer(100000) As Byte
        Dim intTotal As Integer = 0
        Dim intRead As Integer

        Do
            intRead = zipStream.Read(bytBuffer, 0, bytBuffer.Length)
            ' Read returns 0 at the end of the inflated data.
            If intRead <= 0 Then Exit Do

            intTotal += intRead
            sbResult.Append(Encoding.ASCII.GetString(bytBuffer, 0, intRead))
        Loop

        Return sbResult.ToString()
    End Function

    ''' <summary>
    ''' Empties every part of the viewer. fileLVI is reset so it does not still point at a row from
    ''' the previous item.
    ''' </summary>
    Private Sub ClearViewer()
        ViewerControl.txtNotes.Clear()
        ViewerControl.teText.Text = ""
        ViewerControl.lvFiles.Items.Clear()
        ViewerControl.lvFiles.Invalidate()
        gVariables.fileLVI = Nothing
        ViewerControl.lvReferences.Items.Clear()
        ViewerControl.lvReferences.Invalidate()
        ViewerControl.lvItems.Items.Clear()
        ViewerControl.lvItems.Invalidate()
    End Sub

    ''' <summary>
    ''' Reopens the libraries whose paths are stored as values under Settings\DB, the same registry
    ''' area GetSetting reads. If SaveState is on, it then reselects the saved library and node, and
    ''' finally syncs the current library with the selected tab.
    ''' </summary>
    Private Sub CodeLibVS_GetDBInfo()
        Dim prevChildPage As ChildPage
        Dim regMDB As RegistryKey

        'Load the code libraries that were open last time.
        regMDB = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\" & gVariables.AppName & "\Settings\DB", True)
        If Not regMDB Is Nothing Then
            Dim strKey As String
            For Each strKey In regMDB.GetValueNames
                If File.Exists(regMDB.GetValue(strKey, "").ToString) Then
                    ' False leaves the selection alone while the saved libraries are reopened.
                    OpenCodeLib(regMDB.GetValue(strKey, "").ToString, False)
                Else
                    regMDB.DeleteValue(strKey, False)
                End If
            Next
            regMDB.Close()
        End If

        If CBool(GetSetting(gVariables.AppName, "Settings", "SaveState", "False")) Then
            Dim strStateDB As String
            Dim strStateID As String

            'Restore TreeView state from lastly switched/closed moment.
            strStateID = GetSetting(gVariables.AppName, "Settings", "StateID", "0").ToString
            strStateDB = GetSetting(gVariables.AppName, "Settings", "StateDB", "").ToString
            ' These are the defaults, so nothing was saved; the root is selected instead.
            If strStateID = "0" AndAlso strStateDB = "" Then
                CodeItemsTree.Nodes.Item(0).Expand()
                CodeItemsTree.SelectedNode = CodeItemsTree.Nodes.Item(0)
            Else
                Try
                    prevChildPage = gVariables.curTabPage

                    ' Collection.Item throws for a missing key, so an unknown library or node ID
                    ' falls into the Catch, which restores the previous page.
                    gVariables.curTabPage = CType(gVariables.collTabPages.Item(strStateDB), ChildPage)

                    gVariables.mdbPath = gVariables.curTabPage.MdbPath
                    gVariables.strMDB = gVariables.curTabPage.Text

                    ' Setting SelectedNode raises BeforeSelect, which checks the node password,
                    ' and then AfterSelect, which loads the viewer.
                    CodeItemsTree.SelectedNode = CType(gVariables.curTabPage.CurNodeKeys.Item(strStateID), TreeNode)
                Catch ex As Exception
                    gVariables.curTabPage = prevChildPage

                    If Not prevChildPage Is Nothing Then
                        gVariables.mdbPath = gVariables.curTabPage.MdbPath
                        gVariables.strMDB = gVariables.curTabPage.Text
                    End If

                    CodeItemsTree.Nodes.Item(0).Expand()
                End Try
            End If

            tnParent = CodeItemsTree.SelectedNode
            prevChildPage = Nothing
        Else
            CodeItemsTree.Nodes.Item(0).Expand()
        End If

        tbRootSelectedIndex = -1
        ' With -1 stored, the handler always takes the selected tab as the current library; with
        ' no tab left, it resets the tree.
        tabRoot_SelectedIndexChanged(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Closes as many libraries as were open at the start. Each CloseCodeLib closes strMDB, and its
    ''' resync makes the next open library current, so three libraries take three passes.
    ''' </summary>
    Private Sub CloseAllDB(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim intTabs As Integer
        Dim intTemp As Integer

        intTabs = gVariables.collTabPages.Count

        For intTemp = 0 To intTabs - 1
            CloseCodeLib(gVariables.strMDB, False)
        Next
    End Sub

    ''' <summary>
    ''' Acts only when the tab differs from the one last handled, or when the current page has no
    ''' RootListView. It then looks up the page by its tab text; a failed lookup is swallowed and
    ''' keeps the previous curTabPage. With no tab selected, the tree is reset.
    ''' </summary>
    Private Sub tabRoot_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If (ViewerControl.tabRoot.SelectedIndex <> -1) Then
            If gVariables.curTabPage.RootListView Is Nothing OrElse tbRootSelectedIndex <> ViewerControl.tabRoot.SelectedIndex Then
                tbRootSelectedIndex = ViewerControl.tabRoot.SelectedIndex
                Try
                    gVariables.curTabPage = CType(gVariables.collTabPages.Item(ViewerControl.tabRoot.TabPages.Item(tbRootSelectedIndex).Text), ChildPage)
                Catch ex As Exception

                End Try

                gVariables.strMDB = gVariables.curTabPage.Text
            End If
        Else
            CodeLibVS_LoadTreeView()
        End If
    End Sub

    ''' <summary>
    ''' The file name without its extension is the key in collTabPages and htPassword and is used as
    ''' the tab and node text, so a second file with the same name is skipped. All nodes are built
    ''' away from the tree, and the library is registered only after its rows were read.
    ''' </summary>
    Public Sub OpenCodeLib(ByVal strPath As String, ByVal bOpenedByUser As Boolean)
        Dim strName As String = Path.GetFileNameWithoutExtension(strPath)

        ' A library already open is not added again.
        If gVariables.collTabPages.Contains(strName) Then Exit Sub

        Dim strPrevMDB As String = gVariables.strMDB
        Dim libPage As New ChildPage(Me)
        Dim tnLibrary As New TreeNode(strName, 0, 1)
        Dim htItems As New Hashtable
        libPage.Text = strName
        libPage.MdbPath = strPath
        tnLibrary.Tag = 0
        ' Key "0" matches ParentID 0, so top-level items find the library node as their parent.
        libPage.CurNodeKeys.Add(tnLibrary, "0")
        ' The htPassword entry is created empty and removed again if reading fails or the library
        ' is closed.
        gVariables.htPassword(strName) = ""
        ' strMDB names the new library while it is read and returns to strPrevMDB on failure.
        gVariables.strMDB = strName

        Try
            libPage.OpenConnection()

            ' Every item but the deleted ones becomes a node, keyed by its ID; ParentID 0 is
            ' the top level.
            gVariables.OleDbComm = New System.Data.OleDb.OleDbCommand("SELECT ID, ParentID, Description, bChild, DateAdded, [Password] FROM [CodeItems] WHERE bDelete = 0 ORDER BY ID", libPage.Connection)
            gVariables.OleDbReader = gVariables.OleDbComm.ExecuteReader()
            While gVariables.OleDbReader.Read()
                tnNew = New TreeNode(gVariables.OleDbReader("Description").ToString)
                tnNew.Tag = CInt(gVariables.OleDbReader("ID"))
                libPage.CurNodeKeys.Add(tnNew, CStr(tnNew.Tag))
                ' Stores ParentID, bChild and the date per node. Links are made only after every
                ' row is read, so a child read before a parent with a higher ID still finds it.
                htItems.Add(tnNew, New Object() {CStr(gVariables.OleDbReader("ParentID")), CBool(gVariables.OleDbReader("bChild")), gVariables.OleDbReader("DateAdded").ToString})
                ' tvCodeItems_BeforeSelect asks for a password before selecting any node whose ID
                ' is in arrNodePass.
                If gVariables.OleDbReader("Password").ToString <> "" Then libPage.arrNodePass.Add(tnNew.Tag)
            End While
            gVariables.OleDbReader.Close()
            gVariables.OleDbComm.Dispose()
        Catch ex As Exception
            MessageBox.Show("'" & strPath & "' is not a code library: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            libPage.CloseConnection()
            libPage.Dispose()
            gVariables.htPassword.Remove(strName)
            gVariables.strMDB = strPrevMDB
            Exit Sub
        End Try

        ' The library node is key "0", so top-level items and those whose parent is deleted go
        ' under it.
        For Each tnItem As TreeNode In htItems.Keys
            If libPage.CurNodeKeys.Contains(CStr(htItems(tnItem)(0))) Then
                tnParent = CType(libPage.CurNodeKeys.Item(CStr(htItems(tnItem)(0))), TreeNode)
            Else
                tnParent = tnLibrary
            End If
            ' A Hashtable enumerates in no set order, but every node already exists in
            ' CurNodeKeys, so the order of linking does not matter.
            tnParent.Nodes.Add(tnItem)
        Next

        ' Images as tvCodeItems_BeforeCollapse gives them: 2 for a node with children, 5 and 6
        ' for one without.
        For Each tnItem As TreeNode In htItems.Keys
            If tnItem.Nodes.Count > 0 Then
                tnItem.ImageIndex = 2
                tnItem.SelectedImageIndex = 2
            Else
                tnItem.ImageIndex = 5
                tnItem.SelectedImageIndex = 6
            End If
            ' Must come after the linking loop, since AddRootListItem reads the node's Parent
            ' text.
            AddRootListItem(libPage, tnItem, CBool(htItems(tnItem)(1)), CStr(htItems(tnItem)(2)))
        Next

        ' The library is registered only here, so a failed read leaves no page, tab or tree node
        ' behind.
        gVariables.collTabPages.Add(libPage, strName)
        gVariables.curTabPage = libPage
        gVariables.mdbPath = strPath
        ViewerControl.tabRoot.TabPages.Add(libPage)
        ' Node 0 is the "Code Library" root, so each library hangs under it.
        CodeItemsTree.Nodes.Item(0).Nodes.Add(tnLibrary)
        ' The items were joined outside the tree, so the sorted tree sorts them now.
        CodeItemsTree.Sort()

        If bOpenedByUser Then
            ' Selecting the library node raises AfterSelect, which shows the library's root list.
            CodeItemsTree.SelectedNode = tnLibrary
        End If
    End Sub

    ''' <summary>
    ''' An empty name means the current library. Collection.Item throws for a name that is not open.
    ''' The library node with its whole subtree leaves the tree, and its page, password entry and
    ''' search rows are dropped before the page is disposed.
    ''' </summary>
    Private Sub CloseCodeLib(ByVal strName As String, ByVal bClosedByUser As Boolean)
        If strName = "" Then strName = gVariables.strMDB
        Dim libPage As ChildPage = CType(gVariables.collTabPages.Item(strName), ChildPage)

        libPage.CloseConnection()
        ' Key "0" is always the library node added by OpenCodeLib.
        CType(libPage.CurNodeKeys.Item("0"), TreeNode).Remove()
        gVariables.collTabPages.Remove(strName)
        gVariables.htPassword.Remove(strName)
        RemoveSearchItems(strName)
        ClearViewer()
        ' The tab goes unheard: the call below resyncs once the library is gone.
        RemoveHandler ViewerControl.tabRoot.SelectedIndexChanged, AddressOf tabRoot_SelectedIndexChanged
        ViewerControl.tabRoot.TabPages.Remove(libPage)
        AddHandler ViewerControl.tabRoot.SelectedIndexChanged, AddressOf tabRoot_SelectedIndexChanged
        libPage.Dispose()

        ' Makes a library still open the current one; with none left, the tree is reset.
        tbRootSelectedIndex = -1
        tabRoot_SelectedIndexChanged(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Makes the selected node's library current. A root or library node (Tag Nothing or 0) shows
    ''' the tbRoot view. For an item, it fills the editor, notes, files and references from the
    ''' database and lists the node's children before showing tbContent.
    ''' </summary>
    Private Sub LoadCodeGrid()
        Dim selNode As TreeNode = CodeItemsTree.SelectedNode
        ' Mono keeps a node cleared from the tree as its selected node.
        If selNode Is Nothing OrElse selNode.TreeView Is Nothing Then Exit Sub

        ' Segment 1 of the path names the node's library; the root has none.
        If selNode.FullPath.IndexOf("\") > -1 Then
            ' FullPath "Code Library\Snippets\Sort" splits into "Code Library", "Snippets" and
            ' "Sort", so index 1 is the library name.
            gVariables.curTabPage = CType(gVariables.collTabPages.Item(Split(selNode.FullPath, "\")(1)), ChildPage)
            gVariables.strMDB = gVariables.curTabPage.Text
            gVariables.mdbPath = gVariables.curTabPage.MdbPath
            ' Selecting the tab raises tabRoot_SelectedIndexChanged, which finds the same page by
            ' the tab's text.
            ViewerControl.tabRoot.SelectedTab = gVariables.curTabPage
        End If

        If selNode.Tag Is Nothing OrElse CInt(selNode.Tag) = 0 Then
            Returning("tbRoot")
            Exit Sub
        End If

        ClearViewer()
        ' The lambda runs once per row and reads the current row of gVariables.OleDbReader.
        ReadItemRows("SELECT Code, NotesText FROM [CodeItems] WHERE [ID]=?", CInt(selNode.Tag), Sub()
            ViewerControl.teText.Text = gVariables.OleDbReader("Code").ToString
            ViewerControl.txtNotes.Text = gVariables.OleDbReader("NotesText").ToString
        End Sub)
        ReadItemRows("SELECT ID, FileName, FileType, DateAdded, FileSize FROM [CodeFiles] WHERE [CodeID]=?", CInt(selNode.Tag), Sub() AddFileItem(gVariables.OleDbReader("FileName").ToString, CInt(gVariables.OleDbReader("ID")), gVariables.OleDbReader("FileType").ToString, gVariables.OleDbReader("DateAdded").ToString, CLng(gVariables.OleDbReader("FileSize"))))
        ReadItemRows("SELECT Reference FROM [CodeReferences] WHERE [CodeID]=?", CInt(selNode.Tag), Sub() ViewerControl.lvReferences.Items.Add(gVariables.OleDbReader("Reference").ToString))

        ' Children come from the tree, not the database, so deleted items, which OpenCodeLib never
        ' added, are not listed.
        For Each tnChild As TreeNode In selNode.Nodes
            AddContentItem(tnChild.Text, CInt(tnChild.Tag))
        Next

        Returning("tbContent")
    End Sub

    ''' <summary>
    ''' Runs a query of the current library whose one ? mark is an item's ID, calling addRow
    ''' for each row of OleDbReader.
    ''' </summary>
    Private Sub ReadItemRows(ByVal strSql As String, ByVal intID As Integer, ByVal addRow As Action)
        ' Uses the current library's connection, so curTabPage must already be set; LoadCodeGrid
        ' sets it first.
        gVariables.OleDbComm = New System.Data.OleDb.OleDbCommand(strSql, gVariables.curTabPage.Connection)
        ' OleDb binds ? marks by position, so "@ID" is only a label.
        gVariables.OleDbComm.Parameters.AddWithValue("@ID", intID)
        gVariables.OleDbReader = gVariables.OleDbComm.ExecuteReader()
        While gVariables.OleDbReader.Read()
            addRow()
        End While
        gVariables.OleDbReader.Close()
        gVariables.OleDbComm.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the viewer window, then shows tabRoot or tabLeft and hides the other. "panelMain" and
    ''' any unknown name only make the window visible.
    ''' </summary>
    Private Sub Returning(ByVal tabName As String)
        If Not gVariables.ViewerWindow.Visible Then
            gVariables.ViewerWindow.Visible = True
        End If

        Select Case tabName
            Case "panelMain"
            Case "tbRoot"
                ViewerControl.tabLeft.Visible = False
                ViewerControl.tabRoot.Visible = True
            Case "tbContent"
                ViewerControl.tabRoot.Visible = False
                ViewerControl.tabLeft.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Nodes without a "\" in their path (the root) pass. Otherwise the node's library is found by
    ''' path segment 1. If the node's ID is in arrNodePass, the password dialog must return OK and
    ''' the entered password must match, or the selection is cancelled.
    ''' </summary>
    Private Sub tvCodeItems_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles CodeItemsTree.BeforeSelect
        Dim iNodeTag As Integer
        Dim libPage As ChildPage

        Dim selNode As TreeNode = e.Node
        If selNode.FullPath.IndexOf("\") = -1 Then Exit Sub

        'Find the code library of the node and check the node's password
        For Each libPage In gVariables.collTabPages
            If libPage.Text = Split(selNode.FullPath, "\")(1) Then
                iNodeTag = CType(selNode.Tag, Integer)

                If libPage.arrNodePass.IndexOf(iNodeTag) > -1 Then

                    Dim frmPass As New frmPassword(frmPassword.Mode.CheckPass)
                    With frmPass
                        .Text = "Node Password Protection"
                        .lblMode.Text = "Node '" & e.Node.Text & "' is password protected."

                        ' Any result but OK cancels the selection.
                        If .ShowDialog = DialogResult.OK Then

                            gVariables.OleDbComm = New System.Data.OleDb.OleDbCommand("SELECT Description FROM [CodeItems] WHERE [ID]=? AND [Password]=?", libPage.Connection)
                            gVariables.OleDbComm.Parameters.AddWithValue("@ID", iNodeTag)
                            ' The entered text is trimmed and passed through ConvEnc with EncKey,
                            ' then compared with the stored [Password]. ExecuteScalar returns
                            ' Nothing when no row matches.
                            gVariables.OleDbComm.Parameters.AddWithValue("@Password", gVariables.ConvEnc(.txtNewPass.Text.Trim, gVariables.EncKey))

                            If Not gVariables.OleDbComm.ExecuteScalar Is Nothing Then
                                ' Removing the ID stops further prompts for this node until the
                                ' library is reopened, which rebuilds arrNodePass.
                                libPage.arrNodePass.Remove(iNodeTag)
                            Else
                                MessageBox.Show("'" & e.Node.Text & "' Password is incorrect.", "Node Password Protection", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                e.Cancel = True
                            End If

                            gVariables.OleDbComm.Dispose()
                        Else
                            e.Cancel = True
                        End If

                        .Dispose()
                    End With
                End If

            End If
        Next
    End Sub

    Private Sub tvCodeItems_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles CodeItemsTree.AfterSelect
        LoadCodeGrid()
        ' Gives keyboard focus back to the tree once the viewer has been filled.
        CodeItemsTree.Select()
    End Sub

    ''' <summary>
    ''' Images when a node expands: 14 for the Tag-less root, 1 for a library (Tag 0), 5 and 6 for
    ''' an item without children, and 3 for one with children.
    ''' </summary>
    Private Sub tvCodeItems_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles CodeItemsTree.BeforeExpand

        If e.Node.Tag Is Nothing Then
            e.Node.ImageIndex = 14
            e.Node.SelectedImageIndex = 14
        Else
            If CInt(e.Node.Tag) = 0 Then
                e.Node.ImageIndex = 1
                e.Node.SelectedImageIndex = 1
            Else
                ' LastNode is Nothing only when the node has no children.
                If e.Node.LastNode Is Nothing Then
                    e.Node.ImageIndex = 5
                    e.Node.SelectedImageIndex = 6
                Else
                    e.Node.ImageIndex = 3
                    e.Node.SelectedImageIndex = 3
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors tvCodeItems_BeforeExpand with the closed images: 0 for a library and 2 for an item
    ''' with children.
    ''' </summary>
    Private Sub tvCodeItems_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles CodeItemsTree.BeforeCollapse


        If e.Node.Tag Is Nothing Then
            e.Node.ImageIndex = 14
            e.Node.SelectedImageIndex = 14
        Else
            If CInt(e.Node.Tag) = 0 Then
                e.Node.ImageIndex = 0
                e.Node.SelectedImageIndex = 0
            Else
                If e.Node.LastNode Is Nothing Then
                    e.Node.ImageIndex = 5
                    e.Node.SelectedImageIndex = 6
                Else
                    e.Node.ImageIndex = 2
                    e.Node.SelectedImageIndex = 2
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' While a search runs, key-ups of the navigation keys are marked handled.
    ''' </summary>
    Private Sub tvCodeItems_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CodeItemsTree.KeyUp
        If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.PageDown OrElse e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End Then
            If gVariables.isProcessing Then
                e.Handled = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' The row holds the description, the parent's text and the date; for a top-level item the
    ''' parent text is the library name. Items with bChild get image 5, others royal blue text and
    ''' image 2.
    ''' </summary>
    Private Sub AddRootListItem(ByVal libPage As ChildPage, ByVal node As TreeNode, ByVal bChild As Boolean, ByVal strDate As String)
        With libPage.RootListView.Items.Add(node.Text)
            .Tag = node.Tag
            If bChild Then
                .ImageIndex = 5
            Else
                .ForeColor = Color.RoyalBlue
                .ImageIndex = 2
            End If
            .SubItems.Add(node.Parent.Text)
            .SubItems.Add(strDate)
        End With
    End Sub

    ''' <summary>
    ''' Uses the same layout as the root list, but column 1 holds the library name.
    ''' RemoveSearchItems and SearchControl_ItemDoubleClicked read that name back.
    ''' </summary>
    Private Sub AddSearchItem(ByVal lvSearch As ListView, ByVal strDescription As String, ByVal strLibrary As String, ByVal strDate As String, ByVal intID As Integer, ByVal bChild As Boolean)
        lvSearch.BeginUpdate()
        With lvSearch.Items.Add(strDescription)
            .Tag = intID
            If bChild Then
                .ImageIndex = 5
            Else
                .ForeColor = Color.RoyalBlue
                .ImageIndex = 2
            End If
            .SubItems.Add(strLibrary)
            .SubItems.Add(strDate)
        End With
        lvSearch.EndUpdate()
    End Sub

    Private Sub AddContentItem(ByVal strText As String, ByVal intID As Integer)
        With ViewerControl.lvItems.Items.Add(strText)
            .Tag = intID
        End With
    End Sub

    ''' <summary>
    ''' A size of 12345 shows as "12,345" in the current culture's grouping. A size of zero or less
    ''' gets an empty cell and image 17. fileLVI is left pointing at the last row added.
    ''' </summary>
    Private Sub AddFileItem(ByVal strFileName As String, ByVal intID As Integer, ByVal strFileType As String, ByVal strDateAdded As String, ByVal lngSize As Long)
        gVariables.fileLVI = ViewerControl.lvFiles.Items.Add(strFileName)
        With gVariables.fileLVI
            .SubItems.Add(strFileType)
            .SubItems.Add(strDateAdded)
            If lngSize > 0 Then
                .SubItems.Add(FormatNumber(lngSize, 0).ToString())
            Else
                .SubItems.Add("")
                .ImageIndex = 17
            End If
            .Tag = intID
        End With
    End Sub

    ''' <summary>
    ''' Runs once per original row but moves on only past rows it keeps, since a removal shifts
    ''' later rows up. For rows A, B, A, removing A: pass 1 removes row 0, pass 2 keeps B and moves
    ''' to row 1, and pass 3 removes the second A.
    ''' </summary>
    Private Sub RemoveSearchItems(ByVal mdbName As String)
        Dim intIndex As Integer = 0
        Dim intTemp As Integer

        For intTemp = 0 To SearchControl.SearchList.Items.Count - 1
            If SearchControl.SearchList.Items(intIndex).SubItems(1).Text = mdbName Then
                SearchControl.SearchList.Items(intIndex).Remove()
            Else
                intIndex += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the current root list row whose Tag matches the node, so its text and parent column
    ''' follow the node. The date and the child flag (image 5) are kept. The new row goes at the end
    ''' of the list.
    ''' </summary>
    Private Sub RefreshRootListItem(ByVal node As TreeNode)
        Dim bChild As Boolean
        Dim strDate As String
        Dim intTemp As Integer

        gVariables.curTabPage.RootListView.BeginUpdate()

        For intTemp = 0 To gVariables.curTabPage.RootListView.Items.Count - 1
            If gVariables.curTabPage.RootListView.Items(intTemp).Tag.ToString = node.Tag.ToString Then
                strDate = gVariables.curTabPage.RootListView.Items(intTemp).SubItems(2).Text
                If gVariables.curTabPage.RootListView.Items(intTemp).ImageIndex = 5 Then bChild = True
                gVariables.curTabPage.RootListView.Items(intTemp).Remove()
                AddRootListItem(gVariables.curTabPage, node, bChild, strDate)
                Exit For
            End If
        Next

        gVariables.curTabPage.RootListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Acts only when the list has focus. It makes the row's library current and then selects the
    ''' node with the row's ID, which raises the select events. A missing key is reported in a
    ''' message box.
    ''' </summary>
    Private Sub SearchControl_ItemDoubleClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchControl.ItemDoubleClicked
        If CType(sender, ListView).Focused Then
            Dim lvItem As ListViewItem = CType(sender, ListView).FocusedItem

            If lvItem.SubItems(1).Text <> gVariables.strMDB Then
                gVariables.curTabPage = CType(gVariables.collTabPages.Item(lvItem.SubItems(1).Text), ChildPage)
                gVariables.strMDB = gVariables.curTabPage.Text
            End If

            Try
                CodeItemsTree.SelectedNode = CType(gVariables.curTabPage.CurNodeKeys.Item(CStr(lvItem.Tag)), TreeNode)
            Catch ex As Exception
                MessageBox.Show(ex.Message.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub ViewerControl_lvDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewerControl.lvDoubleClick
        ' The first selected row's Tag is an item ID of the current library; selecting its node
        ' raises AfterSelect, which loads that item.
        CodeItemsTree.SelectedNode = CType(gVariables.curTabPage.CurNodeKeys.Item(CStr(CType(sender, ListView).SelectedItems(0).Tag)), TreeNode)
    End Sub

    Private Sub MainToolBar_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles MainToolBar.ButtonClick
        ' Buttons are routed by their Tag text; a button with any other Tag does nothing.
        Select Case CStr(e.Button.Tag)
            Case "tbbOpen"
                OpenDB(Me, Nothing)
            Case "tbbClose"
                CloseMenuItem_Click(Me, Nothing)
            Case "tbbSearch"
                SearchCodeLib()
        End Select
    End Sub

    ''' <summary>
    ''' Each file is opened with bOpenedByUser True, so the last file opened ends up selected.
    ''' </summary>
    Private Sub OpenDB(ByVal sender As Object, ByVal e As System.EventArgs)
        FileOpenDialog.Filter = "Database (*.mdb)|*.mdb"
        FileOpenDialog.FileName = ""
        FileOpenDialog.Multiselect = True

        If FileOpenDialog.ShowDialog() = DialogResult.OK Then
            Dim intTemp As Integer
            For intTemp = 0 To FileOpenDialog.FileNames.Length - 1
                OpenCodeLib(FileOpenDialog.FileNames(intTemp), True)
            Next
        End If
    End Sub

    Private Sub CloseMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseMenuItem.Click
        ' Guarded because CloseCodeLib("") looks up strMDB, which throws when no library is open.
        If gVariables.collTabPages.Count > 0 Then
            CloseCodeLib("", True)
        End If
    End Sub

    ''' <summary>
    ''' Closes every library the same way CloseAllDB does: one CloseCodeLib of strMDB per library
    ''' open at the start.
    ''' </summary>
    Private Sub CloseAllMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseAllMenuItem.Click
        Dim intTabs As Integer
        Dim intTemp As Integer

        intTabs = gVariables.collTabPages.Count

        For intTemp = 0 To intTabs - 1
            CloseCodeLib(gVariables.strMDB, False)
        Next
    End Sub

    Private Sub SearchCodeLib()
        ' isProcessing blocks a second search from starting while one runs and tells
        ' tvCodeItems_KeyUp to swallow navigation keys.
        If Not gVariables.isProcessing Then
            gVariables.isProcessing = True

            Dim htLibraries As New Hashtable
            For Each libPage As ChildPage In gVariables.collTabPages
                htLibraries.Add(libPage.Text, libPage.MdbPath)
            Next

            SearchDatabases(SearchComboBox.Text.Trim, htLibraries)
            gVariables.isProcessing = False
        End If
    End Sub

    ''' <summary>
    ''' Puts [, % and _ in brackets so LIKE matches them literally: "50%_off" becomes "50[%][_]off".
    ''' "[" is replaced first, since doing it last would escape the brackets added for % and _.
    ''' </summary>
    Private Function EscapeLike(ByVal searchText As String) As String
        Return searchText.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
    End Function

    ''' <summary>
    ''' Does nothing for empty text or when no library is open. Otherwise it adds new text to the
    ''' top of the combo box history, runs one LIKE query over description, notes and code in each
    ''' library, lists the matches with their library name and puts the count in the window caption.
    ''' </summary>
    Private Sub SearchDatabases(ByVal searchText As String, ByVal htLibraries As Hashtable)
        Dim oleDbConn As System.Data.OleDb.OleDbConnection
        Dim intFound As Integer
        Dim intProgress As Integer

        If searchText = "" OrElse htLibraries.Count < 1 Then Exit Sub

        ' Progress takes the label, the amount done and the total; it advances once per library
        ' below.
        gVariables.applicationObject.StatusBar.Progress(True, "Searching...", 0, 1)
        If Not gVariables.SearchWindow.Visible Then
            gVariables.SearchWindow.Visible = True
        End If

        With SearchComboBox.Items
            If .IndexOf(searchText) = -1 Then
                .Insert(0, searchText)
            End If
        End With

        intFound = 0
        sqlStr = "SELECT DISTINCT a.ID, a.Description, a.bChild, a.DateAdded FROM "
        sqlStr = sqlStr & "[CodeItems] a"
        sqlStr = sqlStr & " WHERE a.bDelete = 0 AND (a.Description LIKE ?"
        sqlStr = sqlStr & " OR a.NotesText LIKE ?"
        sqlStr = sqlStr & " OR a.Code LIKE ?"
        sqlStr &= ")"

        ' The % on both sides matches the text anywhere in a field, so "sort" becomes "%sort%".
        Dim strPattern As String = "%" & EscapeLike(searchText) & "%"

        SearchControl.SearchList.Items.Clear()
        SearchControl.SearchList.Invalidate()
        SearchControl.SearchList.BeginUpdate()

        ' Hashtable enumeration has no set order, so libraries are searched in no fixed order.
        Dim enLibraries As IDictionaryEnumerator = htLibraries.GetEnumerator()
        intProgress = 1
        While enLibraries.MoveNext()
            gVariables.applicationObject.StatusBar.Progress(True, CStr(enLibraries.Key) & " Searching...", intProgress, htLibraries.Count)
            intProgress += 1

            ' The connection is found by name in collTabPages, the collection the library list was
            ' built from.
            For Each libPage As ChildPage In gVariables.collTabPages
                If libPage.Text = CStr(enLibraries.Key) Then
                    oleDbConn = libPage.Connection
                    Exit For
                End If
            Next

            gVariables.OleDbComm = New System.Data.OleDb.OleDbCommand(sqlStr, oleDbConn)
            ' The three values follow the order of the ? marks in sqlStr.
            gVariables.OleDbComm.Parameters.AddWithValue("@Description", strPattern)
            gVariables.OleDbComm.Parameters.AddWithValue("@NotesText", strPattern)
            gVariables.OleDbComm.Parameters.AddWithValue("@Code", strPattern)
            Try
                gVariables.OleDbReader = gVariables.OleDbComm.ExecuteReader()
                While gVariables.OleDbReader.Read()
                    AddSearchItem(SearchControl.SearchList, gVariables.OleDbReader("Description").ToString, CStr(enLibraries.Key), gVariables.OleDbReader("DateAdded").ToString, CInt(gVariables.OleDbReader("ID")), CBool(gVariables.OleDbReader("bChild")))
                    intFound += 1
                End While
            Catch ex As Exception
                ' An error in one library is shown, and the loop goes on to the next library.
                MessageBox.Show(ex.Message, "[" & ex.Source & "] Error! :-(", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            If Not gVariables.OleDbReader Is Nothing Then
                gVariables.OleDbReader.Close()
            End If
            If Not gVariables.OleDbComm Is Nothing Then
                gVariables.OleDbComm.Dispose()
            End If
        End While

        gVariables.Caption = gVariables.SearchCaption & " for " & searchText & " - " & intFound & " found"
        ' A caption over 50 characters is cut to its first 50 and ends in "...".
        If gVariables.Caption.Length > 50 Then
            gVariables.Caption = gVariables.Caption.Substring(0, 50) & "..."
        End If
        gVariables.SearchWindow.Caption = gVariables.Caption

        SearchControl.SearchList.EndUpdate()
        SearchComboBox.Focus()
        gVariables.applicationObject.StatusBar.Progress(False, String.Empty, 0, 0)
    End Sub

End Class
