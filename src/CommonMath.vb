''' <summary>
''' Evaluates small expressions held as text and finds extremes in arrays. Boolean strings built
''' from T, F, !, &amp;, | and brackets are checked by CompareErrorCheck and then reduced by
''' repeated text substitution in Compare_NoErrorCheck. Judge first turns relational comparisons
''' such as "3&lt;5" into T or F letters and hands the joined letters to Compare, and Judges runs
''' Judge over a set of templates. Culc evaluates arithmetic by having Culc_Sub bracket the
''' higher-precedence operators, then folding tokens left to right and recursing into each bracket.
''' The remaining functions return the index of an array's minimum or maximum, or clamp an integer
''' into a range.
''' </summary>
Friend Module CommonMath

#Region " 定数 "
    Public Const MIN_SHORT As Short = -32768
    Public Const MAX_SHORT As Short = 32767
    ''' <summary>
    ''' MIN_INTEGER is one above Int32.MinValue, so when Get_InScopeInt uses its default lower bound
    ''' it raises -2147483648 to -2147483647.
    ''' </summary>
    Public Const MIN_INTEGER As Int32 = -2147483647
    Public Const MAX_INTEGER As Int32 = 2147483647
    Public Const MIN_LONG As Int64 = -9223372036854775807
    Public Const MAX_LONG As Int64 = 9223372036854775807
    Public Const MIN_DATE As DateTime = #1/1/0100#
    Public Const MAX_DATE As DateTime = #12/31/9999 11:59:59 PM#
    Public Const DEFAULT_DATE As DateTime = #1/1/0001 12:00:00 AM#
#End Region

