''' <summary>
''' Checks CommonSort: each Get_Sort function returns the list of indexes that puts the input in
''' order, not the sorted values, and Nothing comes back for Nothing. Sort_String returns the
''' strings themselves in order. UP and DOWN choose the direction, and both are checked for each
''' type.
''' </summary>
Public Class CommonSortTests

    ' Index sorts; numeric ties keep their order, string ties come out reversed.
    <Fact>
    Public Sub SortsIndexes()
        Dim UP = CommonSort.EnumSortDirection.UP, DN = CommonSort.EnumSortDirection.DOWN
        Assert.Equal(New Integer() {1, 2, 0}, CommonSort.Get_SortInteger({30, 10, 20}, UP))
        Assert.Equal(New Integer() {0, 2, 1}, CommonSort.Get_SortInteger({30, 10, 20}, DN))
        Assert.Equal(New Integer() {1, 0, 2}, CommonSort.Get_SortLong({5L, 1L, 5L}, UP))
        Assert.Equal(New Integer() {0, 2, 1}, CommonSort.Get_SortLong({5L, 1L, 5L}, DN))
        Assert.Equal(New Integer() {2, 0, 1}, CommonSort.Get_SortDouble({0.5, 2.0, -1.0}, UP))
        Assert.Equal(New Integer() {1, 0, 2}, CommonSort.Get_SortDouble({0.5, 2.0, -1.0}, DN))
        ' Magnitudes as large as 1E+20 are still placed correctly in both directions.
        Assert.Equal(New Integer() {1, 0}, CommonSort.Get_SortDouble({1.0E+20, 0.5}, UP))
        Assert.Equal(New Integer() {1, 0}, CommonSort.Get_SortDouble({-1.0E+20, 0.5}, DN))
        Assert.Equal(New Integer() {2, 0, 1}, CommonSort.Get_SortString({"b", "c", "b"}, UP))
        Assert.Equal(New Integer() {1, 2, 0}, CommonSort.Get_SortString({"b", "c", "b"}, DN))
        ' Kanji come out in character code order: 白, then 赤, then 黒.
        Assert.Equal(New Integer() {1, 0}, CommonSort.Get_SortString({"黒", "白"}, UP))
        Assert.Null(CommonSort.Get_SortInteger(Nothing, UP))
    End Sub

    <Fact>
    Public Sub SortsStrings()
        Assert.Equal(New String() {"a", "b", "c"}, CommonSort.Sort_String({"b", "c", "a"}, CommonSort.EnumSortDirection.UP))
        Assert.Equal(New String() {"c", "b", "a"}, CommonSort.Sort_String({"b", "c", "a"}, CommonSort.EnumSortDirection.DOWN))
        Assert.Equal(New String() {"白", "赤", "黒"}, CommonSort.Sort_String({"黒", "白", "赤"}, CommonSort.EnumSortDirection.UP))
    End Sub

End Class
