''' <summary>
''' Сравнивает строки ListView по тексту подэлемента в выбранной колонке; при Descending порядок обратный.
''' Назначается списку как ListViewItemSorter из обработчиков ColumnClick.
''' </summary>
Public Class ListViewItemComparer
    Implements IComparer

    Private ReadOnly col As Integer
    Private ReadOnly order As SortOrder

    Public Sub New(ByVal column As Integer, ByVal order As SortOrder)
        col = column
        Me.order = order
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim result As Integer = String.Compare(SubItemText(x), SubItemText(y))
        If order = SortOrder.Descending Then result = -result
        Return result
    End Function

    Private Function SubItemText(ByVal item As Object) As String
        Dim lvi As ListViewItem = CType(item, ListViewItem)
        If col < lvi.SubItems.Count Then Return lvi.SubItems(col).Text
        Return ""
    End Function
End Class
