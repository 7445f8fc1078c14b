Partial Public Class ChildPage

    'ChildPage overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.Container = Nothing

    Friend WithEvents RootListView As System.Windows.Forms.ListView
    Friend WithEvents HintToolTip As System.Windows.Forms.ToolTip

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.HintToolTip = New System.Windows.Forms.ToolTip
        Me.RootListView = New System.Windows.Forms.ListView
        Me.SuspendLayout()
        '
        'RootListView
        '
        With Me.RootListView
            .Dock = System.Windows.Forms.DockStyle.Fill
            .Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            .FullRowSelect = True
            .GridLines = True
            .Location = New System.Drawing.Point(0, 26)
            .MultiSelect = False
            .Name = "lvRoot"
            .Size = New System.Drawing.Size(848, 369)
            .HideSelection = False
            .Sorting = System.Windows.Forms.SortOrder.Ascending
            .TabIndex = 1
            .Tag = "lvRoot"
            .View = System.Windows.Forms.View.Details
            .Columns.Add("Node", 330, HorizontalAlignment.Left)
            .Columns.Add("Class", 90, HorizontalAlignment.Left)
            .Columns.Add("Date Added", 140, HorizontalAlignment.Left)
        End With

        lvRootItemSorter = New ListViewItemComparer(0, SortOrder.None, ListViewItemComparer.ComparerMode.String)
        With lvRootItemSorter
            Dim Order(2) As ListViewItemComparer.ComparerMode
            Order(0) = ListViewItemComparer.ComparerMode.String
            Order(1) = ListViewItemComparer.ComparerMode.String
            Order(2) = ListViewItemComparer.ComparerMode.DateTime
            .TypeOfComparison = Order
        End With
        RootListView.ListViewItemSorter = lvRootItemSorter
        '
        'ChildPage
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.RootListView})
        Me.Size = New System.Drawing.Size(292, 266)
        Me.ResumeLayout(False)

    End Sub

End Class
