Public Class CommonTests

    <Fact>
    Public Sub GetTokenFlagsAndLumps()
        ' Delimiters as tokens, no empty tokens.
        Assert.Equal({"(", "a", "|", "b", ")", "&", "c"}, Common.Get_Token("(a|b)&c", "()&|", True, False, True, False, "(", ")", 1))
        Assert.Equal({"a", "<", "=", "b"}, Common.Get_Token("a<=b", "<>=", True, False, True, False, "(", ")", 1))
        ' Empty tokens stay, delimiters kept.
        Assert.Equal({"", "(", "b", ")", ""}, Common.Get_Token("(b)", "()", True, False, False, False, "(", ")", 1))
        ' Delimiters only separate; a lump stays whole; empty fields stay; the text before Start begins the first token.
        Assert.Equal({"a", """b,c""", "", "d"}, Common.Get_Token("a,""b,c"",,d", ",", False, False, False, False, """", """", 1))
        Assert.Equal({"a,b", "c"}, Common.Get_Token("a,b,c", ",", False, False, False, False, """", """", 3))
        Assert.Equal({"a", "c"}, Common.Get_Token(",a,,c,", ",", False, False, True, False, """", """", 1))
    End Sub

    <Fact>
    Public Sub InStringReportsLeftmostAndItsIndex()
        Dim Index As Integer = -1
        Assert.Equal(3, Common.InString(1, "ab)c(", "(,)", 0, Index))
        Assert.Equal(1, Index)
        Assert.Equal(5, Common.InString(4, "ab)c(", "(,)", 0, Index))
        Assert.Equal(0, Index)
        Index = 7
        Assert.Equal(0, Common.InString(1, "abc", "x,y", 0, Index))
        Assert.Equal(7, Index)
    End Sub

End Class
