''' <summary>
''' Checks the CommonArr helpers that grow, insert into, cut, delete from and search arrays and
''' delimited text. Each change helper takes the caller's array ByRef, so the test reads back its
''' own variable after the calls. Several cases start from Nothing to show that the first call
''' creates the array. The tests also show that removing the last item leaves Nothing rather than an
''' empty array. The finders return a 0-based index, or -1 when the value is absent. HaveStrLogic
''' combines membership tests with "&amp;", "|" and brackets.
''' </summary>
Public Class CommonArrTests

    ' Every typed append reaches the caller's list, a Nothing list included.
    <Fact>
    Public Sub AppendsToTypedLists()
        ' Each pair starts from Nothing, so the first call must create a one-item array and the
        ' second must grow it; Assert.Equal compares the arrays item by item.
        Dim B() As Boolean = Nothing : CommonArr.AddBool(B, True) : CommonArr.AddBool(B, False)
        Assert.Equal(New Boolean() {True, False}, B)
        Dim Y() As Byte = Nothing : CommonArr.AddByt(Y, 7) : CommonArr.AddByt(Y, 8)
        Assert.Equal(New Byte() {7, 8}, Y)
        Dim I() As Integer = Nothing : CommonArr.AddInt(I, 1) : CommonArr.AddInt(I, 2)
        Assert.Equal(New Integer() {1, 2}, I)
        Dim L() As Long = Nothing : CommonArr.AddLng(L, 5) : CommonArr.AddLng(L, 6)
        Assert.Equal(New Long() {5, 6}, L)
        Dim S() As Single = Nothing : CommonArr.AddSng(S, 1.5F) : CommonArr.AddSng(S, 2.5F)
        Assert.Equal(New Single() {1.5F, 2.5F}, S)
        Dim D() As Double = Nothing : CommonArr.AddDbl(D, 0.25) : CommonArr.AddDbl(D, 0.5)
        Assert.Equal(New Double() {0.25, 0.5}, D)
        Dim T() As Date = Nothing : CommonArr.AddDate(T, #1/2/2026#) : CommonArr.AddDate(T, #3/4/2026#)
        Assert.Equal(New Date() {#1/2/2026#, #3/4/2026#}, T)
        Dim St() As String = Nothing : CommonArr.AddStr(St, "a") : CommonArr.AddStr(St, "b")
        Assert.Equal(New String() {"a", "b"}, St)
        ' AddRct takes X, Y, width and height as four numbers and stores them as one Rectangle, as
        ' the expected New Rectangle(1, 2, 3, 4) shows.
        Dim R() As Rectangle = Nothing : CommonArr.AddRct(R, 1, 2, 3, 4) : CommonArr.AddRct(R, 5, 6, 7, 8)
        Assert.Equal(New Rectangle() {New Rectangle(1, 2, 3, 4), New Rectangle(5, 6, 7, 8)}, R)
    End Sub

    <Fact>
    Public Sub UniqueAppendSkipsPresentValues()
        Dim I() As Integer = Nothing
        CommonArr.AddIntUnique(I, 3) : CommonArr.AddIntUnique(I, 4) : CommonArr.AddIntUnique(I, 3)
        Assert.Equal(New Integer() {3, 4}, I)
        Dim L() As Long = Nothing
        CommonArr.AddLngUnique(L, 9) : CommonArr.AddLngUnique(L, 9) : CommonArr.AddLngUnique(L, 8)
        Assert.Equal(New Long() {9, 8}, L)
    End Sub

    <Fact>
    Public Sub AppendsToDelimitedText()
        ' AddText joins with "," by default and adds no leading delimiter when the text is "". The
        ' third argument changes the delimiter.
        Assert.Equal("a,b,c", CommonArr.AddText("a,b", "c"))
        Assert.Equal("c", CommonArr.AddText("", "c"))
        Assert.Equal("a;c", CommonArr.AddText("a", "c", ";"))
    End Sub

    ' Insert at a position; a position past the end appends, and a Nothing list starts.
    <Fact>
    Public Sub InsertsAtPosition()
        Dim S() As String = {"a", "c"}
        ' Traced: "b" at position 1 gives {a, b, c}; position 9 lies past the three items, so "z"
        ' is appended.
        CommonArr.InsStr(S, "b", 1) : CommonArr.InsStr(S, "z", 9)
        Assert.Equal(New String() {"a", "b", "c", "z"}, S)
        Dim I() As Integer = {1, 3}
        ' With no position, InsInt puts the value at index 0, giving {0, 1, 3}; 2 at position 2
        ' then gives {0, 1, 2, 3}.
        CommonArr.InsInt(I, 0) : CommonArr.InsInt(I, 2, 2)
        Assert.Equal(New Integer() {0, 1, 2, 3}, I)
        Dim L() As Long = Nothing
        ' On Nothing, InsLng starts {4}; position 1 then equals the length, so 5 goes at the end.
        CommonArr.InsLng(L, 4) : CommonArr.InsLng(L, 5, 1)
        Assert.Equal(New Long() {4, 5}, L)
        Dim B() As Boolean = {False}
        CommonArr.InsBool(B, True)
        Assert.Equal(New Boolean() {True, False}, B)
    End Sub

    <Fact>
    Public Sub ClipsRange()
        ' ClipStr's bounds are 0-based and inclusive: 2 to 4 keeps items 2, 3 and 4, which are "c"
        ' to "e".
        Assert.Equal(New String() {"c", "d", "e"}, CommonArr.ClipStr({"a", "b", "c", "d", "e", "f"}, 2, 4))
    End Sub

    ' Deleting by index, range and content reaches the caller; the last one leaves Nothing.
    <Fact>
    Public Sub DeletesByIndexRangeAndContent()
        Dim B() As Boolean = {True, False, True} : CommonArr.DelBool(B, 0)
        Assert.Equal(New Boolean() {False, True}, B)
        Dim I() As Integer = {1, 2, 3} : CommonArr.DelInt(I, 1)
        Assert.Equal(New Integer() {1, 3}, I)
        Dim L() As Long = {1, 2, 3} : CommonArr.DelLng(L, 2)
        Assert.Equal(New Long() {1, 2}, L)
        Dim S() As Single = {1, 2} : CommonArr.DelSng(S, 0)
        Assert.Equal(New Single() {2}, S)
        Dim D() As Double = {1, 2} : CommonArr.DelDbl(D, 1)
        Assert.Equal(New Double() {1}, D)
        Dim St() As String = {"a"} : CommonArr.DelStr(St, 0)
        Assert.Null(St)

        ' DelIntRange removes indexes 2 through 4 inclusive, so of 0 to 5 only 0, 1 and 5 remain.
        Dim R() As Integer = {0, 1, 2, 3, 4, 5} : CommonArr.DelIntRange(R, 2, 4)
        Assert.Equal(New Integer() {0, 1, 5}, R)
        Dim Rs() As String = {"a", "b", "c", "d"} : CommonArr.DelStrRange(Rs, 0, 1)
        Assert.Equal(New String() {"c", "d"}, Rs)

        ' Without the third argument only the first 7, at index 0, is removed; with True every
        ' match goes, leaving {1}.
        Dim C() As Integer = {7, 1, 7, 7} : CommonArr.DelIntContent(C, 7)
        Assert.Equal(New Integer() {1, 7, 7}, C)
        CommonArr.DelIntContent(C, 7, True)
        Assert.Equal(New Integer() {1}, C)
        Dim Cl() As Long = {5, 6, 5} : CommonArr.DelLngContent(Cl, 5, True)
        Assert.Equal(New Long() {6}, Cl)
        Dim Cs() As String = {"x"} : CommonArr.DelStrContent(Cs, "y")
        Assert.Equal(New String() {"x"}, Cs)
        CommonArr.DelStrContent(Cs, "x")
        Assert.Null(Cs)
    End Sub

    <Fact>
    Public Sub FindsInListsAndText()
        ' The results are 0-based indexes, and -1 when the value is absent or the list is Nothing;
        ' HaveBool, HaveStr and the text finders return Long.
        Assert.Equal(1L, CommonArr.HaveBool({True, False}, False))
        Assert.Equal(-1L, CommonArr.HaveBool(Nothing, False))
        Assert.Equal(2, CommonArr.HaveInt({4, 5, 6}, 6))
        Assert.Equal(-1, CommonArr.HaveLng({4L, 5L}, 6L))
        Assert.Equal(1L, CommonArr.HaveStr({"a", "b"}, "b"))
        ' HaveStrWild matches each item against one pattern. HaveStrWildList does the reverse: it
        ' matches one name against a list of patterns and gives the index of the pattern that
        ' fits.
        Assert.Equal(1L, CommonArr.HaveStrWild({"x.txt", "y.vb"}, "*.vb"))
        Assert.Equal(0L, CommonArr.HaveStrWildList({"*.vb", "*.txt"}, "a.vb"))
        ' The fourth argument is the field to start from: searching "a,b,a" for "a" from field 1
        ' skips field 0 and finds field 2.
        Assert.Equal(2L, CommonArr.HaveText("a,b,a", "a", ",", 1))
        Assert.Equal(-1L, CommonArr.HaveText("a,b", "c"))
        Assert.Equal(1L, CommonArr.HaveTextWild("a;bc", "b*", ";"))
    End Sub

    <Fact>
    Public Sub EvaluatesMembershipLogic()
        ' Each name in the expression counts as true when it is in the list: with {a, c} the
        ' expression is (T|F)&T, true; with {b}, c is false, so the whole is false.
        Assert.True(CommonArr.HaveStrLogic({"a", "c"}, "(a|b)&c"))
        Assert.False(CommonArr.HaveStrLogic({"b"}, "(a|b)&c"))
        Assert.False(CommonArr.HaveStrLogic(Nothing, "a"))
        ' "&" binds tighter than "|", so x|(y&z&w) is true from x alone.
        Assert.True(CommonArr.HaveStrLogic({"x"}, "x|y&z&w"))
    End Sub

End Class
