Partial Class CodeLibVS
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            If Not (ViewerControl Is Nothing) AndAlso Not (gVariables.collTabPages Is Nothing) Then
                'Function for saving/restoring tree nodestate
                If CBool(GetSetting(gVariables.AppName, "Settings", "SaveState", "False")) Then
                    If Not CodeItemsTree.SelectedNode Is Nothing AndAlso Not CodeItemsTree.SelectedNode.Tag Is Nothing Then
                        SaveSetting(gVariables.AppName, "Settings", "StateID", CodeItemsTree.SelectedNode.Tag.ToString)
                        SaveSetting(gVariables.AppName, "Settings", "StateDB", Split(CodeItemsTree.SelectedNode.FullPath, "\")(1))
                    Else
                        SaveSetting(gVariables.AppName, "Settings", "StateID", "0")
                        SaveSetting(gVariables.AppName, "Settings", "StateDB", "")
                    End If
                End If

                Try
                    DeleteSetting(gVariables.AppName, "Settings\DB")
                Catch ex As Exception
                End Try

                'Code to save state information.
                Dim intTemp As Integer
                For intTemp = 0 To ViewerControl.tabRoot.TabPages.Count - 1
                    SaveSetting(gVariables.AppName, "Settings\DB", "Database" & intTemp.ToString(), CType(gVariables.collTabPages.Item(ViewerControl.tabRoot.TabPages(intTemp).Text), ChildPage).MdbPath)
                    CType(gVariables.collTabPages.Item(ViewerControl.tabRoot.TabPages(intTemp).Text), ChildPage).CloseConnection()
                Next
            End If

            If Not gVariables.curTabPage Is Nothing Then
                gVariables.curTabPage.Dispose()
            End If

            gVariables.collTabPages = Nothing

            If Not SearchControl Is Nothing Then
                SearchControl.Dispose()
            End If

            If Not ViewerControl Is Nothing Then
                ViewerControl.Dispose()
            End If

            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(CodeLibVS))
        Me.CodeItemsTree = New System.Windows.Forms.TreeView
        ToolImages = New System.Windows.Forms.ImageList(Me.components)
        Me.MainToolBar = New System.Windows.Forms.ToolBar
        Me.OpenButton = New System.Windows.Forms.ToolBarButton
        Me.CloseButton = New System.Windows.Forms.ToolBarButton
        Me.CloseMenuItem = New System.Windows.Forms.MenuItem
        Me.CloseAllMenuItem = New System.Windows.Forms.MenuItem
        Me.CloseContextMenu = New System.Windows.Forms.ContextMenu
        Me.SeparatorButton = New System.Windows.Forms.ToolBarButton
        Me.SearchButton = New System.Windows.Forms.ToolBarButton
        Me.SearchComboBox = New System.Windows.Forms.ComboBox
        Me.FileOpenDialog = New System.Windows.Forms.OpenFileDialog
        Me.SuspendLayout()
        '
        'tvCodeItems
        '
        Me.CodeItemsTree.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CodeItemsTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CodeItemsTree.HideSelection = False
        Me.CodeItemsTree.HotTracking = True
        Me.CodeItemsTree.ImageIndex = 2
        Me.CodeItemsTree.ImageList = ToolImages
        Me.CodeItemsTree.ItemHeight = 18
        Me.CodeItemsTree.Location = New System.Drawing.Point(0, 24)
        Me.CodeItemsTree.Name = "tvCodeItems"
        Me.CodeItemsTree.SelectedImageIndex = 2
        Me.CodeItemsTree.ShowRootLines = False
        Me.CodeItemsTree.Size = New System.Drawing.Size(300, 376)
        Me.CodeItemsTree.Sorted = True
        Me.CodeItemsTree.TabIndex = 1
        '
        'imageList2
        '
        ToolImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        ToolImages.ImageSize = New System.Drawing.Size(16, 16)
        ToolImages.ImageStream = CType(resources.GetObject("imageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        ToolImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'ToolBar1
        '
        Me.MainToolBar.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me.MainToolBar.AutoSize = False
        Me.MainToolBar.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.OpenButton, Me.CloseButton, Me.SeparatorButton, Me.SearchButton})
        Me.MainToolBar.DropDownArrows = True
        Me.MainToolBar.ImageList = ToolImages
        Me.MainToolBar.Location = New System.Drawing.Point(0, 0)
        Me.MainToolBar.Name = "ToolBar1"
        Me.MainToolBar.ShowToolTips = True
        Me.MainToolBar.Size = New System.Drawing.Size(300, 24)
        Me.MainToolBar.TabIndex = 2
        '
        'tbbOpen
        '
        Me.OpenButton.Tag = "tbbOpen"
        Me.OpenButton.ToolTipText = "Open"
        '
        'tbbClose
        '
        Me.CloseButton.DropDownMenu = Me.CloseContextMenu
        Me.CloseButton.Style = System.Windows.Forms.ToolBarButtonStyle.DropDownButton
        Me.CloseButton.Tag = "tbbClose"
        Me.CloseButton.ToolTipText = "Close"
        '
        'miClose
        '
        Me.CloseMenuItem.Index = 0
        Me.CloseMenuItem.Text = "Close"
        '
        'miCloseAll
        '
        Me.CloseAllMenuItem.Index = 1
        Me.CloseAllMenuItem.Text = "Close All"
        '
        'cmClose
        '
        Me.CloseContextMenu.MenuItems.Add(Me.CloseMenuItem)
        Me.CloseContextMenu.MenuItems.Add(Me.CloseAllMenuItem)
        '
        'ToolBarButton1
        '
        Me.SeparatorButton.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'tbbSearch
        '
        Me.SearchButton.Tag = "tbbSearch"
        Me.SearchButton.ToolTipText = "Search"
        '
        'cbSearch
        '
        Me.SearchComboBox.Location = New System.Drawing.Point(126, 0)
        Me.SearchComboBox.Name = "cbSearch"
        Me.SearchComboBox.Size = New System.Drawing.Size(100, 21)
        Me.SearchComboBox.TabIndex = 4
        '
        'CodeLibVS
        '
        Me.Controls.Add(Me.CodeItemsTree)
        Me.Controls.Add(Me.MainToolBar)
        Me.Name = "CodeLibVS"
        Me.Size = New System.Drawing.Size(300, 400)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MainToolBar As System.Windows.Forms.ToolBar
    Friend WithEvents OpenButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents CloseButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents CloseMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents CloseAllMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents CloseContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents SeparatorButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents CodeItemsTree As System.Windows.Forms.TreeView
    Friend WithEvents FileOpenDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SearchButton As System.Windows.Forms.ToolBarButton
    Public Shared WithEvents ToolImages As System.Windows.Forms.ImageList
    Friend WithEvents SearchComboBox As System.Windows.Forms.ComboBox

End Class
