Partial Public Class ChildPage
    Inherits System.Windows.Forms.TabPage

    ''' <summary>
    ''' Maps each list item's Tag string to a TreeNode in the main form's tree, so picking an item
    ''' in the list selects the matching node.
    ''' </summary>
    Private _curNodeKeys As New Collection
    Public arrNodePass As New ArrayList

    Private _mdbPath As String
    Private _syntax As String
    Private _frmMain As CodeLibVS
    ''' <summary>
    ''' Last list width seen, so the first column is resized only when the list's width has actually
    ''' changed.
    ''' </summary>
    Private lvRootWidth As Integer
    Private _OleDbConn As System.Data.OleDb.OleDbConnection
    Public lvRootItemSorter As ListViewItemComparer

    Public Sub New(ByRef sender As CodeLibVS)
        MyBase.New()
        _frmMain = sender
        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "Code Related To The Listview"
    Private Sub lvRoot_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RootListView.ColumnWidthChanged
        Select Case CStr(CType(sender, ListView).Tag)
            Case "lvRoot"
                If lvRootWidth <> RootListView.Width Then
                    ' Resizing applies only while the list has exactly three columns.
                    If RootListView.Columns.Count = 3 Then
                        lvRootWidth = RootListView.Width
                        ' The first column takes the list width less 251, with a floor of 330: a
                        ' width of 800 gives 549, and a width of 500 gives 249, which is raised to
                        ' 330.
                        Dim nWidth As Integer = Me.lvRootWidth - 251
                        If nWidth < 330 Then nWidth = 330
                        RootListView.Columns(0).Width = nWidth
                    End If
                End If

        End Select

    End Sub

    Private Sub lvRoot_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RootListView.SelectedIndexChanged
        If CType(sender, ListView).SelectedItems.Count = 0 Then Exit Sub
        ' A Collection lookup by a key it doesn't hold throws, so every item's Tag must have been
        ' added to CurNodeKeys.
        _frmMain.CodeItemsTree.SelectedNode = CType(_curNodeKeys(CStr(CType(sender, ListView).SelectedItems.Item(0).Tag)), TreeNode)
    End Sub

    Private Sub lvRoot_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles RootListView.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                If Me.RootListView.Focused Then
                    ' Enter repeats the selection sync; the handler never reads its event
                    ' argument, so Nothing is passed.
                    lvRoot_SelectedIndexChanged(sender, Nothing)
                End If
        End Select
    End Sub

    Public Sub OpenConnection()
        ' MdbPath must be set first, and the password table must hold an entry keyed by strMDB, or
        ' ToString fails.
        _OleDbConn = New System.Data.OleDb.OleDbConnection(gVariables.strProvider & MdbPath & gVariables.htPassword(gVariables.strMDB).ToString)

        _OleDbConn.Open()
    End Sub

    Public ReadOnly Property Connection() As System.Data.OleDb.OleDbConnection
        Get
            Return _OleDbConn
        End Get
    End Property

    Public Sub CloseConnection()
        If Not _OleDbConn Is Nothing Then
            _OleDbConn.Close()
            ' Releases pooled OLE DB resources after the close.
            System.Data.OleDb.OleDbConnection.ReleaseObjectPool()
        End If
    End Sub
#End Region

#Region "Properties"

    Public Property CurNodeKeys() As Collection
        Get
            Return _curNodeKeys
        End Get
        Set(ByVal Value As Collection)
            _curNodeKeys = Value
        End Set
    End Property
    Public Property MdbPath() As String
        Get
            Return _mdbPath
        End Get
        Set(ByVal Value As String)
            _mdbPath = Value
        End Set
    End Property

    Private Sub child_lvRoot_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles RootListView.ColumnClick
        Me.Cursor = Cursors.WaitCursor
        ' lvRootItemSorter must be assigned before any column header is clicked; the clicked
        ' column becomes its sort key before the list is re-sorted.
        Me.lvRootItemSorter.Column = e.Column

        Me.RootListView.Sort()
        Me.Cursor = Cursors.Default
    End Sub
#End Region

End Class
