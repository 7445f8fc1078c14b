Partial Class CodeLibViewer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.tabRoot = New System.Windows.Forms.TabControl()
        Me.tabLeft = New System.Windows.Forms.TabControl()
        Me.CodePage = New System.Windows.Forms.TabPage()
        Me.NotesPage = New System.Windows.Forms.TabPage()
        Me.FilesPage = New System.Windows.Forms.TabPage()
        Me.ReferencesPage = New System.Windows.Forms.TabPage()
        Me.ItemsPage = New System.Windows.Forms.TabPage()
        Me.teText = New ICSharpCode.TextEditor.TextEditorControl()
        Me.txtNotes = New System.Windows.Forms.TextBox()
        Me.lvFiles = New System.Windows.Forms.ListView()
        Me.lvReferences = New System.Windows.Forms.ListView()
        Me.lvItems = New System.Windows.Forms.ListView()
        Me.SuspendLayout()
        '
        'tabRoot
        '
        Me.tabRoot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabRoot.Name = "tabRoot"
        '
        'tabLeft
        '
        Me.tabLeft.Controls.AddRange(New System.Windows.Forms.Control() {Me.CodePage, Me.NotesPage, Me.FilesPage, Me.ReferencesPage, Me.ItemsPage})
        Me.tabLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabLeft.Name = "tabLeft"
        Me.tabLeft.Visible = False
        '
        'CodePage
        '
        Me.CodePage.Controls.Add(Me.teText)
        Me.CodePage.Text = "Code"
        Me.teText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.teText.Name = "teText"
        '
        'NotesPage
        '
        Me.NotesPage.Controls.Add(Me.txtNotes)
        Me.NotesPage.Text = "Notes"
        Me.txtNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        '
        'FilesPage
        '
        Me.FilesPage.Controls.Add(Me.lvFiles)
        Me.FilesPage.Text = "Files"
        Me.lvFiles.Columns.Add("File Name", 200, HorizontalAlignment.Left)
        Me.lvFiles.Columns.Add("Type", 80, HorizontalAlignment.Left)
        Me.lvFiles.Columns.Add("Date Added", 140, HorizontalAlignment.Left)
        Me.lvFiles.Columns.Add("Size", 80, HorizontalAlignment.Right)
        Me.lvFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvFiles.FullRowSelect = True
        Me.lvFiles.Name = "lvFiles"
        Me.lvFiles.View = System.Windows.Forms.View.Details
        '
        'ReferencesPage
        '
        Me.ReferencesPage.Controls.Add(Me.lvReferences)
        Me.ReferencesPage.Text = "References"
        Me.lvReferences.Columns.Add("Reference", 300, HorizontalAlignment.Left)
        Me.lvReferences.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvReferences.FullRowSelect = True
        Me.lvReferences.Name = "lvReferences"
        Me.lvReferences.View = System.Windows.Forms.View.Details
        '
        'ItemsPage
        '
        Me.ItemsPage.Controls.Add(Me.lvItems)
        Me.ItemsPage.Text = "Items"
        Me.lvItems.Columns.Add("Item", 300, HorizontalAlignment.Left)
        Me.lvItems.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvItems.FullRowSelect = True
        Me.lvItems.MultiSelect = False
        Me.lvItems.Name = "lvItems"
        Me.lvItems.View = System.Windows.Forms.View.Details
        '
        'CodeLibViewer
        '
        Me.Controls.Add(Me.tabRoot)
        Me.Controls.Add(Me.tabLeft)
        Me.Name = "CodeLibViewer"
        Me.Size = New System.Drawing.Size(600, 400)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tabRoot As System.Windows.Forms.TabControl
    Friend WithEvents tabLeft As System.Windows.Forms.TabControl
    Friend WithEvents CodePage As System.Windows.Forms.TabPage
    Friend WithEvents NotesPage As System.Windows.Forms.TabPage
    Friend WithEvents FilesPage As System.Windows.Forms.TabPage
    Friend WithEvents ReferencesPage As System.Windows.Forms.TabPage
    Friend WithEvents ItemsPage As System.Windows.Forms.TabPage
    Friend WithEvents teText As ICSharpCode.TextEditor.TextEditorControl
    Friend WithEvents txtNotes As System.Windows.Forms.TextBox
    Friend WithEvents lvFiles As System.Windows.Forms.ListView
    Friend WithEvents lvReferences As System.Windows.Forms.ListView
    Friend WithEvents lvItems As System.Windows.Forms.ListView

End Class