#Region " 計算、判定 "
    'OK
    ''' <summary>
    ''' T,F,!T,!F,&,|,(,)のみから成る、表現式を計算します。
    ''' </summary>
    Public Function Compare(ByVal Alg As String) As Boolean
        ' With CompareErrorCheck's default display flag, a rejected expression shows a message box
        ' before False is returned, so False can mean either a false result or a rejected input.
        If CompareErrorCheck(Alg) = False Then Return False
        Return Compare_NoErrorCheck(Alg)
    End Function

    'OK
    ''' <summary>
    ''' T,F,!T,!F,&,|,(,)のみから成る、表現式を計算します。
    ''' </summary>
    Public Function Compare_NoErrorCheck(ByVal Alg As String) As Boolean
        ' Each pass rewrites negations first, then the "&" rules, then the "|" rules, then
        ' brackets holding one letter. So "&" is reduced before "|" within a pass: "T|T&F"
        ' becomes "T|F" and then "T" in the same pass. A pass that changes nothing ends the
        ' loop, so an expression that cannot be reduced, such as "T(F)", gives False.
        While 1 < Len(Alg)
            Dim Before As String = Alg
            Alg = Replace(Alg, "!T", "F")
            Alg = Replace(Alg, "!F", "T")

            Alg = Replace(Alg, "T&T", "T")
            Alg = Replace(Alg, "T&F", "F")
            Alg = Replace(Alg, "F&T", "F")
            Alg = Replace(Alg, "F&F", "F")

            Alg = Replace(Alg, "T&T", "T")
            ' A "|" rule applies only where neither side touches an "&".
            Alg = Regex.Replace(Alg, "(?<!&)(T\|[TF]|F\|T)(?!&)", "T")
            Alg = Regex.Replace(Alg, "(?<!&)F\|F(?!&)", "F")

            Alg = Replace(Alg, "(T)", "T")
            Alg = Replace(Alg, "(F)", "F")
            If Alg = Before Then Exit While
        End While
        ' Any final string other than exactly "T" falls through to the Boolean default False. This
        ' includes an empty input, which skips the loop.
        If Alg = "T" Then Return True
    End Function

    'Serious Cal.らしい
    ''' <summary>
    ''' 関係演算子を含む式を判定します。
    ''' </summary>
    ''' <param name="Txt">表現式です。</param>
    ''' <param name="FlgDec">#####ちょっとわからん</param>
    Public Function Judge(ByVal Txt As String, Optional ByVal FlgDec As Boolean = False) As Boolean
        Dim IndexTkn As Int32
        Dim FlgQ() As Boolean
        Dim NewTkn() As String = {}
        '演算子の種類と順番を保存

        Dim Tkn() As String = Common.Get_Token(Txt, "<>=&|()", True, False, True, False, "(", ")", 1)
        ReDim FlgQ(UBound(Tkn))
        ' With FlgDec, a token wrapped in double quotes loses its quotes and is flagged in FlgQ.
        ' Such a token is later compared as text even if it looks numeric, so "5" in quotes and
        ' 5.0 are not compared as numbers.
        If FlgDec Then
            For IndexTkn = 0 To UBound(Tkn)
                If Left(Tkn(IndexTkn), 1) = Chr(34) And Right(Tkn(IndexTkn), 1) = Chr(34) Then Tkn(IndexTkn) = Mid(Tkn(IndexTkn), 2, Len(Tkn(IndexTkn)) - 2) : FlgQ(IndexTkn) = True
            Next
        End If

        ' A left operand emits nothing. Only the right operand of a relation emits a letter, found
        ' by looking back over the operator tokens to the left operand.
        For IndexTkn = 0 To UBound(Tkn)
            Select Case Tkn(IndexTkn)
                Case "&", "|", "(", ")", "=", "<", ">", "<=", ">=", "<>", "T", "F", "!T", "!F"
                    ' Only tokens that pass the InString check against the list "&,|,(,),T,F" are
                    ' copied to NewTkn. Relational operators are not copied, because the letter
                    ' emitted at the right operand stands in for the whole comparison.
                    If InString(1, Tkn(IndexTkn), "&,|,(,),T,F", 0, -1) Then AddStr(NewTkn, Tkn(IndexTkn))
                    Continue For

                Case Else
                    ' Example: tokens "3","<","=","5" give s3 = "<=" at the "5", so 3 <= 5 appends
                    ' "T". If no two-character relation matches, control falls to the
                    ' single-operator test below.
                    If 2 <= IndexTkn Then
                        If 3 <= IndexTkn Then
                            Dim s3 As String = Tkn(IndexTkn - 2) & Tkn(IndexTkn - 1)
                            ' Both sides must be numeric and unquoted to be compared as numbers.
                            ' They are converted to Single, so values that differ only beyond
                            ' Single precision compare equal. Otherwise the strings themselves are
                            ' compared.
                            If IsNumeric(Tkn(IndexTkn - 3)) And IsNumeric(Tkn(IndexTkn)) And FlgQ(IndexTkn - 3) = False And FlgQ(IndexTkn) = False Then
                                Select Case s3
                                    Case "<="
                                        AddStr(NewTkn, IIf(CType(Tkn(IndexTkn - 3), Single) <= CType(Tkn(IndexTkn), Single), "T", "F"))
                                        Continue For
                                    Case ">="
                                        AddStr(NewTkn, IIf(CType(Tkn(IndexTkn - 3), Single) >= CType(Tkn(IndexTkn), Single), "T", "F"))
                                        Continue For
                                    Case "<>"
                                        AddStr(NewTkn, IIf(CType(Tkn(IndexTkn - 3), Single) <> CType(Tkn(IndexTkn), Single), "T", "F"))
                                        Continue For
                                End Select
                            Else
                                Select Case s3
                                    Case "<="
                                        AddStr(NewTkn, IIf(Tkn(IndexTkn - 3) <= Tkn(IndexTkn), "T", "F"))
                                        Continue For
                                    Case ">="
                                        AddStr(NewTkn, IIf(Tkn(IndexTkn - 3) >= Tkn(IndexTkn), "T", "F"))
                                        Continue For
                                    Case "<>"
                                        AddStr(NewTkn, IIf(Tkn(IndexTkn - 3) <> Tkn(IndexTkn), "T", "F"))
                                        Continue For
                                End Select
                            End If
                        End If
                        ' Here Tkn(IndexTkn - 1) is the operator and Tkn(IndexTkn - 2) the left
                        ' operand. After a "(" or a logic token none of the cases match, so a left
                        ' operand at that position adds nothing.
                        If IsNumeric(Tkn(IndexTkn - 2)) And IsNumeric(Tkn(IndexTkn)) And FlgQ(IndexTkn - 2) = False And FlgQ(IndexTkn) = False Then
                            Select Case Tkn(IndexTkn - 1)
                                Case "<"
                                    AddStr(NewTkn, IIf(CType(Tkn(IndexTkn - 2), Single) < CType(Tkn(IndexTkn), Single), "T", "F"))
                                Case ">"
                                    AddStr(NewTkn, IIf(CType(Tkn(IndexTkn - 2), Single) > CType(Tkn(IndexTkn), Single), "T", "F"))
                                Case "="
                                    AddStr(NewTkn, IIf(CType(Tkn(IndexTkn - 2), Single) = CType(Tkn(IndexTkn), Single), "T", "F"))
                            End Select
                        Else
                            Select Case Tkn(IndexTkn - 1)
                                Case "<"
                                    AddStr(NewTkn, IIf(Tkn(IndexTkn - 2) < Tkn(IndexTkn), "T", "F"))
                                Case ">"
                                    AddStr(NewTkn, IIf(Tkn(IndexTkn - 2) > Tkn(IndexTkn), "T", "F"))
                                Case "="
                                    AddStr(NewTkn, IIf(Tkn(IndexTkn - 2) = Tkn(IndexTkn), "T", "F"))
                            End Select
                        End If
                    End If
            End Select
        Next

        ' The letters and logic tokens are joined, for example "T&(F|T)", and go through Compare,
        ' which applies the error check.
        Return Compare(Join(NewTkn, ""))
    End Function

    Public Function CompareErrorCheck(ByVal Alg As String, Optional ByVal FlgDsp As Boolean = True) As Boolean
        Dim IndexAlg As Int32

        '括弧のチェック
        Dim i As Int32 = 0
        Dim j As Int32 = Len(Alg) - 1
        ' i is the loop's start value and is then reused as the bracket balance. VB evaluates For
        ' bounds once, so changing i inside the loop does not alter the iteration. Only the totals
        ' of "(" and ")" are compared, not their order.
        For IndexAlg = i To j
            If Mid(Alg, IndexAlg + 1, 1) = "(" Then i += 1
            If Mid(Alg, IndexAlg + 1, 1) = ")" Then i -= 1
        Next
        If i <> 0 Then
            If FlgDsp Then MsgBox("左右の括弧数が合っていないので計算不能です。" & vbCrLf & Alg, vbCritical, "Math/Compare()")
            Return False
        End If

        '論理演算子が連続していないかのチェック
        If InStr(1, Alg, "FF") <> 0 Or InStr(1, Alg, "FT") <> 0 Or InStr(1, Alg, "TF") <> 0 Or InStr(1, Alg, "TT") <> 0 Then
            If FlgDsp Then MsgBox("論理演算子が連続しているので計算不能です。" & vbCrLf & Alg, vbCritical, "Math/Compare()")
            Return False
        End If

        '式の終わりに論理演算子がないかのチェック
        If Left(Alg, 1) = "&" Or Right(Alg, 1) = "&" Or Left(Alg, 1) = "|" Or Right(Alg, 1) = "|" Then
            If FlgDsp Then MsgBox("式の両端に論理演算子があるので計算不能です。" & vbCrLf & Alg, vbCritical, "Math/Compare()")
            Return False
        End If
        Return True
    End Function


    Public Function Judges(ByVal Expr() As String, ByVal List() As Single, Optional ByVal FlgDec As Boolean = False) As Boolean
        For Index As Int32 = 0 To UBound(Expr)
            If Expr(Index) <> "" Then
                ' Each non-empty template gets its "%n" replaced by the value at the same index in
                ' List, so List needs at least as many entries as Expr. Example: "%n>3" with 5
                ' becomes "5>3", which gives True. The first false template ends the loop, and
                ' empty entries are skipped.
                If Not Judge(Replace(Expr(Index), "%n", List(Index).ToString.Trim), FlgDec) Then Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region " 計算 "


    'Serious Cal.らしい
    ''' <summary>
    ''' 計算式を計算します。
    ''' </summary>
    ''' <param name="Txt">計算式です。</param>
    ''' <param name="FlgRef">括弧下で計算をしている時にTrue</param>
    Public Function Culc(ByVal Txt As String, Optional ByVal FlgRef As Boolean = False) As Double
        Dim Res As Double
        Dim Result As Double
        Dim Cal() As String
        Dim Index, IndexCal As Integer
        Cal = Common.Get_Token(Txt, "+-*/^()", True, False, True, False, "(", ")", 1)

        ' The bracketing passes run only at the top level. They cover the whole token list,
        ' including the contents of every bracket, so the recursive calls made with FlgRef True
        ' must not wrap again.
        If FlgRef = False Then
            '部分最適化( ^ )
            ' Culc_Sub adds tokens, so each pass reads the list's current length.
            Index = 0
            Do While Index < UBound(Cal)
                If Cal(Index) = "^" Then
                    Culc_Sub(Cal, Index)
                    ' Culc_Sub inserts "(" before the operator, which moves the operator one
                    ' place right. This skip keeps the loop from wrapping it again.
                    Index += 1
                End If
                Index += 1
            Loop

            '部分最適化( * , / )
            Index = 0
            Do While Index < UBound(Cal)
                If Cal(Index) = "*" Or Cal(Index) = "/" Then
                    Culc_Sub(Cal, Index)
                    Index += 1
                End If
                Index += 1
            Loop
        End If

        ' "End" is a sentinel that closes the bracket scan below if a "(" has no matching ")". It
        ' is not numeric, so the folding loop otherwise passes over it.
        AddStr(Cal, "End")
        ' Folding a bracket shortens the list, so each pass reads its current length.
        Index = 0
        ' Folding is strictly left to right. Each number applies the operator before it to Result,
        ' so precedence comes only from the inserted brackets. Example: "2+3*4" becomes 2 + ( 3 *
        ' 4 ); the bracket folds to 12, then 2 + 12 gives 14.
        Do While Index <= UBound(Cal)
            If IsNumeric(Cal(Index)) Then
                If Index <> 0 Then
                    Select Case Cal(Index - 1)
                        Case "+"
                            Result += CType(Cal(Index), Double)
                        Case "-"
                            Result -= CType(Cal(Index), Double)
                        Case "*"
                            Result *= CType(Cal(Index), Double)
                        Case "/"
                            Result /= CType(Cal(Index), Double)
                        Case "^"
                            Result ^= CType(Cal(Index), Double)
                    End Select
                Else
                    Result = CType(Cal(Index), Double)
                End If
            ElseIf Cal(Index) = "(" Then
                IndexCal = Index
                Dim QuotLev As Int64 = 0
                ' QuotLev counts nesting from the "(" at Index to find its partner. When the
                ' sentinel closes an unclosed bracket, the sentinel is removed together with the
                ' span.
                Do
                    If Cal(IndexCal) = "(" Then QuotLev += 1
                    If Cal(IndexCal) = ")" Or Cal(IndexCal) = "End" Then
                        QuotLev -= 1
                        If QuotLev = 0 Then
                            '__________○再帰処理○__________
                            Res = Culc(Join(ClipStr(Cal, Index + 1, IndexCal - 1), ""), True)
                            ' The whole span, brackets included, is replaced by the single number
                            ' computed for its contents.
                            DelStrRange(Cal, Index, IndexCal)
                            InsStr(Cal, Trim(Res.ToString), Index)
                            Exit Do
                        End If
                    End If
                    IndexCal += 1
                Loop
                ' Stepping back by one means the following increment revisits Index, which now
                ' holds the inserted number, so its preceding operator is applied.
                Index -= 1
            End If
            Index += 1
        Loop
        Return Result

    End Function
    ''' <summary>
    ''' Wraps the nearest complete operand on each side of the operator at Center in brackets. The
    ''' ")" is inserted first, to the right, so every index at or before Center stays valid for the
    ''' backward scan. Token is ByRef because InsStr changes the array.
    ''' </summary>
    Private Sub Culc_Sub(ByRef Token As String(), ByVal Center As Integer)
        '一番近い要素を一個括る
        Dim QuotLev As Int32
        For I As Int32 = Center To UBound(Token)
            If Token(I) = "(" Then QuotLev += 1
            If Token(I) = ")" Then QuotLev -= 1
            ' Going right, a "(" raises the level and its ")" lowers it back to 0, so a bracketed
            ' operand is taken whole.
            If (IsNumeric(Token(I)) Or Token(I) = ")") And QuotLev = 0 Then
                InsStr(Token, ")", I + 1)
                Exit For
            End If
        Next

        '一番近い要素を一個括る
        QuotLev = 0
        ' Going left, the same counting runs in reverse: a ")" drops the level to -1 and its "("
        ' restores 0. Example: for "2^3^2" the second "^" wraps the already-bracketed (2^3),
        ' giving ((2^3)^2).
        For I As Int32 = Center To 0 Step -1
            If Token(I) = "(" Then QuotLev += 1
            If Token(I) = ")" Then QuotLev -= 1
            If (IsNumeric(Token(I)) Or Token(I) = "(") And QuotLev = 0 Then
                InsStr(Token, "(", I)
                Exit For
            End If
        Next
    End Sub

#End Region

#Region " Max,MinInt "

    ''' <summary>
    ''' Max is the starting bound as well as the output. Only values strictly greater than it count,
    ''' so ties keep the earliest index. If nothing beats the bound, or the array is empty, 0 is
    ''' returned and Max is unchanged.
    ''' </summary>
    Public Function Get_MaxInt(ByVal List() As Int32, Optional ByRef Max As Int32 = System.Int32.MinValue) As Int32
        Dim Index, MaxIndex As Int32
        '最大値を探し、そのインデックスを返す
        For Index = 0 To UBound(List)
            If Max < List(Index) Then
                Max = List(Index)
                MaxIndex = Index
            End If
        Next
        Return MaxIndex
    End Function

    ''' <summary>
    ''' Final = -1 means up to the last element. If no element in Start..Final beats the incoming
    ''' Min, the result is 0 rather than Start.
    ''' </summary>
    Public Function Get_MinLng(ByVal List() As Int64, Optional ByRef Min As Int64 = System.Int64.MaxValue, Optional ByVal Start As Int32 = 0, Optional ByVal Final As Int32 = -1) As Int32
        Dim Index, MinIndex As Int32
        If Start < 0 Then Start = 0
        If Final = -1 Then Final = UBound(List)
        For Index = Start To Final
            If List(Index) < Min Then
                Min = List(Index)
                MinIndex = Index
            End If
        Next
        Return MinIndex
    End Function
    ''' <summary>
    ''' Works like Get_MinLng with the comparison reversed. The incoming Max is the bound to beat,
    ''' and 0 is returned when nothing exceeds it.
    ''' </summary>
    Public Function Get_MaxLng(ByVal List() As Int64, Optional ByRef Max As Int64 = System.Int64.MinValue, Optional ByVal Start As Int32 = 0, Optional ByVal Final As Int32 = -1) As Int32
        Dim Index, MaxIndex As Int32
        If Start < 0 Then Start = 0
        If Final = -1 Then Final = UBound(List)
        For Index = Start To Final
            If Max < List(Index) Then
                Max = List(Index)
                MaxIndex = Index
            End If
        Next
        Return MaxIndex
    End Function

    ''' <summary>
    ''' Unlike the Int32 and Int64 versions, this version and the three below seed the result from
    ''' List(Start). Any value passed in for the ByRef bound is therefore overwritten rather than
    ''' used as a threshold. An empty array makes List(Start) throw.
    ''' </summary>
    Public Function Get_MinSng(ByVal List() As Single, Optional ByRef Min As Single = System.Single.MaxValue, Optional ByVal Start As Int32 = 0, Optional ByVal Final As Int32 = -1) As Int32
        Dim Index, MinIndex As Int32
        If Start < 0 Then Start = 0
        If Final = -1 Then Final = UBound(List)
        '２つ以上ある場合、先頭を優先する
        'List()の時点で、容量が０の可能性も捨てきれない
        Min = List(Start)
        MinIndex = Start
        For Index = Start + 1 To Final
            If List(Index) < Min Then
                Min = List(Index)
                MinIndex = Index
            End If
        Next
        Return MinIndex
    End Function
    Public Function Get_MinDbl(ByVal List() As Double, Optional ByRef Min As Double = System.Double.MaxValue, Optional ByVal Start As Int32 = 0, Optional ByVal Final As Int32 = -1) As Int32
        Dim Index, MinIndex As Int32
        If Start < 0 Then Start = 0
        If Final = -1 Then Final = UBound(List)
        '２つ以上ある場合、先頭を優先する
        'List()の時点で、容量が０の可能性も捨てきれない
        Min = List(Start)
        MinIndex = Start
        For Index = Start + 1 To Final
            If List(Index) < Min Then
                Min = List(Index)
                MinIndex = Index
            End If
        Next
        Return MinIndex
    End Function

    Public Function Get_MaxSng(ByVal List() As Single, Optional ByRef Max As Single = System.Single.MinValue, Optional ByVal Start As Int32 = 0, Optional ByVal Final As Int32 = -1) As Int32
        Dim Index, MaxIndex As Int32
        If Start < 0 Then Start = 0
        If Final = -1 Then Final = UBound(List)
        '２つ以上ある場合、先頭を優先する
        'List()の時点で、容量が０の可能性も捨てきれない
        Max = List(Start)
        MaxIndex = Start
        For Index = Start + 1 To Final
            If Max < List(Index) Then
                Max = List(Index)
                MaxIndex = Index
            End If
        Next
        Return MaxIndex
    End Function
    Public Function Get_MaxDbl(ByVal List() As Double, Optional ByRef Max As Double = System.Double.MinValue, Optional ByVal Start As Int32 = 0, Optional ByVal Final As Int32 = -1) As Int32
        Dim Index, MaxIndex As Int32
        If Start < 0 Then Start = 0
        If Final = -1 Then Final = UBound(List)
        '２つ以上ある場合、先頭を優先する
        'List()の時点で、容量が０の可能性も捨てきれない
        Max = List(Start)
        MaxIndex = Start
        For Index = Start + 1 To Final
            If Max < List(Index) Then
                Max = List(Index)
                MaxIndex = Index
            End If
        Next
        Return MaxIndex
    End Function

#End Region

#Region " InScope "

    ''' <summary>
    ''' 数字を範囲内にします。
    ''' </summary>
    ''' <param name="Num">調べる数字。</param>
    ''' <param name="Min">最小値。</param>
    ''' <param name="Max">最大値。</param>
    Public Function Get_InScopeInt(ByVal Num As Int32, Optional ByVal Min As Int32 = MIN_INTEGER, Optional ByVal Max As Int32 = MAX_INTEGER) As Int32
        '最小値よりも小さい時は最小値にする
        If Num < Min Then Num = Min
        '最大値よりも大きい時は最大値にする
        If Max < Num Then Num = Max
        ' If Min is greater than Max, the second test wins. For example, Num 5 with Min 10 and Max
        ' 3 becomes 10 and then 3.
        Return Num
    End Function

#End Region

End Module
