''' <summary>
''' Checks CommonMath's truth-expression evaluator, the relational Judge, the arithmetic Culc, the
''' index-of-largest and index-of-smallest finders, and the clamp. Compare works on T and F joined
''' by "&amp;", "|", "!" and brackets; a failed syntax check makes it give False. Judge takes
''' comparisons joined by "&amp;" and "|", and Judges pairs each expression with a number for %n.
''' The finders return an index, and their optional arguments set a threshold and a range.
''' </summary>
Public Class CommonMathTests

    <Fact>
    Public Sub EvaluatesLogicExpressions()
        Assert.True(CommonMath.Compare("(T|F)&!F"))
        Assert.False(CommonMath.Compare("T&(F|F)"))
        ' Compare_NoErrorCheck skips the syntax check; an empty expression gives False.
        Assert.True(CommonMath.Compare_NoErrorCheck("T|T&F"))
        Assert.False(CommonMath.Compare_NoErrorCheck(""))
        ' An expression that passes the check but never reduces gives False.
        Assert.False(CommonMath.Compare("T(F)"))
        ' "&" binds tighter than "|".
        Assert.True(CommonMath.Compare("F&F&F|T"))
        Assert.True(CommonMath.Compare("T|F&(F)"))
        ' A rejected expression gives False after its message.
        AcceptNextDialog()
        Assert.False(CommonMath.Compare("(T|F"))
    End Sub

    <Fact>
    Public Sub ErrorCheckRejectsBadExpressions()
        Assert.True(CommonMath.CompareErrorCheck("(T&F)|T", False))
        ' Rejected, in turn: an unclosed bracket, two values with no operator between them, an
        ' operator missing its right operand, and one missing its left.
        Assert.False(CommonMath.CompareErrorCheck("(T&F", False))
        Assert.False(CommonMath.CompareErrorCheck("TF|T", False))
        Assert.False(CommonMath.CompareErrorCheck("T&", False))
        Assert.False(CommonMath.CompareErrorCheck("|F", False))
    End Sub

    <Fact>
    Public Sub JudgesRelationalExpressions()
        Assert.True(CommonMath.Judge("1<2&3>2"))
        Assert.True(CommonMath.Judge("10<=10"))
        Assert.False(CommonMath.Judge("9>=10|(2<>2)"))
        ' Text operands that are not numbers are compared as strings, so "abc" sorts before "abd".
        Assert.True(CommonMath.Judge("abc<abd"))
        Assert.True(CommonMath.Judge("1<2|3>4&5>6&7>8"))
        ' Each expression is paired with the number in the same place as %n: here 2>1 and 2=2 hold
        ' and the empty one is passed over, giving True; in the next call 1>1 fails, giving False.
        Assert.True(CommonMath.Judges({"%n>1", "", "%n=2"}, {2, 0, 2}))
        Assert.False(CommonMath.Judges({"%n>1"}, {1}))
    End Sub

    ' "9" and "10" quoted are compared as text.
    <Fact>
    Public Sub JudgeComparesQuotedNumbersAsText()
        Assert.False(CommonMath.Judge("9>10"))
        ' As text, the first characters decide, and "9" sorts after "1".
        Assert.True(CommonMath.Judge("""9"">""10""", True))
    End Sub

    ' Precedence and brackets.
    <Fact>
    Public Sub CalculatesWithPrecedence()
        Assert.Equal(14.0, CommonMath.Culc("2+3*4"))
        Assert.Equal(9.0, CommonMath.Culc("(1+2)*3"))
        Assert.Equal(2.5, CommonMath.Culc("10/4"))
        Assert.Equal(26.0, CommonMath.Culc("2*3+4*5"))
        ' 2^3 is 8, times 2 is 16, and adding 1 and 2 gives 19, so "^" binds tighter than "*".
        Assert.Equal(19.0, CommonMath.Culc("1+2^3*2+2"))
        Assert.Equal(-5.0, CommonMath.Culc("-5"))
        Assert.Equal(21.0, CommonMath.Culc("((1+2)*(3+4))"))
    End Sub

    ' Ties keep the first index; the thresholds come back ByRef.
    <Fact>
    Public Sub FindsMaxAndMinIndex()
        Assert.Equal(1, CommonMath.Get_MaxInt({1, 9, 9}))
        Dim M As Integer = 100
        ' M starts as the value to beat; nothing exceeds 100, so index 0 comes back and M is left
        ' at 100.
        Assert.Equal(0, CommonMath.Get_MaxInt({1, 9}, M))
        Assert.Equal(100, M)
        Assert.Equal(2, CommonMath.Get_MaxLng({5L, 1L, 7L, 7L}))
        ' The third argument is the start index: from index 2, the smallest of 7 and 0 is at index
        ' 3.
        Assert.Equal(3, CommonMath.Get_MinLng({5L, 1L, 7L, 0L}, , 2))
        Dim S As Single
        ' S receives the smallest value, 1.0, found first at index 1.
        Assert.Equal(1, CommonMath.Get_MinSng({2.0F, 1.0F, 1.0F}, S))
        Assert.Equal(1.0F, S)
        ' The third and fourth arguments bound the range: over indexes 1 to 2, 1.5 at index 2 is
        ' the smallest, and the 0.0 at index 3 lies outside.
        Assert.Equal(2, CommonMath.Get_MinDbl({2.0, 3.0, 1.5, 0.0}, , 1, 2))
        Assert.Equal(0, CommonMath.Get_MaxSng({3.0F, 1.0F, 3.0F}))
        Assert.Equal(1, CommonMath.Get_MaxDbl({3.0, 4.0}))
    End Sub

    <Fact>
    Public Sub ClampsIntoRange()
        Assert.Equal(10, CommonMath.Get_InScopeInt(5, 10, 20))
        Assert.Equal(20, CommonMath.Get_InScopeInt(25, 10, 20))
        Assert.Equal(15, CommonMath.Get_InScopeInt(15, 10, 20))
        ' With no bounds given, Int32.MinValue comes back as -2147483647, one above it.
        Assert.Equal(-2147483647, CommonMath.Get_InScopeInt(Int32.MinValue))
    End Sub

End Class
