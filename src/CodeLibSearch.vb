' Wraps a search results list view: a double-click, or Enter on a selected item, is re-raised as
' ItemDoubleClicked. A click on a column header re-sorts the list through the ListViewItemComparer
' attached in the constructor.
Option Explicit On
Option Strict On
Imports EnvDTE
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports System.ComponentModel
Imports System
Imports System.Windows.Forms
<Runtime.InteropServices.ProgId("CodeLibVS.CodeLibSearch"), Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual), Runtime.InteropServices.Guid("6E2EDBFC-67B5-47a4-93A6-7C46322A4342")> Partial Public Class CodeLibSearch

    Public Event ItemDoubleClicked(ByVal sender As Object, ByVal e As System.EventArgs)

    Private lvSearchItemSorter As ListViewItemComparer

    Private lvBookmarksItemSorter As ListViewItemComparer

    Private lvSearchPrevSortColumn As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        lvSearchItemSorter = New ListViewItemComparer
        ' One comparison mode per column index: columns 0 and 1 compare as strings, and column 2
        ' compares as a date.
        lvSearchItemSorter.TypeOfComparison = New ListViewItemComparer.ComparerMode() {ListViewItemComparer.ComparerMode.String, ListViewItemComparer.ComparerMode.String, ListViewItemComparer.ComparerMode.DateTime}
        Me.SearchList.ListViewItemSorter = lvSearchItemSorter
    End Sub

    Private Sub lvDoubleClick_Selected(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchList.DoubleClick
        RaiseEvent ItemDoubleClicked(sender, e)
    End Sub

    Private Sub lvSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles SearchList.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter acts only while the list itself has focus and at least one item is
                ' selected.
                If CType(sender, System.Windows.Forms.ListView).Focused Then
                    If CType(sender, System.Windows.Forms.ListView).SelectedItems.Count > 0 Then
                        ' Passes Nothing as the event args, so ItemDoubleClicked handlers cannot
                        ' rely on e.
                        lvDoubleClick_Selected(sender, Nothing)
                    End If
                End If
        End Select
    End Sub

    Private Sub SearchSortColumn(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles SearchList.ColumnClick
        Me.Cursor = Cursors.WaitCursor
        ' Column is set before Sort so that the comparer orders items by the clicked column, using
        ' that column's mode.
        Me.lvSearchItemSorter.Column = e.Column
        Me.SearchList.Sort()
        lvSearchPrevSortColumn = e.Column
        Me.Cursor = Cursors.Default
    End Sub


End Class
