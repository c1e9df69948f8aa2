''' <summary>
''' Checks helpers of Module1 and Module2 with no server. It covers the INN control digits for 10-
''' and 12-digit numbers and a wrong length, alcocode extraction from a stamp string, and file-name
''' and path cleaning. It also checks that ListViewItemComparer orders a list by its second column
''' both ways.
''' </summary>
Public Class RulesTests
    <Theory>
    <InlineData("7707083893", True)>
    <InlineData("7707083894", False)>
    <InlineData("500100732259", True)>
    <InlineData("500100732258", False)>
    <InlineData("77070838", False)>
    Public Sub CheckINNTestsTheControlDigits(inn As String, valid As Boolean)
        Assert.Equal(valid, Module1.CheckINN(inn))
    End Sub

    <Fact>
    Public Sub TheAlcocodeIsDecodedFromTheStamp()
        Assert.Equal("0000000000022222222", Module2.Get_AlcoCodeFromAkciz("22N00000000000D8ARY122601000000000000000000000000000000000000001"))
        Assert.Equal("0000000000000000000", Module2.Get_AlcoCodeFromAkciz("22N"))
    End Sub

    <Fact>
    Public Sub PathsAndFileNamesAreMadeSafe()
        Assert.Equal("ab", Module1.ToAcceptedFileName("a:/b?"))
        Assert.Equal("db/RSA/1", Module1.PathCon("db\RSA\1"))
    End Sub

    <Fact>
    Public Sub AListSortsByAColumnBothWays()
        Dim lv As New ListView() With {.View = View.Details}
        ' Reading Handle creates the native control, so setting the sorter actually reorders the
        ' items.
        Dim handle = lv.Handle
        For Each row In {({"1", "б"}), ({"2", "в"}), ({"3", "а"})}
            lv.Items.Add(New ListViewItem(row))
        Next
        lv.Sorting = SortOrder.Ascending
        lv.ListViewItemSorter = New ListViewItemComparer(1, SortOrder.Ascending)
        ' Ascending by column 1 gives а, б, в, which are rows 3, 1, 2; descending gives 2, 1, 3.
        Assert.Equal({"3", "1", "2"}, lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        lv.Sorting = SortOrder.Descending
        lv.ListViewItemSorter = New ListViewItemComparer(1, SortOrder.Descending)
        Assert.Equal({"2", "1", "3"}, lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
    End Sub
End Class
