' * 文字列の取得と変換
Module CommonStr

    ''' <summary>
    ''' Each member except HALF and FULL is a separate power of two, so types can be combined
    ''' bitwise; Check_MojiType returns only the twelve single members, never a combination.
    ''' </summary>
    Public Enum EnumMojiType As Integer
        HIRAGANA = 1
        KATAKANA = 2
        NUMBER = 4
        ALPHABET_CAPITAL = 8
        ALPHABET_SMALL = 16
        HALF_NUMBER = 32
        HALF_ALPHABET_CAPITAL = 64
        HALF_ALPHABET_SMALL = 128
        HALF_KATAKANA = 256
        HALF_OTHER = 512
        MARK = 1024
        OTHER = 2048
        ''' <summary>
        ''' HALF is the union of the five half-width flags: 32 + 64 + 128 + 256 + 512 = 992.
        ''' </summary>
        HALF = 992
        ''' <summary>
        ''' FULL is the union of the five full-width flags: 1 + 2 + 4 + 8 + 16 = 31. MARK and OTHER
        ''' belong to neither HALF nor FULL.
        ''' </summary>
        FULL = 31
    End Enum

    ''' <summary>
    ''' Trim removes only spaces, and it runs before the tab loops. So spaces that sit inside the
    ''' tabs survive: a tab, " a ", then a tab gives " a ".
    ''' </summary>
    Public Function Get_Trim(ByVal St As String) As String
    '----------------------------------------------
    '　機能：両端にあるタブを消去
    '  返値：外枠にタブを含まない文字列
    '----------------------------------------------
        St = Trim(St)

        ' Left of an empty string is "", so both loops stop once the string is used up.
        While Left(St, 1) = vbTab
            St = Right(St, Len(St) - 1)
        End While

        While Right(St, 1) = vbTab
            St = Left(St, Len(St) - 1)
        End While

        Get_Trim = St
    End Function

    Function StrExcludeComment(ByVal St As String, _
                       Optional ByVal FlgOsd As Boolean = False, _
                       Optional ByVal FlgCpp As Boolean = True, _
                       Optional ByRef Remain As Long = 0) As String
    '　機能：コメントを除去する
    '　返値：コメントを除く文字列
    '　引数：FlgOsd=True:対になっていないコメント記号以降・以前を除く
    '        Remain:残り
        Dim A As Integer
        Dim D As Integer
        Dim E As Integer
        If FlgCpp = True Then
            D = InStr(1, St, "//")
            If D <> 0 Then St = Left(St, D - 1)
        End If
        ' D stays 1, so every pass searches the already shortened string from its start; the loop
        ' ends only when no marker is left or an unpaired marker stops it.
        D = 1
        Do
            A = InStr(D, St, "/*")
            E = InStr(D, St, "*/")
            If A = 0 And E = 0 Then Exit Do
            If A <> 0 And E <> 0 And A < E Then St = StrCut(St, A, E + 1)
            If FlgOsd = True Then
                If A = 0 And E <> 0 Or (A <> 0 And E <> 0 And E < A) Then St = StrCut(St, 1, E + 1) : Remain = Remain + 1
                If A <> 0 And E = 0 Then St = StrCut(St, A) : Remain = Remain - 1
            ElseIf Not (A <> 0 And E <> 0 And A < E) Then
                '対にならないコメント記号は残す
                Exit Do
            End If
        Loop
        StrExcludeComment = St
    End Function

    ''' <summary>
    ''' Strings not wrapped in quotes on both sides come back unchanged.
    ''' </summary>
    Function StrExcludeDblQuart(ByVal St As String) As String
    '　機能：両側のダブルクォートで囲まれた文字列から外側のダブルクォートを除く
    '        つまりすべての途中にある""を除く
        If St = "" Then StrExcludeDblQuart = "" : Exit Function
        ' A string made of a single quote mark passes this test, because its first and last
        ' character are the same one. The next line strips it, and the result is "".
        If Left(St, 1) <> """" Or Right(St, 1) <> """" Then StrExcludeDblQuart = St : Exit Function
        ' The outer quotes are stripped before doubled quotes are collapsed. So "a""b" in quotes
        ' gives a"b, a quoted "" gives ", and a quoted empty string gives "" (String.Replace keeps
        ' it "", where VB's Replace would give Nothing).
        If Left(St, 1) = """" Then St = Right(St, Len(St) - 1)
        If Right(St, 1) = """" Then St = Left(St, Len(St) - 1)
        St = St.Replace("""""", """")
        StrExcludeDblQuart = St
    End Function

    ''' <summary>
    ''' Pairs are counted from 0 in order of appearance. Each opener is matched with the first
    ''' closer after it, so nesting is not tracked. Example: "a（b）c（d）e" with Num=1 gives "a（b）ce".
    ''' </summary>
    Function StrExcludeEnclose(ByVal St As String, _
                               Optional ByVal Side_A As String = "（", _
                               Optional ByVal Side_B As String = "）", _
                               Optional ByVal Num As Integer = -1, _
                               Optional ByVal Ofst As Integer = 1) As String
    '　機能：複数の対になっている括弧の中身をスポイルする
    '　返値：括弧を含む中身を除く文字列
    '　引数：Num : -1: すべての括弧を中身ごと除く。0～n:除く括弧の番号
    '        Ofst: 探査開始位置

        Dim n As Integer
        Dim P As Integer
        Dim E As Integer
        Dim Bmlen As Integer
        ' Text before Ofst is copied through untouched. Ofst must be at least 1.
        StrExcludeEnclose = Left(St, Ofst - 1)
        Bmlen = Len(Side_B)

        Do While Ofst <= Len(St)
            P = InStr(Ofst, St, Side_A)
            If P = 0 Then
                '開く括弧が現れないときは以後全部
                StrExcludeEnclose = StrExcludeEnclose + Right(St, Len(St) - (Ofst - 1)) : Exit Do
            Else
                ' The closer search starts one character after the opener's position.
                E = InStr(P + 1, St, Side_B)
                If E = 0 Then
                    ' When no closer follows, the targeted opener and everything after it are
                    ' dropped. A pair that is not targeted keeps the rest of the string.
                    If n = Num Or Num = -1 Then
                        StrExcludeEnclose = StrExcludeEnclose + Mid(St, Ofst, P - Ofst)
                    Else
                        StrExcludeEnclose = StrExcludeEnclose + Right(St, Len(St) - (Ofst - 1))
                    End If
                    'ペアが成立しない時だけ、あまりが氾濫し得る
                    Exit Do
                Else
                    ' A pair that is not targeted is copied through its closer; Bmlen extends the
                    ' copy to cover a closer longer than one character.
                    If n <> Num And Num <> -1 Then
                        StrExcludeEnclose = StrExcludeEnclose + Mid(St, Ofst, E - Ofst + Bmlen)
                    Else
                        StrExcludeEnclose = StrExcludeEnclose + Mid(St, Ofst, P - Ofst)
                    End If
                End If
            End If
            ' The scan resumes just past the closer whether or not that pair was removed, so pairs
            ' never overlap.
            n = n + 1 : Ofst = E + Bmlen
        Loop
    End Function

    ''' <summary>
    ''' Does the same job as StrExcludeEnclose, but on the token array that Common.Get_Token builds
    ''' from Side_A, Side_B and the Lump strings.
    ''' </summary>
    Function StrExcludeEncloseX(ByVal St As String, _
                                Optional ByVal Side_A As String = "（", _
                                Optional ByVal Side_B As String = "）", _
                                Optional ByVal Num As Integer = -1, _
                                Optional ByVal Ofst As Integer = 1, _
                                Optional ByVal Lump_A As String = "（", _
                                Optional ByVal Lump_B As String = "）") As String
    '　機能：複数の対になっている括弧の中身をスポイルする
    '　返値：括弧を含む中身を除く文字列

        Dim n As Integer
        Dim C As Integer
        Dim P As Integer
        Dim A() As String

        ' Ofst is handed to Get_Token as the start position and is then reused as the token index.
        A = Common.Get_Token(St, Side_A & Side_B, True, False, False, False, Lump_A, Lump_B, Ofst)
        Ofst = 1

        ' Index 0 is never checked as a bracket. P keeps the index of the most recent Side_A
        ' token, so a closer pairs with the latest opener before it.
        Do While Ofst <= UBound(A)

            If A(Ofst) = Side_A Then P = Ofst
            If A(Ofst) = Side_B Then
                If n = Num Or Num = -1 Then
                    ' Blanking tokens P through Ofst removes the opener, its content and the
                    ' closer when the array is joined back together.
                    For C = P To Ofst
                        A(C) = ""
                    Next C
                End If
                n = n + 1
            End If
            Ofst = Ofst + 1

        Loop
        StrExcludeEncloseX = Join(A, "")
    End Function

    ''' <summary>
    ''' The pair count n runs from the right end. Example: "a（b）c（d）e" with Num=0 gives "a（b）ce",
    ''' because the last pair is pair 0.
    ''' </summary>
    Function StrExcludeEncloseRev(ByVal St As String, _
                                  Optional ByVal Side_A As String = "（", _
                                  Optional ByVal Side_B As String = "）", _
                                  Optional ByVal Num As Integer = -1) As String
    '　機能：複数の対になっている括弧の中身をスポイルする
    '　返値：括弧を含む中身を除く文字列
    '　備考：右から左へスキャン

        Dim n As Integer
        Dim A As Integer
        Dim P As Integer
        Dim E As Integer

        P = 1
        StrExcludeEncloseRev = ""
        ' In the reversed text the closer appears before its opener. That is why Side_B is
        ' searched first and Side_A after it; the result is reversed back at the end.
        St = StrReverse(St)

        Do While P <= Len(St)
            A = InStr(P, St, Side_B)
            If A = 0 Then
                StrExcludeEncloseRev = StrExcludeEncloseRev & Right(St, Len(St) - (P - 1)) : Exit Do
            Else
                ' With no opener left of an unmatched closer, the text before it is kept and the
                ' scan ends.
                E = InStr(A, St, Side_A)
                If E = 0 Then StrExcludeEncloseRev = StrExcludeEncloseRev & Mid(St, P, A - P) : Exit Do
                ' A pair that is not targeted is copied through its opener, which sits at E in the
                ' reversed text.
                If n <> Num And Num <> -1 Then
                    'E - Aに空白や文字を挟まれた場合今後の検索に関わって来る
                    StrExcludeEncloseRev = StrExcludeEncloseRev & Mid(St, P, E - P + 1)
                Else
                    StrExcludeEncloseRev = StrExcludeEncloseRev & Mid(St, P, A - P)
                End If
            End If
            n = n + 1 : P = E + 1
        Loop
        StrExcludeEncloseRev = StrReverse(StrExcludeEncloseRev)
    End Function

    ''' <summary>
    ''' Returns the content between the Num-th pair, counted from 0, with each opener matched to its
    ''' first following closer. Example: "x（a）y（bc）" with Num=1 gives "bc". An empty pair also
    ''' returns "", the same as a missing pair.
    ''' </summary>
    Function Get_StrEnclose(ByVal St As String, _
                            Optional ByVal Side_A As String = "（", _
                            Optional ByVal Side_B As String = "）", _
                            Optional ByVal Num As Integer = 0, _
                            Optional ByVal Ofst As Integer = 1) As String
    '　機能：複数の対になっている括弧の中身を取得する
    '　返値：Num番目の括弧の中身の文字列
    '　備考：対が成立しない場合""を返す
        Dim n As Integer
        Dim A As Integer
        Dim B As Integer
        While Ofst <= Len(St)
            A = InStr(Ofst, St, Side_A)
            If A = 0 Then Exit While
            B = InStr(A + 1, St, Side_B)
            If B = 0 Then Exit While
            ' The content starts after the whole Side_A and runs for B - A - Len(Side_A)
            ' characters, so multi-character brackets work.
            If n = Num Then Get_StrEnclose = Mid(St, A + Len(Side_A), B - A - Len(Side_A)) : Exit Function
            n = n + 1
            Ofst = B + Len(Side_B)
        End While
        Get_StrEnclose = ""  '対が成立しない場合
    End Function

    ''' <summary>
    ''' Token-based counterpart of Get_StrEnclose: the pair index counts Side_B tokens, and each one
    ''' pairs with the latest Side_A token before it.
    ''' </summary>
    Function Get_StrEncloseX(ByVal St As String, _
                             Optional ByVal Side_A As String = "（", _
                             Optional ByVal Side_B As String = "）", _
                             Optional ByVal Num As Integer = 0, _
                             Optional ByVal Ofst As Integer = 1, _
                             Optional ByVal Lump_A As String = "（", _
                             Optional ByVal Lump_B As String = "）") As String
    '　機能：複数の対になっている括弧の中身を取得する
    '　返値：Num番目の括弧の中身の文字列
    '　備考：対が成立しない場合""を返す
        Dim n As Integer
        Dim A As Integer
        Dim J() As String

        J = Common.Get_Token(St, Side_A & Side_B, True, False, False, False, Lump_A, Lump_B, Ofst)
        Ofst = 1
        Do While Ofst <= UBound(J)
            If J(Ofst) = Side_A Then A = Ofst
            If J(Ofst) = Side_B Then
                If n = Num Then
                    ' Adjacent opener and closer tokens mean an empty pair. This is handled here
                    ' instead of asking CommonArr.ClipStr for an empty range.
                    If A + 1 = Ofst Then
                        Get_StrEncloseX = ""
                        Exit Function
                    Else
                        Get_StrEncloseX = Join(CommonArr.ClipStr(J, A + 1, Ofst - 1), "")
                        Exit Function
                    End If
                End If
                n = n + 1
            End If
            Ofst = Ofst + 1
        Loop
        Get_StrEncloseX = ""  '対が成立しない場合
    End Function

    ''' <summary>
    ''' Items come from a comma list and are removed one after another. Each Replace is a single
    ''' pass, so "aabb" with "ab" gives "ab", not "".
    ''' </summary>
    Function StrErase(ByVal St As String, ByVal List As String) As String
    '　機能：複数の文字列を削除する
    '　返値：指定文字列を含まない文字列
        Dim A As Integer
        Dim Fr() As String

        ' Items are not trimmed: "a, b" removes "a" and " b".
        Fr = Split(List, ",")
        For A = 0 To UBound(Fr)
            St = Replace(St, Fr(A), "")
        Next A
        StrErase = St
    End Function

    ''' <summary>
    ''' The pair count runs from the right end. The content is cut from the reversed text and
    ''' reversed back before it is returned.
    ''' </summary>
    Function Get_StrEncloseRev(ByVal St As String, _
                               Optional ByVal Side_A As String = "（", _
                               Optional ByVal Side_B As String = "）", _
                               Optional ByVal Num As Integer = 0) As String
    '　機能：複数の対になっている括弧の中身を取得する
    '　返値：Num番目の括弧の中身の文字列
    '　備考：右から左へスキャン : 対が成立しない場合""を返す
        Dim n As Integer
        Dim A As Integer
        Dim B As Integer
        Dim P As Integer

        P = 1
        St = StrReverse(St)
        Do While P <= Len(St)
            A = InStr(P, St, Side_B)
            If A = 0 Then Exit Do
            B = InStr(A + 1, St, Side_A)
            If B = 0 Then Exit Do
            If n = Num Then Get_StrEncloseRev = StrReverse(Mid(St, A + 1, B - A - 1)) : Exit Function
            n = n + 1
            P = B + 1
        Loop
        Get_StrEncloseRev = ""  '対が成立しない場合
    End Function

    ''' <summary>
    ''' Returns the position of the bracket that matches the one at Ofst, or 0 when that character
    ''' is not a bracket or no match is found. Ofst is ByVal, so the caller's value is unchanged.
    ''' </summary>
    Function Find_PairParenthesis(ByVal Txt As String, ByVal Ofst As Integer) As Long
    '　機能：対の括弧を見つける
    '　返値：対応する括弧の位置を返す
    '　備考：対となる括弧を探す

        Dim n As Long
        Dim P As Integer
        Dim A As Integer
        Dim M As String
        Dim B As String
        Dim C As String

        ' Each opener is directly followed by its closer in this table. The doubled quote in the
        ' literal is two quote characters, so a quote pairs with itself.
        M = "<>[]{}()""""「」『』［］｛｝（）"
        B = Mid(Txt, Ofst, 1)
        ' A character outside the table leaves the Long result at its default of 0.
        If InStr(1, M, B) = 0 Then Exit Function
        If InStr(1, "<{([""「『［｛（", B) <> 0 Then
            C = Mid(M, InStr(1, M, B) + 1, 1)
            n = 1
            Do
                ' Common.InString looks for either the opener or the closer. Its A output is read
                ' as 0 for an opener hit, which deepens nesting, and 1 for a closer hit, which
                ' unwinds it.
                Ofst = Common.InString(Ofst + 1, Txt, B & "," & C, P, A)
                If Ofst = 0 Then GoTo oferror
                If B = C Then
                    Exit Do
                Else
                    If A = 0 Then n = n + 1
                    If A = 1 Then n = n - 1
                End If
            Loop Until n = 0
        Else
            C = Mid(M, InStr(1, M, B) - 1, 1)
            n = 1
            Txt = StrReverse(Txt)
            Ofst = Len(Txt) - Ofst + 1
            Do
                Ofst = Common.InString(Ofst + 1, Txt, B & "," & C, P, A)
                If Ofst = 0 Then GoTo oferror
                If B = C Then
                    Exit Do
                Else
                    If A = 0 Then n = n + 1
                    If A = 1 Then n = n - 1
                End If
                If n = 0 Then
                    Ofst = Len(Txt) - Ofst + 1 : Exit Do
                End If
            Loop
        End If
        Find_PairParenthesis = Ofst
oferror:
    End Function

    ''' <summary>
    ''' Removes positions Start through Final inclusive; Final=-1 means the end. Example: ("abcdef",
    ''' 2, 4) gives "aef".
    ''' </summary>
    Function StrCut(ByVal St As String, _
                     Optional ByVal Start As Integer = 1, _
                     Optional ByVal Final As Integer = -1) As String
    '　機能：指定位置までの文字列部分を取り除く
    '　返値：部分文字列を除いた結果

        If Final = -1 Then Final = Len(St)
        'Start<Finalの必要はない
        StrCut = Left(St, Start - 1) & Right(St, Len(St) - Final)
    End Function

    ''' <summary>
    ''' Writes St with PrintLine in chunks of LimitTurn characters and returns the number of lines
    ''' written. A 90-character string at 40 gives 3 lines. When FlgNxt is False, the first line is
    ''' written without Indent.
    ''' </summary>
    Function PrintSplit(ByVal FileNumber As Integer, _
                        ByVal St As String, _
                        Optional ByVal Indent As String = "", _
                        Optional ByVal LimitTurn As Integer = 40, _
                        Optional ByVal FlgNxt As Boolean = True, _
                        Optional ByVal FlgKin As Boolean = False) As Long
    '　機能：文字列を指定文字数ごとに分割して出力する
    '　返値：分割した改行部数
       Dim Z As String
       Dim N As Integer
       ' An empty string still writes one blank line and counts as 1.
       If St = "" Then PrintSplit = 1 : PrintLine(FileNumber, "") : Exit Function
       N = 1
       Do While N <= Len(St)
           Z = IIf(N <> 1 Or FlgNxt, Indent, "") & Mid(St, N, LimitTurn)
           N = N + LimitTurn
           ' When FlgKin is set, punctuation and small kana that would start the next line are
           ' pulled onto the current one. If character 41 is "。", line one gets 41 characters.
           If FlgKin = True And N <= Len(St) Then
               Do While N <= Len(St)
                   If InStr(1, "、。」ーァィゥェォッャュョぁぃぅぇぉっゃゅょ！？・", Mid(St, N, 1)) = 0 Then Exit Do
                   Z = Z & Mid(St, N, 1)
                   N = N + 1
               Loop
           End If
           PrintLine(FileNumber, Z)
           PrintSplit = PrintSplit + 1
       Loop
    End Function

    ''' <summary>
    ''' StTo must split into at least as many items as StFr, or T(A) is out of range.
    ''' </summary>
    Function Replaces(ByVal St As String, _
                      ByVal StFr As String, _
                      ByVal StTo As String, _
                      Optional ByVal Dlm As String = ",") As String
    '　機能：複数の文字列を置き換える
    '　返値：置換えられた文字列
       Dim A As Integer
       Dim Fr() As String
       Dim T() As String
       Fr = Split(StFr, Dlm)
       T = Split(StTo, Dlm)
       ' Pairs are applied in order, so later pairs see earlier output: "ab" with "a,b" → "b,c"
       ' becomes "bb", then "cc".
       For A = 0 To UBound(Fr)
        St = Replace(St, Fr(A), T(A))
       Next A
       Replaces = St
    End Function

    ''' <summary>
    ''' Each single character of StFr is removed wherever it occurs.
    ''' </summary>
    Function Banish(ByVal St As String, ByVal StFr As String) As String
    '　機能：複数の1文字を除去する
    '　返値：指定文字を含まない文字列
        Dim A As Integer
        For A = 1 To Len(StFr)
            St = Replace(St, Mid(StFr, A, 1), "")
        Next A
        Banish = St
    End Function

    ''' <summary>
    ''' Same as StrErase, but the delimiter can be chosen.
    ''' </summary>
    Function Banishies(ByVal St As String, _
                       ByVal StFr As String, _
                       Optional ByVal Dlm As String = ",") As String
    '　機能：複数の文字列を除去する
    '　返値：指定文字列を含まない文字列
       Dim A As Integer
       Dim Fr() As String

       Fr = Split(StFr, Dlm)
       For A = 0 To UBound(Fr)
           St = Replace(St, Fr(A), "")
       Next A
       Banishies = St
    End Function

    Function StrIns(ByVal St As String, _
                    ByVal Ist As String, _
                    Optional ByVal Pos As Integer = 1) As String
    '　機能：指定位置にIstを挿入する
    '　返値：文字列挿入結果
        If Pos = -1 Then Pos = Len(St)
        ' Ist goes in before position Pos, and Pos = Len(St)+1 appends. Pos = -1 becomes Len(St),
        ' so ("abc", "X", -1) gives "abXc".
        StrIns = Left(St, Pos - 1) & Ist & Right(St, Len(St) - (Pos - 1))
    End Function

    ''' <summary>
    ''' Returns the text between MesStart and MesFinal, searching from Ofst; an empty marker means
    ''' the current position or the end of the text. Ofst moves past MesFinal, so repeated calls on
    ''' "[a][b]" return "a", then "b".
    ''' </summary>
    Function MidToken(ByRef Ofst As Integer, _
                      ByVal Txt As String, _
                      Optional ByVal MesStart As String = "", _
                      Optional ByVal MesFinal As String = "") As String
    '　機能：指定位置からの部分文字列を返す
    '　返値：取り出された部分文字列
    '　Ofst : ret :取り出し後の位置
        Dim A As Integer
        Dim R As String
        Dim s As Integer    '開始実位置
        If MesStart = "" Then
            s = Ofst
        Else
            ' When MesStart is missing, Ofst is left at 0 and "" is returned.
            Ofst = InStr(Ofst, Txt, MesStart)
            If Ofst = 0 Then MidToken = "" : Exit Function
            s = Ofst + Len(MesStart)
        End If

        If MesFinal = "" Then
            A = Len(Txt) + 1
        Else
            A = InStr(s, Txt, MesFinal)
            If A = 0 Then MidToken = "" : Exit Function
        End If
        R = Mid(Txt, s, A - s)
        ' With an empty MesFinal, Ofst becomes Len(Txt)+1, which ends a caller's loop.
        Ofst = A + Len(MesFinal)
        MidToken = R
    End Function

    ''' <summary>
    ''' Only the first character is classified, and AscW throws on an empty string.
    ''' </summary>
    Function Check_MojiType(ByVal St As String) As EnumMojiType
    '　機能：文字の姿を調べる
    '　返値：EnumMojiTypeを返す

       Dim U As Integer
       Dim R As EnumMojiType

       U = AscW(St)
       ' The MARK ranges are tested first, so U+30FB and U+FF9E–U+FFFF count as MARK rather than
       ' KATAKANA or HALF_KATAKANA, and U+3000 is MARK as well.
       If _
           (U >= &H2000 AndAlso U <= &H303F) OrElse _
           (U >= &HFF00 AndAlso U <= &HFF0F) OrElse _
           (U >= &HFF1A AndAlso U <= &HFF20) OrElse _
           (U >= &HFF3B AndAlso U <= &HFF40) OrElse _
           (U >= &HFF5B AndAlso U <= &HFF65) OrElse _
           (U >= &HFF9E AndAlso U <= &HFFFF) OrElse _
           (U = &H30FB) _
           Then
           R = EnumMojiType.MARK
       ElseIf (U >= &H3040 AndAlso U <= &H309F) Then
           R = EnumMojiType.HIRAGANA
       ElseIf (U >= &H30A0 AndAlso U <= &H30FF) Then
           R = EnumMojiType.KATAKANA
       ElseIf (U >= &HFF10 AndAlso U <= &HFF19) Then
           R = EnumMojiType.NUMBER
       ElseIf (U >= &HFF21 AndAlso U <= &HFF3A) Then
           R = EnumMojiType.ALPHABET_CAPITAL
       ElseIf (U >= &HFF41 AndAlso U <= &HFF5A) Then
           R = EnumMojiType.ALPHABET_SMALL
       ElseIf (U >= &H30 AndAlso U <= &H39) Then
           R = EnumMojiType.HALF_NUMBER
       ElseIf (U >= &H41 AndAlso U <= &H5A) Then
           R = EnumMojiType.HALF_ALPHABET_CAPITAL
       ElseIf (U >= &H61 AndAlso U <= &H7A) Then
           R = EnumMojiType.HALF_ALPHABET_SMALL
       ElseIf (U >= &HFF66 AndAlso U <= &HFF9D) Then
           R = EnumMojiType.HALF_KATAKANA
       ElseIf (U >= &H20 AndAlso U <= &HFF) Then
           R = EnumMojiType.HALF_OTHER
       Else
           R = EnumMojiType.OTHER
       End If
       Check_MojiType = R
    End Function

    ''' <summary>
    ''' Text that IsNumeric rejects becomes 0.
    ''' </summary>
    Function CorrectNumeric(ByVal Txt As String) As Integer
    '　機能：テキストを整数に変換する
    '　返値：数値 : NaN -> 0
    '　備考：変換に失敗する場合0を返す
        If IsNumeric(Txt) = False Then Txt = "0"
        ' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. Numeric text outside the
        ' Integer range still raises OverflowException.
        CorrectNumeric = CInt(Txt)
    End Function

    ''' <summary>
    ''' Cuts the text between the markers and returns the rest, with Ofst set to where the cut
    ''' began. "x[ab]y" with "[" and "]" gives "x[]y", or "xy" when FlgDel is set.
    ''' </summary>
    Function CutToken(ByRef Ofst As Integer, _
                      ByVal Txt As String, _
                      Optional ByVal MesStart As String = "", _
                      Optional ByVal MesFinal As String = "", _
                      Optional ByVal FlgDel As Boolean = False) As String
    '　機能：指定位置からの部分文字列を取り除く
    '　返値：取り除かれない部分
    '　Ofst : ret :取り除かれた位置
    '　FlgDel：デリミタを含んで取り除く
        Dim B As Integer
        Dim C As Integer    '開始実位置
        If MesStart = "" Then
            C = Ofst
        Else
            Ofst = InStr(Ofst, Txt, MesStart)
            If Ofst = 0 Then CutToken = "" : Exit Function
            ' With FlgDel, the cut starts at MesStart itself instead of after it.
            C = Ofst + IIf(FlgDel, 0, Len(MesStart))
        End If

        If MesFinal = "" Then
            B = Len(Txt) + 1
        Else
            B = InStr(Ofst + Len(MesStart), Txt, MesFinal)
            If B = 0 Then CutToken = "" : Exit Function
            B = B + IIf(FlgDel, Len(MesFinal), 0)
        End If

        ' B is the first position kept after the cut, so positions C through B-1 are removed.
        CutToken = Left(Txt, C - 1) & Right(Txt, Len(Txt) - B + 1)
        Ofst = C
    End Function

    ''' <summary>
    ''' Replaces the text between the markers with Rep. The result starts at the Ofst given, not at
    ''' position 1: "x[ab]y" from Ofst 1 with "Z" gives "x[Z]y".
    ''' </summary>
    Function MidTokenReplace(ByRef Ofst As Integer, _
                             ByVal Txt As String, _
                             ByVal Rep As String, _
                             Optional ByVal MesStart As String = "", _
                             Optional ByVal MesFinal As String = "", _
                             Optional ByVal FlgDel As Boolean = False _
                             ) As String
    '　機能：指定位置からの部分文字列を置換する
    '　返値：置換結果の文字列
    '　備考：FlgDel = True: デリミタを含んで取り除く
    '　Ofst : ret :取り除かれた位置
        Dim A As Integer
        Dim B As Integer
        Dim F As Integer    '開始実位置
        Dim R As String
        ' F keeps the starting Ofst because Ofst is overwritten by the MesStart search.
        F = Ofst
        If MesStart = "" Then
            B = Ofst
        Else
            Ofst = InStr(Ofst, Txt, MesStart)
            If Ofst = 0 Then MidTokenReplace = "" : Exit Function
            If FlgDel Then
                B = Ofst
            Else
                B = Ofst + Len(MesStart)
            End If
        End If

        If MesFinal = "" Then
            A = Len(Txt) + 1
        Else
            A = InStr(Ofst + Len(MesStart), Txt, MesFinal)
            If A = 0 Then MidTokenReplace = "" : Exit Function
            If FlgDel Then A = A + Len(MesFinal)
        End If

        ' The returned Ofst is a position in Txt, not in the returned string, whose length changes
        ' by the difference between Rep and the replaced text.
        R = Mid(Txt, F, B - F) & Rep & Right(Txt, Len(Txt) - A + 1)
        Ofst = A + Len(MesFinal)
        MidTokenReplace = R
    End Function

    ''' <summary>
    ''' Keeps the characters whose type equals Typ. When FlgSpc is set, every other character
    ''' becomes a space, so positions line up. "ａ1ｂ" with HALF_NUMBER gives " 1 ".
    ''' </summary>
    Function ExtractChrType(ByVal Txt As String, ByVal Typ As EnumMojiType, _
                                 Optional ByVal FlgSpc As Boolean = False) As String
    '　機能：文字の姿から文字列を抜き取る
    '　返値：得られた文字列
    '　引数：FlgSpc:該当しない文字をスペース置き換える
        Dim A As Integer
        Dim R As String
        R = ""
        For A = 0 To Len(Txt) - 1
            ' The test is equality, so the union values HALF and FULL, which Check_MojiType never
            ' returns, match no character.
            If Check_MojiType(Mid(Txt, A + 1, 1)) = Typ Then
                R = R & Mid(Txt, A + 1, 1)
            Else
                If FlgSpc = True Then R = R & " "
            End If
        Next A
        ExtractChrType = R
    End Function
End Module
