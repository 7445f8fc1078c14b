Partial Class CodeLibSearch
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
        Me.SearchList = New System.Windows.Forms.ListView()
        Me.NodeColumn = New System.Windows.Forms.ColumnHeader()
        Me.DatabaseColumn = New System.Windows.Forms.ColumnHeader()
        Me.DateAddedColumn = New System.Windows.Forms.ColumnHeader()
        Me.SuspendLayout()
        '
        'SearchList
        '
        Me.SearchList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SearchList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NodeColumn, Me.DatabaseColumn, Me.DateAddedColumn})
        Me.SearchList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchList.FullRowSelect = True
        Me.SearchList.GridLines = True
        Me.SearchList.Location = New System.Drawing.Point(0, 0)
        Me.SearchList.Name = "lvSearch"
        Me.SearchList.Size = New System.Drawing.Size(462, 120)
        Me.SearchList.TabIndex = 1
        Me.SearchList.View = System.Windows.Forms.View.Details
        '
        'NodeColumn
        '
        Me.NodeColumn.Text = "Node"
        Me.NodeColumn.Width = 228
        '
        'DatabaseColumn
        '
        Me.DatabaseColumn.Text = "Database"
        '
        'DateAddedColumn
        '
        Me.DateAddedColumn.Text = "Date Added"
        Me.DateAddedColumn.Width = 150
        '
        'ctlSearch
        '
        Me.Controls.Add(Me.SearchList)
        Me.Name = "ctlSearch"
        Me.Size = New System.Drawing.Size(462, 120)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SearchList As System.Windows.Forms.ListView
    Friend WithEvents NodeColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents DatabaseColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents DateAddedColumn As System.Windows.Forms.ColumnHeader

End Class
