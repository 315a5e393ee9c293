''' <summary>
''' Checks CommonStr's trimming, comment and quote stripping, bracket handling, multi-string erase
''' and replace, cutting and inserting, work between markers, printing split into lines, character
''' kinds and number parsing. Bracket functions default to full-width brackets and take a 0-based
''' pair index; the Rev forms count pairs from the end. The marker functions take Ofst ByRef, so one
''' variable carries each call on from where the previous one stopped.
''' </summary>
Public Class CommonStrTests

    <Fact>
    Public Sub TrimsSpacesAndTabs()
        ' Runs of spaces and tabs go from both ends, and the inner space stays.
        Assert.Equal("a b", CommonStr.Get_Trim(" " & vbTab & vbTab & "a b" & vbTab & " "))
    End Sub

    <Fact>
    Public Sub StripsComments()
        ' Both comment kinds are removed together with their markers, while the spaces around them
        ' stay, giving "a  c ".
        Assert.Equal("a  c ", CommonStr.StrExcludeComment("a /* b */ c // d"))
        Assert.Equal("a /* b", CommonStr.StrExcludeComment("a /* b"))
        Dim Remain As Long
        Assert.Equal("a ", CommonStr.StrExcludeComment("a /* b", True, True, Remain))
        Assert.Equal(-1L, Remain)
        Remain = 0
        CommonStr.StrExcludeComment("x */ y /* z", True, , Remain)
        Assert.Equal(0L, Remain)
    End Sub

    <Fact>
    Public Sub StripsOuterDoubleQuotes()
        ' Only a pair of outer quotes is removed, and a doubled quote inside becomes one; text
        ' with no opening quote is left as it is.
        Assert.Equal("a""b", CommonStr.StrExcludeDblQuart("""a""""b"""))
        Assert.Equal("ab""", CommonStr.StrExcludeDblQuart("ab"""))
        Assert.Equal("", CommonStr.StrExcludeDblQuart(""))
    End Sub

    <Fact>
    Public Sub RemovesBracketedParts()
        ' The default markers are the full-width （ and ）; the fourth argument picks the one
        ' 0-based pair to remove, and without it every pair goes.
        Assert.Equal("a（b）ce", CommonStr.StrExcludeEnclose("a（b）c（d）e", , , 1))
        Assert.Equal("ace", CommonStr.StrExcludeEnclose("a（b）c（d）e"))
        ' An opening marker with no closing one removes the rest of the text; markers may also be
        ' several characters long.
        Assert.Equal("a", CommonStr.StrExcludeEnclose("a[b", "[", "]"))
        Assert.Equal("a<!--x-->bc", CommonStr.StrExcludeEnclose("a<!--x-->b<!--y-->c", "<!--", "-->", 1))
        Assert.Equal("abd", CommonStr.StrExcludeEncloseX("ab(c)d", "(", ")", -1, 3))
        Assert.Equal("a(b)ce", CommonStr.StrExcludeEncloseX("a(b)c(d)e", "(", ")", 1, 1, "(", ")"))
        Assert.Equal("ace", CommonStr.StrExcludeEncloseX("a（b）c（d）e"))
        ' Rev counts pairs from the end, so index 1 is the first pair, "(b)".
        Assert.Equal("ac(d)e", CommonStr.StrExcludeEncloseRev("a(b)c(d)e", "(", ")", 1))
        Assert.Equal("ace", CommonStr.StrExcludeEncloseRev("a（b）c（d）e"))
    End Sub

    <Fact>
    Public Sub GetsBracketedContent()
        ' The result is the text inside the chosen 0-based pair, and "" when that pair is unclosed
        ' or empty.
        Assert.Equal("d", CommonStr.Get_StrEnclose("a（b）c（d）e", , , 1))
        Assert.Equal("", CommonStr.Get_StrEnclose("a（b", , , 0))
        ' With inner markers given, the nested "(c)" stays whole within the content of the [ ]
        ' pair.
        Assert.Equal("b(c)", CommonStr.Get_StrEncloseX("a[b(c)]d", "[", "]", 0, 1, "(", ")"))
        Assert.Equal("d", CommonStr.Get_StrEncloseX("a（b）c（d）e", , , 1))
        Assert.Equal("", CommonStr.Get_StrEncloseX("a（）", , , 0))
        Assert.Equal("d", CommonStr.Get_StrEncloseRev("a（b）c（d）e"))
        Assert.Equal("b", CommonStr.Get_StrEncloseRev("a（b）c（d）e", , , 1))
    End Sub

    ' Forward, backward, quotes, and no partner (0).
    <Fact>
    Public Sub FindsMatchingBracket()
        ' From the "(" at position 2 the search runs forward past the inner pair to 8; from the
        ' ")" at 8 it runs back to 2.
        Assert.Equal(8L, CommonStr.Find_PairParenthesis("a(b(c)d)e", 2))
        Assert.Equal(2L, CommonStr.Find_PairParenthesis("a(b(c)d)e", 8))
        Assert.Equal(1L, CommonStr.Find_PairParenthesis("((a))", 5))
        ' Corner brackets pair the same way, and a double quote pairs with the next one; the
        ' result is 0 when the bracket is unclosed or the position holds no bracket.
        Assert.Equal(3L, CommonStr.Find_PairParenthesis("「a」「b」", 1))
        Assert.Equal(5L, CommonStr.Find_PairParenthesis("a""bc""", 2))
        Assert.Equal(0L, CommonStr.Find_PairParenthesis("a(b", 2))
        Assert.Equal(0L, CommonStr.Find_PairParenthesis("abc", 2))
    End Sub

    <Fact>
    Public Sub ErasesAndReplacesSeveralStrings()
        ' Each listed string is erased in turn: "b" leaves "ac", and then "ac" leaves "".
        Assert.Equal("", CommonStr.StrErase("abc", "b,ac"))
        ' The replacements run in order, so "a" becomes "b" and then every "b" becomes "c"; the
        ' fourth argument sets the list delimiter.
        Assert.Equal("c c", CommonStr.Replaces("a b", "a,b", "b,c"))
        Assert.Equal("x-y", CommonStr.Replaces("x+y", "+", "-", ";"))
        ' Banish removes every character of its second argument, while Banishies removes each
        ' delimited string.
        Assert.Equal("bd", CommonStr.Banish("abcd", "ca"))
        Assert.Equal("d", CommonStr.Banishies("abcd", "ab;c", ";"))
    End Sub

    <Fact>
    Public Sub CutsAndInserts()
        ' Characters 2 through 4 (1-based, inclusive) are removed; without an end position,
        ' everything from 2 onward goes.
        Assert.Equal("aef", CommonStr.StrCut("abcdef", 2, 4))
        Assert.Equal("a", CommonStr.StrCut("abcdef", 2))
        ' -1 counts from the end, placing X before the last character; with no position X goes in
        ' front, and 4, one past "abc", appends.
        Assert.Equal("abXc", CommonStr.StrIns("abc", "X", -1))
        Assert.Equal("Xabc", CommonStr.StrIns("abc", "X"))
        Assert.Equal("abcX", CommonStr.StrIns("abc", "X", 4))
    End Sub

    ' The offset moves past what was taken.
    <Fact>
    Public Sub WorksBetweenMarkers()
        Dim Ofst As Integer = 1
        ' "bc" ends at position 5, so Ofst becomes 6, just past "]"; the third call finds no
        ' further pair and gives "".
        Assert.Equal("bc", CommonStr.MidToken(Ofst, "a[bc]d[ef]", "[", "]"))
        Assert.Equal(6, Ofst)
        Assert.Equal("ef", CommonStr.MidToken(Ofst, "a[bc]d[ef]", "[", "]"))
        Assert.Equal("", CommonStr.MidToken(Ofst, "a[bc]d[ef]", "[", "]"))
        Ofst = 1
        ' CutToken removes the content, or with True the markers as well; Ofst then rests where
        ' the cut was made, at 3 or at 2.
        Assert.Equal("a[]d", CommonStr.CutToken(Ofst, "a[bc]d", "[", "]"))
        Assert.Equal(3, Ofst)
        Ofst = 1
        Assert.Equal("ad", CommonStr.CutToken(Ofst, "a[bc]d", "[", "]", True))
        Assert.Equal(2, Ofst)
        Ofst = 1
        ' MidTokenReplace puts X in place of the content, keeping the markers unless the last
        ' argument is True.
        Assert.Equal("a[X]d", CommonStr.MidTokenReplace(Ofst, "a[bc]d", "X", "[", "]"))
        Ofst = 1
        Assert.Equal("aXd", CommonStr.MidTokenReplace(Ofst, "a[bc]d", "X", "[", "]", True))
        ' With no end marker the rest is taken; an end marker right at the start gives "".
        Ofst = 1
        Assert.Equal("value", CommonStr.MidToken(Ofst, "name: value", "name: "))
        Ofst = 3
        Assert.Equal("cdef", CommonStr.MidToken(Ofst, "abcdef"))
        Ofst = 1
        Assert.Equal("key=new", CommonStr.MidTokenReplace(Ofst, "key=old", "new", "="))
        Ofst = 1
        Assert.Equal("", CommonStr.MidToken(Ofst, "a[]b[c]", "[", "]"))
        Ofst = 1
        ' On an empty pair CutToken returns the text unchanged, and MidTokenReplace fills that
        ' pair with X.
        Assert.Equal("a[]b[c]", CommonStr.CutToken(Ofst, "a[]b[c]", "[", "]"))
        Ofst = 1
        Assert.Equal("a[X]b[c]", CommonStr.MidTokenReplace(Ofst, "a[]b[c]", "X", "[", "]"))
    End Sub

    ' Lines of LimitTurn characters; kinsoku characters are pulled onto the line before.
    ' File numbers belong to the assembly that opens them, and the program offers no close for
    ' this one, so the line counts are what the test reads.
    <Fact>
    Public Sub PrintsSplitText()
        Dim FileName As String = IO.Path.GetTempFileName()
        Dim N As Integer = CommonFile.File_OpenWrite(FileName, CommonFile.ENUM_FILE_TYPE.FILE_TYPE_TEXT)
        ' The return is the count of lines written: "abcdefg" at 3 per line prints abc, def and g.
        Assert.Equal(3L, CommonStr.PrintSplit(N, "abcdefg", "> ", 3, False))
        ' Here "あい。うえ" at 2 per line makes 3 lines; with the fifth and sixth arguments True, "。"
        ' joins "あい" and 2 lines result; empty text still counts as one line.
        Assert.Equal(3L, CommonStr.PrintSplit(N, "あい。うえ", "", 2))
        Assert.Equal(2L, CommonStr.PrintSplit(N, "あい。うえ", "", 2, True, True))
        Assert.Equal(1L, CommonStr.PrintSplit(N, ""))
    End Sub

    <Fact>
    Public Sub TellsCharacterKinds()
        ' Full-width "１" counts as NUMBER, "×" as HALF_OTHER and the kanji as OTHER.
        Assert.Equal(CommonStr.EnumMojiType.HIRAGANA, CommonStr.Check_MojiType("あ"))
        Assert.Equal(CommonStr.EnumMojiType.KATAKANA, CommonStr.Check_MojiType("ア"))
        Assert.Equal(CommonStr.EnumMojiType.MARK, CommonStr.Check_MojiType("・"))
        Assert.Equal(CommonStr.EnumMojiType.NUMBER, CommonStr.Check_MojiType("１"))
        Assert.Equal(CommonStr.EnumMojiType.HALF_ALPHABET_SMALL, CommonStr.Check_MojiType("q"))
        Assert.Equal(CommonStr.EnumMojiType.HALF_OTHER, CommonStr.Check_MojiType("!"))
        Assert.Equal(CommonStr.EnumMojiType.OTHER, CommonStr.Check_MojiType("漢"))
        Assert.Equal(CommonStr.EnumMojiType.HALF_KATAKANA, CommonStr.Check_MojiType("ﾝ"))
        Assert.Equal(CommonStr.EnumMojiType.HALF_OTHER, CommonStr.Check_MojiType("×"))
        ' Only characters of the given kind are kept; with True each other character becomes one
        ' space, so "a1あ2" gives " 1 2".
        Assert.Equal("ﾃｽﾄ", CommonStr.ExtractChrType("ﾃｽﾄ123", CommonStr.EnumMojiType.HALF_KATAKANA))
        Assert.Equal("12", CommonStr.ExtractChrType("a1あ2", CommonStr.EnumMojiType.HALF_NUMBER))
        Assert.Equal(" 1 2", CommonStr.ExtractChrType("a1あ2", CommonStr.EnumMojiType.HALF_NUMBER, True))
    End Sub

    <Fact>
    Public Sub ConvertsTextToInteger()
        ' Text that is not a number gives 0, and "2.5" gives 2.
        Assert.Equal(42, CommonStr.CorrectNumeric("42"))
        Assert.Equal(0, CommonStr.CorrectNumeric("x"))
        Assert.Equal(2, CommonStr.CorrectNumeric("2.5"))
    End Sub

End Class
