''' <summary>
''' Sorts ListView items by the text of one column, compared as the column's mode says.
''' </summary>
Public Class ListViewItemComparer
    Implements IComparer

    Public Enum ComparerMode
        [String]
        DateTime
    End Enum

    ''' <summary>The column to sort by.</summary>
    Public Column As Integer
    ''' <summary>One comparison mode per column index; other columns use the constructor's mode.</summary>
    Public TypeOfComparison() As ComparerMode = New ComparerMode() {}

    ''' <summary>Descending reverses the order; Ascending and None sort ascending.</summary>
    Private ReadOnly _sortOrder As SortOrder
    Private ReadOnly _mode As ComparerMode

    Public Sub New()
        Me.New(0, SortOrder.Ascending, ComparerMode.String)
    End Sub

    Public Sub New(ByVal intColumn As Integer, ByVal soOrder As SortOrder, ByVal cmMode As ComparerMode)
        Column = intColumn
        _sortOrder = soOrder
        _mode = cmMode
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim strX As String = CType(x, ListViewItem).SubItems(Column).Text
        Dim strY As String = CType(y, ListViewItem).SubItems(Column).Text
        Dim cmMode As ComparerMode = _mode
        Dim intResult As Integer

        If Column < TypeOfComparison.Length Then cmMode = TypeOfComparison(Column)
        If cmMode = ComparerMode.DateTime Then
            intResult = Date.Compare(CDate(strX), CDate(strY))
        Else
            intResult = String.Compare(strX, strY)
        End If

        If _sortOrder = SortOrder.Descending Then Return -intResult
        Return intResult
    End Function

End Class
